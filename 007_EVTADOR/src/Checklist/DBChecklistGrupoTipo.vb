' Shared data-access routines read, list, save and delete rows of CHECKLIST_GRUPOS_TIPOS, each of
' which links a group code and a type code with an ORDEM value. Every routine either opens its own
' connection through DBControl for the CHK database or reuses the connection of a transaction
' passed as Trans, and releases only a connection it opened itself. The single-row and array
' loaders use SqlSelect for the column list, MontaFiltros for optional WHERE conditions and
' CarregaDR to copy a reader row into a BOChecklistGrupoTipo, while the two list loaders write
' their own SELECT. Salva inserts or updates depending on whether the object has a code, using the
' TSTAMP value read by SqlSelect as an optimistic concurrency check, and Remove deletes by code.
' Failures are wrapped in ApplicationException with the original as inner exception and rethrown
' once the connection has been released.
Imports SyleNia
Imports TeldeRex
Imports System.Data.SqlClient
Imports System.Text

Namespace Checklist
    ''' <summary>
    ''' Holds no instance state and every member is Shared. Trans is typed Object, so its
    ''' Connection, Commit, Rollback and Dispose members are bound late at run time, and a
    ''' SqlTransaction is expected wherever it is cast.
    ''' </summary>
    Public Class DBChecklistGrupoTipo

#Region "DB Object Methods"

#Region "Select"

        ''' <summary>
        ''' Looks up one row by its COD_CHECKLIST_GRUPO_TIPO code and copies it into obj, returning
        ''' True when a row was found and False otherwise; on False obj is left as it was. obj must
        ''' already be an instance, since CarregaDR writes into its fields rather than creating one.
        ''' </summary>
        Public Overloads Shared Function Carrega(ByRef obj As BOChecklistGrupoTipo, _
                        ByVal CodChecklistGrupoTipo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
			Dim cnt As SqlConnection = Nothing  'conexao com o BD
			Dim sb As StringBuilder
			Dim ex As ApplicationException = Nothing
            Dim dr As SqlDataReader = Nothing
            Dim ret As Boolean = False

			'le a conexao
			If Trans Is Nothing Then
				Try
                    ' Without a caller transaction a connection is taken from DBControl and must
                    ' be released at the end; a failure here is wrapped and thrown at once, since
                    ' nothing has been acquired yet that needs cleaning up.
                    cnt = DBControl.GetDBConnection(eDatabases.CHK)
				Catch e As Exception
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
				End Try
			Else
				' With a transaction the command must run on that transaction's connection, and
				' the connection is left open for the caller.
				cnt = Trans.Connection
			End If

			Try
                'busca item do grupo com o codigo  fornecido
				sb = New StringBuilder()
				sb.Append(SqlSelect())
                ' SqlSelect ends with the table alias and a trailing space, so the WHERE is
                ' appended directly; the code travels as a parameter rather than in the SQL text.
                sb.Append("WHERE  COD_CHECKLIST_GRUPO_TIPO = @COD_CHECKLIST_GRUPO_TIPO ")

				Using oCmd As New SqlCommand(sb.ToString(), cnt)
                    oCmd.Parameters.AddWithValue("@COD_CHECKLIST_GRUPO_TIPO", CodChecklistGrupoTipo)
					If Not Trans Is Nothing Then
						' SqlClient refuses to execute a command on a connection with a pending
						' local transaction unless the command is enlisted in that transaction,
						' hence the cast and assignment.
						oCmd.Transaction = CType(Trans, SqlTransaction)
					End If

					dr = oCmd.ExecuteReader()

					' Only the first row is read; any further rows matching the condition are
					' ignored.
					If dr.Read() Then
                        ret = True
                        CarregaDR(dr, obj)
					End If
					dr.Close()
				End Using
			Catch e As Exception
				' The error is held in ex instead of being thrown here, so the connection release
				' below still runs before it propagates.
				DBControl.FechaDataReader(dr)
				ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
			End Try

			If Trans Is Nothing Then
				DBControl.ReleaseDBConnection(cnt)
			End If

			If Not ex Is Nothing Then
				Throw ex
			End If

            Return ret
		End Function

        ''' <summary>
        ''' Same flow as Carrega, but the row is found by the pair of group code and type code; it
        ''' reports True when a row matched and obj was filled, False when none did.
        ''' </summary>
        Public Overloads Shared Function CarregaAK1(ByRef obj As BOChecklistGrupoTipo, ByVal CodChecklistGrupo As Integer, ByVal CodChecklistTipo As Integer, Optional ByVal Trans As Object = Nothing)
            Dim cnt As SqlConnection = Nothing  'conexao com o BD
            Dim sb As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim dr As SqlDataReader = Nothing
            Dim ret As Boolean = False

            If Trans Is Nothing Then
                Try
                    cnt = DBControl.GetDBConnection(eDatabases.CHK)
                Catch e As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
                End Try
            Else
                cnt = Trans.Connection
            End If

            Try
                Using oCmd As New SqlCommand

                    sb = New StringBuilder()
                    sb.Append(SqlSelect())
                    ' Each condition is appended together with its parameter, so the SQL text and
                    ' the parameter collection stay in step; for group 4 and type 9 the tail reads
                    ' WHERE COD_CHECKLIST_GRUPO = @CodChecklistGrupo AND COD_CHECKLIST_TIPO =
                    ' @CodChecklistTipo, with 4 and 9 bound as values.
                    sb.Append("WHERE  COD_CHECKLIST_GRUPO = @CodChecklistGrupo ")
                    oCmd.Parameters.AddWithValue("@CodChecklistGrupo", CodChecklistGrupo)
                    sb.Append("AND  COD_CHECKLIST_TIPO = @CodChecklistTipo ")
                    oCmd.Parameters.AddWithValue("@CodChecklistTipo", CodChecklistTipo)
                    oCmd.CommandText = sb.ToString()
                    ' Unlike Carrega, the command is created empty and gets its text and
                    ' connection only after the parameters are added; SqlCommand accepts either
                    ' order as long as both are set before execution.
                    oCmd.Connection = cnt
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = CType(Trans, SqlTransaction)
                    End If

                    dr = oCmd.ExecuteReader()

                    If dr.Read() Then
                        ret = True
                        CarregaDR(dr, obj)
                    End If
                    dr.Close()
                    ' Clearing dr after closing it means a failure in a later step hands the catch
                    ' handler no reader rather than the closed one.
                    dr = Nothing
                End Using
            Catch e As Exception
                DBControl.FechaDataReader(dr)
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cnt)
            End If

            If Not ex Is Nothing Then
                Throw ex
            End If

            Return ret
        End Function
        ''' <summary>
        ''' Finds the row whose COD_CHECKLIST_TIPO and ORDEM both match the arguments and fills obj
        ''' as CarregaAK1 does, reporting True only when such a row exists. The arguments come type
        ''' first, then Ordem, while the WHERE clause tests ORDEM first; the order of the conditions
        ''' does not change the result.
        ''' </summary>
        Public Overloads Shared Function CarregaAK2(ByRef obj As BOChecklistGrupoTipo, ByVal CodChecklistTipo As Integer, ByVal Ordem As Integer, Optional ByVal Trans As Object = Nothing)
            Dim cnt As SqlConnection = Nothing  'conexao com o BD
            Dim sb As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim dr As SqlDataReader = Nothing
            Dim ret As Boolean = False

            If Trans Is Nothing Then
                Try
                    cnt = DBControl.GetDBConnection(eDatabases.CHK)
                Catch e As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
                End Try
            Else
                cnt = Trans.Connection
            End If

            Try
                Using oCmd As New SqlCommand

                    sb = New StringBuilder()
                    sb.Append(SqlSelect())
                    sb.Append("WHERE  ORDEM = @Ordem ")
                    oCmd.Parameters.AddWithValue("@Ordem", Ordem)
                    sb.Append("AND  COD_CHECKLIST_TIPO = @CodChecklistTipo ")
                    oCmd.Parameters.AddWithValue("@CodChecklistTipo", CodChecklistTipo)
                    oCmd.CommandText = sb.ToString()
                    oCmd.Connection = cnt
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = CType(Trans, SqlTransaction)
                    End If

                    dr = oCmd.ExecuteReader()

                    If dr.Read() Then
                        ret = True
                        CarregaDR(dr, obj)
                    End If
                    dr.Close()
                    dr = Nothing
                End Using
            Catch e As Exception
                DBControl.FechaDataReader(dr)
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cnt)
            End If

            If Not ex Is Nothing Then
                Throw ex
            End If

            Return ret
        End Function


		''' <summary>
		''' Refills oList with one entry per matching row, labelled by its group and type codes,
		''' leaving out every code listed in oExceptionList. Both lists are typed Object, so their
		''' Items collections are reached by late binding; oList must not be Nothing, whereas
		''' oExceptionList may be. Filtro is applied through MontaFiltros, and nMaxReg above zero
		''' caps the row count.
		''' </summary>
		Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistGrupoTipo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
			Dim cnt As SqlConnection = Nothing  'conexao com o BD
			Dim sb As StringBuilder
			Dim ex As ApplicationException = Nothing
            Dim dr As SqlDataReader = Nothing
            Dim bWhere As Boolean = False

			If Trans Is Nothing Then
				Try
                    cnt = DBControl.GetDBConnection(eDatabases.CHK)
				Catch e As Exception
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
				End Try
			Else
				cnt = Trans.Connection
			End If

			Try
				Using oCmd As New SqlCommand
					'Monta o comando para carregar o objeto
					sb = New StringBuilder()
                    sb.Append("SELECT	")
                    If nMaxReg > 0 Then
                        ' With nMaxReg 20 the text starts SELECT TOP 20 COD_CHECKLIST_GRUPO_TIPO
                        ' and so on; zero or a negative value leaves the row count unlimited. The
                        ' cap is written into the SQL text as a number, not as a parameter.
                        sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                    End If
                    ' The label is built in SQL: group 12 and type 7 give "12 - 7". VARCHAR(11)
                    ' holds any Int, the longest being -2147483648 at eleven characters.
                    sb.Append("COD_CHECKLIST_GRUPO_TIPO, CAST(COD_CHECKLIST_GRUPO AS VARCHAR(11)) + ' - ' + CAST(COD_CHECKLIST_TIPO AS VARCHAR(11)) ")
                    ' The alias P is needed because MontaFiltros qualifies its columns as
                    ' P.COLUMN.
                    sb.Append("FROM	CHECKLIST_GRUPOS_TIPOS AS P ")
                    ' bWhere is passed ByRef and comes back True if MontaFiltros wrote a WHERE,
                    ' which tells the exception clause below to start with AND instead.
                    MontaFiltros(Filtro, sb, oCmd, bWhere)

					' A missing or empty exception list adds no clause at all, which also keeps an
					' empty NOT IN ( ) out of the query.
					If Not (oExceptionList Is Nothing) AndAlso oExceptionList.Items.Count > 0 Then
						If Not bWhere Then
							sb.Append(" WHERE ")
							bWhere = True
						Else
							sb.Append(" AND ")
						End If
                        sb.Append(" COD_CHECKLIST_GRUPO_TIPO NOT IN ( ")
						Dim oIdList As New StringBuilder()
						Dim nIdx As Integer = 0
						For Each li As ListItem In oExceptionList.Items
							If oIdList.Length > 0 Then
								oIdList.Append(",")
							End If

							' Each excluded value gets its own numbered parameter; three items
							' yield NOT IN ( @Excecao0,@Excecao1,@Excecao2 ), with each item's
							' Value bound to its parameter.
							oIdList.Append("@Excecao" & nIdx.ToString())
							oCmd.Parameters.AddWithValue("@Excecao" & nIdx.ToString(), li.Value)
							nIdx += 1
						Next

						sb.Append(oIdList.ToString())
						sb.Append(" ) ")
					End If

					' The ORDER BY has to follow all WHERE conditions, so it is appended only
					' after both MontaFiltros and the exception clause.
					sb.Append("ORDER BY COD_CHECKLIST_GRUPO, COD_CHECKLIST_TIPO ")

					oCmd.CommandText = sb.ToString()
					oCmd.Connection = cnt
					If Not Trans Is Nothing Then
						oCmd.Transaction = CType(Trans, SqlTransaction)
					End If

					dr = oCmd.ExecuteReader()

					' oList is cleared only after the query has run, so a failure before
					' ExecuteReader leaves its previous entries, while a failure during reading
					' can leave it partly filled.
					oList.Items.Clear()
					Do While dr.Read()
						' Column 1, the label, is passed first and column 0, the code, second to
						' the ListItem constructor.
						oList.Items.Add(New ListItem(CStr(dr(1)), CStr(dr(0))))
					Loop

					dr.Close()
                    dr = Nothing
                End Using
			Catch e As Exception
                DBControl.FechaDataReader(dr)
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
			End Try

			If Trans Is Nothing Then
				DBControl.ReleaseDBConnection(cnt)
			End If

			If Not ex Is Nothing Then
				Throw ex
			End If
        End Sub
        ''' <summary>
        ''' Same construction as CarregaListaAK1Excecao, including the exception clause and the row
        ''' cap, but the entry text comes from COD_CHECKLIST_TIPO and the rows are sorted by type
        ''' and then ORDEM.
        ''' </summary>
        Public Shared Sub CarregaListaAK2Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistGrupoTipo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
            Dim cnt As SqlConnection = Nothing  'conexao com o BD
            Dim sb As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim dr As SqlDataReader = Nothing
            Dim bWhere As Boolean = False

            If Trans Is Nothing Then
                Try
                    cnt = DBControl.GetDBConnection(eDatabases.CHK)
                Catch e As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
                End Try
            Else
                cnt = Trans.Connection
            End If

            Try
                Using oCmd As New SqlCommand
                    'Monta o comando para carregar o objeto
                    sb = New StringBuilder()
                    sb.Append("SELECT	")
                    If nMaxReg > 0 Then
                        sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                    End If
                    ' Here the entry text is COD_CHECKLIST_TIPO converted with CStr, so entries of
                    ' the same type share a label and differ only in their code.
                    sb.Append("COD_CHECKLIST_GRUPO_TIPO, COD_CHECKLIST_TIPO,   ORDEM ")
                    sb.Append("FROM	CHECKLIST_GRUPOS_TIPOS AS P ")
                    MontaFiltros(Filtro, sb, oCmd, bWhere)

                    If Not (oExceptionList Is Nothing) AndAlso oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            sb.Append(" WHERE ")
                            bWhere = True
                        Else
                            sb.Append(" AND ")
                        End If
                        sb.Append(" COD_CHECKLIST_GRUPO_TIPO NOT IN ( ")
                        Dim oIdList As New StringBuilder()
                        Dim nIdx As Integer = 0
                        For Each li As ListItem In oExceptionList.Items
                            If oIdList.Length > 0 Then
                                oIdList.Append(",")
                            End If

                            oIdList.Append("@Excecao" & nIdx.ToString())
                            oCmd.Parameters.AddWithValue("@Excecao" & nIdx.ToString(), li.Value)
                            nIdx += 1
                        Next

                        sb.Append(oIdList.ToString())
                        sb.Append(" ) ")
                    End If

                    sb.Append("ORDER BY COD_CHECKLIST_TIPO, ORDEM ")

                    oCmd.CommandText = sb.ToString()
                    oCmd.Connection = cnt
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = CType(Trans, SqlTransaction)
                    End If

                    dr = oCmd.ExecuteReader()

                    oList.Items.Clear()
                    Do While dr.Read()
                        oList.Items.Add(New ListItem(CStr(dr(1)), CStr(dr(0))))
                    Loop

                    dr.Close()
                    dr = Nothing
                End Using
            Catch e As Exception
                DBControl.FechaDataReader(dr)
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cnt)
            End If

            If Not ex Is Nothing Then
                Throw ex
            End If

        End Sub
		''' <summary>
		''' Returns every row that passes Filtro as a fully loaded BOChecklistGrupoTipo, in whatever
		''' order the database returns them, since no ORDER BY is added. No match gives an empty
		''' array, not Nothing, and a Filtro of Nothing returns all rows, up to nMaxReg when it is
		''' above zero.
		''' </summary>
		Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistGrupoTipo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistGrupoTipo()
			Dim cnt As SqlConnection = Nothing  'conexao com o BD
			Dim sb As StringBuilder
			Dim ex As ApplicationException = Nothing
            Dim dr As SqlDataReader = Nothing
            Dim bWhere As Boolean = False
			Dim arr As New ArrayList()
            Dim obj As BOChecklistGrupoTipo

			'le a conexao
			If Trans Is Nothing Then
				Try
                    cnt = DBControl.GetDBConnection(eDatabases.CHK)
				Catch e As Exception
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
				End Try
			Else
				cnt = Trans.Connection
			End If

			Try
				Using oCmd As New SqlCommand
					'Monta o comando para carregar o objeto
					sb = New StringBuilder()
					sb.Append(SqlSelect())
					If nMaxReg > 0 Then
						' Replace acts on every occurrence of SELECT in the text, and SqlSelect
						' contains it once, so with nMaxReg 50 the query begins SELECT TOP 50
						' followed by the column list; the conditions MontaFiltros appends
						' afterwards are not touched.
						sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
					End If
                    MontaFiltros(Filtro, sb, oCmd, bWhere)
                    oCmd.CommandText = sb.ToString()
                    oCmd.Connection = cnt
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = CType(Trans, SqlTransaction)
                    End If

                    dr = oCmd.ExecuteReader()

                    Do While dr.Read()
                        ' A new object is created for each row, because CarregaDR overwrites every
                        ' field of the object it is given and reusing one would make all array
                        ' slots the same instance.
                        obj = New BOChecklistGrupoTipo()
                        CarregaDR(dr, obj)
                        arr.Add(obj)
                    Loop

                    dr.Close()
                    dr = Nothing
                End Using
            Catch e As Exception
                DBControl.FechaDataReader(dr)
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cnt)
            End If

            If Not ex Is Nothing Then
                Throw ex
            End If

            ' ToArray with the element type builds a BOChecklistGrupoTipo() from the ArrayList,
            ' which is what lets the CType to the typed array succeed.
            Return CType(arr.ToArray(GetType(BOChecklistGrupoTipo)), BOChecklistGrupoTipo())
        End Function
#End Region

		''' <summary>
		''' Appends one condition for each filter value that has a value, in a fixed order, joining
		''' the first with WHERE and the rest with AND, and adds a matching parameter for each.
		''' bWhere is read on entry and updated, so a caller that already wrote a WHERE can pass
		''' True. A Filtro of Nothing, or one with no values set, leaves sb and the command
		''' untouched.
		''' </summary>
		Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistGrupoTipo, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
			If Not Filtro Is Nothing Then
                If Filtro.CodChecklistGrupo.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_CHECKLIST_GRUPO = @CodChecklistGrupo ")
                    oCmd.Parameters.AddWithValue("@CodChecklistGrupo", Filtro.CodChecklistGrupo.Value)
                End If

                If Filtro.CodChecklistGrupoTipo.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_CHECKLIST_GRUPO_TIPO = @CodChecklistGrupoTipo ")
                    oCmd.Parameters.AddWithValue("@CodChecklistGrupoTipo", Filtro.CodChecklistGrupoTipo.Value)
                End If

				If Filtro.CodChecklistTipo.HasValue Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_CHECKLIST_TIPO = @CodChecklistTipo ")
                    oCmd.Parameters.AddWithValue("@CodChecklistTipo", Filtro.CodChecklistTipo.Value)
                End If

                If Filtro.Ordem.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ORDEM = @Ordem ")
                    oCmd.Parameters.AddWithValue("@Ordem", Filtro.Ordem.Value)
                End If

                ' OrdemI and OrdemF form a half-open range: OrdemI 2 with OrdemF 5 matches ORDEM
                ' 2, 3 and 4 but not 5. Either bound may be given alone, and Ordem, if also set,
                ' is added as a further equality.
                If Filtro.OrdemI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ORDEM >= @OrdemI ")
                    oCmd.Parameters.AddWithValue("@OrdemI", Filtro.OrdemI.Value)
                End If

                If Filtro.OrdemF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.ORDEM < @OrdemF ")
                    oCmd.Parameters.AddWithValue("@OrdemF", Filtro.OrdemF.Value)
                End If


                If Filtro.Timestamp.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Unlike the other conditions this one adds no parameter; the value is
                    ' formatted into the text. Rows are kept when their stamp, read as INT, is
                    ' greater than the given number, so 1500 keeps stamps from 1501 upward.
                    sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
                End If
            End If
		End Sub

		''' <summary>
		''' Builds the shared column list and FROM clause for the single-row loaders and
		''' CarregaArray, ending with the alias P and a trailing space so that callers can append
		''' WHERE conditions directly. The column names must match the names CarregaDR reads.
		''' </summary>
		Protected Shared Function SqlSelect() As String
			Dim sb As New StringBuilder()

            sb.Append("SELECT	COD_CHECKLIST_GRUPO ")
            sb.Append("	,COD_CHECKLIST_GRUPO_TIPO ")
            sb.Append("	,COD_CHECKLIST_TIPO ")
            sb.Append("	,ORDEM ")
            ' TSTAMP is cast to INT so it fits the Integer? field in CarregaDR. Salva sends it
            ' back for the concurrency check, and the Timestamp filter compares against it as a
            ' number.
            sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
            sb.Append("FROM	CHECKLIST_GRUPOS_TIPOS P ")

			Return sb.ToString()
		End Function

        ''' <summary>
        ''' Copies the five columns of the current reader row into obj's fields by column name, so
        ''' the reader must already be positioned on a row and the query must expose a column named
        ''' TSTAMP. A database NULL becomes Nothing in the matching Integer? field, and every field
        ''' is written, so no value from an earlier load survives.
        ''' </summary>
        Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOChecklistGrupoTipo)
            If oDR("COD_CHECKLIST_GRUPO") IsNot DBNull.Value Then
                obj._CodChecklistGrupo = CType(oDR("COD_CHECKLIST_GRUPO"), Integer?)
            Else
                obj._CodChecklistGrupo = Nothing
            End If
            If oDR("COD_CHECKLIST_GRUPO_TIPO") IsNot DBNull.Value Then
                obj._CodChecklistGrupoTipo = CType(oDR("COD_CHECKLIST_GRUPO_TIPO"), Integer?)
            Else
                obj._CodChecklistGrupoTipo = Nothing
            End If
            If oDR("COD_CHECKLIST_TIPO") IsNot DBNull.Value Then
                obj._CodChecklistTipo = CType(oDR("COD_CHECKLIST_TIPO"), Integer?)
            Else
                obj._CodChecklistTipo = Nothing
            End If
            If oDR("ORDEM") IsNot DBNull.Value Then
                obj._Ordem = CType(oDR("ORDEM"), Integer?)
            Else
                obj._Ordem = Nothing
            End If
            If oDR("TSTAMP") IsNot DBNull.Value Then
                obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
            Else
                obj._Tstamp = Nothing
            End If
        End Sub

#Region "Insert/Update/Delete"

		''' <summary>
		''' Inserts obj when it has no COD_CHECKLIST_GRUPO_TIPO and updates it otherwise, then reads
		''' back its code and timestamp so the object matches the stored row. With Trans given the
		''' work runs in the caller's transaction and commit or rollback stays with the caller;
		''' otherwise Salva opens its own transaction and commits it only after the statement and
		''' the read-backs have succeeded.
		''' </summary>
		Public Shared Sub Salva(ByRef obj As BOChecklistGrupoTipo, Optional ByVal Trans As Object = Nothing)
			Dim cnt As SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim bNovoRegistro As Boolean
            Dim bTransFromOutside As Boolean

			If Trans Is Nothing Then
                bTransFromOutside = False
				Try
                    cnt = DBControl.GetDBConnection(eDatabases.CHK)
				Catch e As Exception
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
				End Try
            Else
                bTransFromOutside = True
                cnt = CType(Trans.Connection(), System.Data.SqlClient.SqlConnection)
            End If

            Try
                If Not bTransFromOutside Then
                    ' The own transaction starts before any command, so the write and the identity
                    ' and timestamp queries are committed or rolled back together.
                    Trans = cnt.BeginTransaction()
                End If

                Using oCmd As New SqlCommand
                    oCmd.Connection = cnt
                    oCmd.Transaction = CType(Trans, SqlTransaction)

                    sb = New StringBuilder()

					'define o comando de atualizacao ou criacao de novo objeto
                    With oCmd
                        ' Carrega, CarregaArray and Salva fill the code from the stored row, so an
                        ' object obtained from them takes the update branch.
                        If Not obj._CodChecklistGrupoTipo.HasValue Then

                            'monta sql para insert
                            bNovoRegistro = True
                            sb.Append("INSERT INTO CHECKLIST_GRUPOS_TIPOS( ")
                            sb.Append("	COD_CHECKLIST_GRUPO ")
                            sb.Append("	,COD_CHECKLIST_TIPO ")
                            sb.Append("	,ORDEM ")
                            sb.Append(") VALUES ( ")
                            sb.Append("	@COD_CHECKLIST_GRUPO ")
                            sb.Append("	,@COD_CHECKLIST_TIPO ")
                            sb.Append("	,@ORDEM ")
                            sb.Append(") ")
                        Else
                            'monta sql para update
                            sb.Append("UPDATE CHECKLIST_GRUPOS_TIPOS SET ")
                            sb.Append("	COD_CHECKLIST_GRUPO = @COD_CHECKLIST_GRUPO ")
                            sb.Append("	,COD_CHECKLIST_TIPO = @COD_CHECKLIST_TIPO ")
                            sb.Append("	,ORDEM = @ORDEM ")
                            sb.Append("WHERE	COD_CHECKLIST_GRUPO_TIPO = @COD_CHECKLIST_GRUPO_TIPO ")
                            ' The update only matches while the row still carries the timestamp
                            ' read at load time. The value travels as the INT read in SqlSelect
                            ' and is compared with the row's stamp in that INT form.
                            sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                            ' obj._Tstamp is passed as it stands; after a load or a successful
                            ' Salva it holds the stamp last read for that row.
                            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                        End If

                        'define os parametros do comando
                        ParametrosSqlCommand(oCmd, obj)

                        'executa o comando de alteracao
                        .CommandText = sb.ToString()
                        ' For an update, no affected row means the row has been deleted or its
                        ' stamp has changed since obj was read; this is reported as changed data
                        ' rather than as an SQL error.
                        If .ExecuteNonQuery() = 0 Then
                            'não foi alterada a linha, gera erro
                            ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")))
                            ' Only an own transaction is rolled back here; with a caller's
                            ' transaction the error is still raised, but the rollback decision
                            ' stays with the caller.
                            If Not bTransFromOutside Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If
                            ' Exit Try skips the read-backs and the commit, runs the Finally
                            ' block, and reaches the Throw after it with ex set.
                            Exit Try
                        End If

                    End With

                    'se for insercao, carrega o codigo
                    If bNovoRegistro Then
                        oCmd.Parameters.Clear()
                        ' The parameters were cleared before reusing the command. SELECT
                        ' @@IDENTITY runs on the same connection and transaction straight after
                        ' the INSERT and returns the last identity value generated there, which
                        ' becomes the new code.
                        oCmd.CommandText = "SELECT @@IDENTITY"

                        obj._CodChecklistGrupoTipo = CInt(oCmd.ExecuteScalar())
                    End If
                    ' The stored TSTAMP is read back in its INT form, so the next update of this
                    ' object compares against the current value.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_GRUPOS_TIPOS WHERE COD_CHECKLIST_GRUPO_TIPO = @COD_CHECKLIST_GRUPO_TIPO"
                    oCmd.Parameters.AddWithValue("@COD_CHECKLIST_GRUPO_TIPO", obj._CodChecklistGrupoTipo.Value)
                    obj._Tstamp = CInt(oCmd.ExecuteScalar())
                End Using

                'sucesso, faz commit
                If Not bTransFromOutside Then
                    ' The commit comes after both read-backs, so when Salva returns without error
                    ' obj's code and stamp belong to a committed row.
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex1 As SqlException
                'violacao de chave
                If ex1.Number = SQL_CHAVE_DUPLICADA Or ex1.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                    ' Either duplicate-key number gives a message saying the group and type pair
                    ' cannot repeat; any other SQL error number gets the general save message.
                    ' Both keep the SqlException as inner exception.
                    ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular"),
                                                                        String.Format("{0} {1} e {2}.", _
                                                                            ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                                                                            ML.Valor("TabCHECKLIST_TIPOSSingular"), ML.Valor("TabCHECKLIST_GRUPOSSingular"))), ex1)
                Else
                    ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), ex1)
                End If
                If Not bTransFromOutside AndAlso Trans IsNot Nothing Then
                    ' A SqlTransaction loses its Connection once it has been committed or rolled
                    ' back, including when the server has already ended it, so Rollback is only
                    ' attempted while the connection is still attached.
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                ' This Throw leaves only after the Finally block has run, so the connection is
                ' released before the caller sees the error.
                Throw ex
            Catch ex1 As Exception
                'erro de outra natureza
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), ex1)
                If Not bTransFromOutside AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw ex
            Finally
                ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
                If bNovoRegistro AndAlso ex IsNot Nothing Then obj._CodChecklistGrupoTipo = Nothing : obj._Tstamp = Nothing
                ' Runs for every outcome, whether success, changed data or exception, and releases
                ' the connection whenever Salva opened it.
                If Not bTransFromOutside Then
                    DBControl.ReleaseDBConnection(cnt)
                End If
            End Try

            ' Reached with ex set only through the Exit Try path above, where ex holds the
            ' changed-data error.
            If Not ex Is Nothing Then
                Throw ex
            End If
		End Sub

        ''' <summary>
        ''' Deletes the row with obj's code inside the caller's transaction or its own, without the
        ''' timestamp check that Salva applies. A delete that matches no row raises no error, and
        ''' obj itself is not changed.
        ''' </summary>
        Public Shared Sub Remove(ByRef obj As BOChecklistGrupoTipo, Optional ByVal Trans As Object = Nothing)
            Dim cnt As SqlConnection = Nothing
            Dim sb As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim bTransFromOutside As Boolean

            If Trans Is Nothing Then
                bTransFromOutside = False
                Try
                    cnt = DBControl.GetDBConnection(eDatabases.CHK)
                Catch e As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), e)
                End Try
            Else
                bTransFromOutside = True
                cnt = CType(Trans.Connection(), System.Data.SqlClient.SqlConnection)
            End If


            Try
                If Not bTransFromOutside Then
                    Trans = cnt.BeginTransaction()
                End If

                Using oCmd As New SqlCommand
                    'Monta o comando para apagar o objeto
                    oCmd.Connection = cnt
                    oCmd.Transaction = CType(Trans, SqlTransaction)

                    With oCmd
                        sb = New StringBuilder()
                        sb.Append("DELETE FROM CHECKLIST_GRUPOS_TIPOS ")
                        sb.Append("WHERE	COD_CHECKLIST_GRUPO_TIPO = @COD_CHECKLIST_GRUPO_TIPO ")

                        ' Reading .Value of a code with no value throws InvalidOperationException;
                        ' that happens inside the Try after the own transaction began, so it is
                        ' wrapped, rolled back and raised like any other failure.
                        .Parameters.AddWithValue("@COD_CHECKLIST_GRUPO_TIPO", obj._CodChecklistGrupoTipo.Value)

                        .CommandText = sb.ToString()
                        .ExecuteNonQuery()
                    End With
                End Using

                If Not bTransFromOutside Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex1 As SqlException
                ' Unlike those in Salva, these handlers do not throw; ex is raised only after the
                ' connection below has been released.
                If ex1.Number = SQL_POSSUI_DEPENDENCIAS Then
                    ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), ex1)
                Else
                    ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), ex1)
                End If
                If Not bTransFromOutside AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex1 As Exception
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_GRUPOS_TIPOSSingular")), ex1)
                If Not bTransFromOutside AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try

            If Not bTransFromOutside Then
                DBControl.ReleaseDBConnection(cnt)
            End If
            If Not ex Is Nothing Then
                Throw ex
            End If
        End Sub

        ''' <summary>
        ''' Adds the column parameters shared by the INSERT and the UPDATE in Salva. The code
        ''' parameter is added only when obj has a code, which suits both statements: the INSERT
        ''' does not use it and the UPDATE's WHERE needs it. A field without a value is sent as a
        ''' typed Int parameter holding DBNull, so the column is written as NULL.
        ''' </summary>
        Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOChecklistGrupoTipo)
            With oCmd
                If obj._CodChecklistGrupoTipo.HasValue Then
                    .Parameters.AddWithValue("@COD_CHECKLIST_GRUPO_TIPO", obj._CodChecklistGrupoTipo.Value)
                End If

                If obj._CodChecklistGrupo.HasValue Then
                    .Parameters.AddWithValue("@COD_CHECKLIST_GRUPO", obj._CodChecklistGrupo)
                Else
                    ' The Int type is set explicitly because DBNull on its own gives no type to
                    ' infer from the value.
                    .Parameters.Add("@COD_CHECKLIST_GRUPO", SqlDbType.Int)
                    .Parameters("@COD_CHECKLIST_GRUPO").Value = DBNull.Value
                End If

                If obj._CodChecklistTipo.HasValue Then
                    .Parameters.AddWithValue("@COD_CHECKLIST_TIPO", obj._CodChecklistTipo)
                Else
                    .Parameters.Add("@COD_CHECKLIST_TIPO", SqlDbType.Int)
                    .Parameters("@COD_CHECKLIST_TIPO").Value = DBNull.Value
                End If

                If obj._Ordem.HasValue Then
                    .Parameters.AddWithValue("@ORDEM", obj._Ordem.Value)
                Else
                    .Parameters.Add("@ORDEM", SqlDbType.Int)
                    .Parameters("@ORDEM").Value = DBNull.Value
                End If
            End With
        End Sub
#End Region

#End Region

	End Class

End Namespace
