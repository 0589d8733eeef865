' Reads and writes rows of the CHECKLIST_RESPOSTAS table for BOChecklistResposta objects through
' shared ADO.NET methods. Every load method either opens its own connection through DBControl and
' releases it at the end, or borrows the connection of a caller-supplied transaction and leaves it
' open. SqlSelect provides the common column list and FROM clause, MontaFiltros appends optional
' conditions, and CarregaDR copies one reader row into the object's fields. Salva and Remove start
' a local transaction when none is given and commit or roll it back themselves; with an external
' transaction, commit, rollback and connection release are left to the caller. Failures after the
' connection is obtained are wrapped in ApplicationException with a localized message.
Imports SyleNia
Imports TeldeRex

Namespace Checklist
''' <summary>
''' Every member is Shared and the class keeps no state between calls, so each call builds its own
''' command and gets or borrows its own connection.
''' </summary>
Public Class DBChecklistResposta

#Region " Métodos de Carga "

	''' <summary>
	''' Looks up one row by its COD_CHECKLIST_RESPOSTA and fills obj from it. Returns True when a
	''' row was found; returns False and leaves obj unchanged when none matched. Trans is typed as
	''' Object, so its Connection property is reached late-bound.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOChecklistResposta, _
		ByVal CodChecklistResposta As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sb As System.Text.StringBuilder
		Dim ex As ApplicationException = Nothing
		Dim dr As SqlClient.SqlDataReader = Nothing
		' Stays False unless the reader returns a row, which is how the caller tells "not found"
		' apart from success.
		Dim bOK As Boolean = False

		' SE NÃO FOI INICIADA TRANSAÇÃO...
		If Trans Is Nothing Then
			' INICIA CONEXÃO COM BASE DE DADOS
			Try
				' A connection failure is thrown at once because nothing has been opened yet that
				' would need releasing.
				oConn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch exSQL As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)
			End Try
			' SE FOI INICIADA TRANSAÇÃO...
		Else
			' RECUPERA A CONEXÃO DA TRANSAÇÃO
			oConn = Trans.Connection
		End If

		' Errors in this block are stored in ex instead of thrown, so the connection release below
		' runs before the exception leaves the method.
		Try
			sb = New System.Text.StringBuilder
			' SqlSelect ends with "FROM CHECKLIST_RESPOSTAS P " including the trailing space, so
			' the WHERE clause can be appended directly.
			sb.Append(SqlSelect())
			sb.Append("WHERE  COD_CHECKLIST_RESPOSTA = @COD_CHECKLIST_RESPOSTA ")
			Using oCmd As New SqlClient.SqlCommand(sb.ToString, oConn)
				oCmd.Parameters.AddWithValue("@COD_CHECKLIST_RESPOSTA", CodChecklistResposta)
				If Trans IsNot Nothing Then
					' A command on a connection that has a pending transaction must be enlisted in
					' that transaction, or SqlClient refuses to execute it.
					oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				End If

				dr = oCmd.ExecuteReader
				' Only the first row is read; if more than one matched, the rest are ignored.
				If dr.Read Then
					bOK = True
					CarregaDR(dr, obj)
				End If
				' The reader is closed before the connection is released or reused by the caller,
				' since an open reader blocks other commands on the same connection.
				dr.Close()
			End Using

		Catch exSQL As Exception
			' dr is still Nothing here when the failure happened before ExecuteReader returned.
			DBControl.FechaDataReader(dr)
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)

		End Try

		' CASO NÃO TENHA SIDO FORNECIDA UMA TRANSAÇÃO, LIBERA A CONEXÃO...
		If Trans Is Nothing Then
			' Only a connection opened by this method is released; a transaction's connection
			' belongs to the caller.
			DBControl.ReleaseDBConnection(oConn)
		End If

		If ex IsNot Nothing Then
			Throw ex
		End If

		Return bOK

	End Function

    ''' <summary>
    ''' Looks up the response for one question within one evaluation group and fills obj from it.
    ''' Returns True when a row matched and False otherwise, with obj left unchanged in that case.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOChecklistResposta, _
    ByVal CodChecklistAvaliacaoGrupo As Integer, _
    ByVal CodChecklistQuestao As Integer, _
   Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bOK As Boolean = False

        ' SE NÃO FOI INICIADA TRANSAÇÃO...
        If Trans Is Nothing Then
            ' INICIA CONEXÃO COM BASE DE DADOS
            Try
                oConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch exSQL As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)
            End Try
            ' SE FOI INICIADA TRANSAÇÃO...
        Else
            ' RECUPERA A CONEXÃO DA TRANSAÇÃO
            oConn = Trans.Connection
        End If

        Try
            ' Each condition's parameter is added next to the text that uses it, and CommandText
            ' is set only once the whole statement is built.
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  COD_CHECKLIST_QUESTAO = @CodChecklistQuestao ")
                oCmd.Parameters.AddWithValue("@CodChecklistQuestao", CodChecklistQuestao)
                sb.Append("AND  COD_CHECKLIST_AVALIACAO_GRUPO = @CodChecklistAvaliacaoGrupo ")
                oCmd.Parameters.AddWithValue("@CodChecklistAvaliacaoGrupo", CodChecklistAvaliacaoGrupo)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                dr = oCmd.ExecuteReader
                If dr.Read Then
                    bOK = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' Clearing the reference keeps the catch block below from acting on a reader that
                ' was already closed.
                dr = Nothing
            End Using

        Catch exSQL As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)

        End Try

        ' CASO NÃO TENHA SIDO FORNECIDA UMA TRANSAÇÃO, LIBERA A CONEXÃO...
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If ex IsNot Nothing Then
            Throw ex
        End If
        Return bOK

    End Function

    ''' <summary>
    ''' Fills oList with one ListItem per response row, ordered by question and then group, skipping
    ''' the codes found in oExceptionList. Both lists are reached late-bound through their Items
    ''' property. A positive nMaxReg limits the result with TOP; zero or less returns every matching
    ''' row.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
   ByVal Filtro As FiltroChecklistResposta, _
   ByVal oExceptionList As Object, _
   Optional ByVal nMaxReg As Integer = 0, _
   Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        ' Records whether a WHERE has been written, so every later condition is joined with AND.
        ' It is passed ByRef to MontaFiltros so both pieces of code share it.
        Dim bWhere As Boolean = False

        ' SE NÃO FOI INICIADA TRANSAÇÃO...
        If Trans Is Nothing Then
            ' INICIA CONEXÃO COM BASE DE DADOS
            Try
                oConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch exSQL As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)
            End Try
            ' SE FOI INICIADA TRANSAÇÃO...
        Else
            ' RECUPERA A CONEXÃO DA TRANSAÇÃO
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' VARCHAR(11) holds any Int32 including its sign, -2147483648 being 11 characters.
                ' Question 7 in group 3 gives the label "7 - 3".
                sb.Append("COD_CHECKLIST_RESPOSTA, CAST(COD_CHECKLIST_QUESTAO AS VARCHAR(11)) + ' - ' + " & _
               " CAST(COD_CHECKLIST_AVALIACAO_GRUPO AS VARCHAR(11)) ")
                ' The alias P is required because MontaFiltros writes its conditions as P.column.
                sb.Append("FROM	CHECKLIST_RESPOSTAS AS P ")

                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' The count check avoids writing an empty "NOT IN ( )", which SQL Server rejects
                ' as a syntax error.
                If oExceptionList IsNot Nothing AndAlso _
                           oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Each excluded value gets its own numbered parameter; three items give "NOT
                    ' IN ( @Excecao0,@Excecao1,@Excecao2 )", with each item's Value bound to the
                    ' matching name.
                    sb.Append(" COD_CHECKLIST_RESPOSTA NOT IN ( ")
                    Dim oSB As New System.Text.StringBuilder
                    Dim nExcecao As Integer = 0
                    For Each item As ListItem In oExceptionList.Items
                        If (oSB.Length > 0) Then oSB.Append(",")
                        oSB.Append("@Excecao" & nExcecao.ToString)
                        oCmd.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, item.Value)
                        nExcecao += 1
                    Next
                    sb.Append(oSB.ToString)
                    sb.Append(" ) ")
                End If
                ' ORDER BY has to follow every condition, so it is appended only after the filters
                ' and the exclusion list.
                sb.Append("ORDER BY COD_CHECKLIST_QUESTAO, COD_CHECKLIST_AVALIACAO_GRUPO ")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If

                dr = oCmd.ExecuteReader

                ' The list is cleared only after the query has run, so a failure in ExecuteReader
                ' leaves the previous items in place; a failure during the loop leaves a partly
                ' filled list.
                oList.Items.Clear()

                Do While dr.Read
                    ' Column 1, the "question - group" label, becomes the item's text and column
                    ' 0, the response code, its value.
                    oList.Items.Add(New ListItem(dr(1), dr(0)))
                Loop

                dr.Close()
                dr = Nothing

            End Using

        Catch exSQL As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)

        End Try

        ' CASO NÃO TENHA SIDO FORNECIDA UMA TRANSAÇÃO, LIBERA A CONEXÃO...
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If ex IsNot Nothing Then
            Throw ex
        End If

    End Sub
    ''' <summary>
    ''' Returns every row that passes Filtro as a typed array, or an empty array when nothing
    ''' matches. A positive nMaxReg limits the result with TOP, and a Nothing Filtro applies no
    ''' condition.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistResposta, _
                               Optional ByVal nMaxReg As Integer = 0, _
                               Optional ByVal Trans As Object = Nothing) As BOChecklistResposta()

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        ' Rows are gathered in an ArrayList because their count is unknown until the reader is
        ' exhausted.
        Dim alArray As New ArrayList
        Dim obj As BOChecklistResposta

        ' SE NÃO FOI INICIADA TRANSAÇÃO...
        If Trans Is Nothing Then
            ' INICIA CONEXÃO COM BASE DE DADOS
            Try
                oConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch exSQL As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)
            End Try
            ' SE FOI INICIADA TRANSAÇÃO...
        Else
            ' RECUPERA A CONEXÃO DA TRANSAÇÃO
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)

                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If

                dr = oCmd.ExecuteReader()

                Do While dr.Read
                    ' A fresh object is created per row because CarregaDR writes into an instance
                    ' it is given rather than returning a new one.
                    obj = New BOChecklistResposta
                    CarregaDR(dr, obj)
                    alArray.Add(obj)
                Loop

                dr.Close()
                dr = Nothing

            End Using

        Catch exSQL As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)

        End Try
        ' CASO NÃO TENHA SIDO FORNECIDA UMA TRANSAÇÃO, LIBERA A CONEXÃO...
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If ex IsNot Nothing Then
            Throw ex
        End If

        ' ToArray with the element type yields a real BOChecklistResposta() array, so the CType to
        ' the array type succeeds.
        Return CType(alArray.ToArray(GetType(BOChecklistResposta)), BOChecklistResposta())

    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistResposta, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If (Not Filtro Is Nothing) Then
            If (Filtro.CodChecklistAvaliacaoGrupo.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST_AVALIACAO_GRUPO = @CodChecklistAvaliacaoGrupo ")
                oCmd.Parameters.AddWithValue("@CodChecklistAvaliacaoGrupo", Filtro.CodChecklistAvaliacaoGrupo.Value)
            End If
            If (Filtro.CodChecklistQuestao.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST_QUESTAO = @CodChecklistQuestao ")
                oCmd.Parameters.AddWithValue("@CodChecklistQuestao", Filtro.CodChecklistQuestao.Value)
            End If
            If (Filtro.CodChecklistResposta.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST_RESPOSTA = @CodChecklistResposta ")
                oCmd.Parameters.AddWithValue("@CodChecklistResposta", Filtro.CodChecklistResposta.Value)
            End If
            If (Filtro.Conforme.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CONFORME = @Conforme ")
                oCmd.Parameters.AddWithValue("@Conforme", Filtro.Conforme.Value)
            End If
            ' The comment filter is a LIKE with the value exactly as given, so wildcards are up to
            ' the caller: "%abc%" matches text containing abc, while a value without wildcards
            ' behaves as an equality test. Empty or whitespace-only values add no condition.
            If (Not String.IsNullOrWhiteSpace(Filtro.Comentario)) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COMENTARIO LIKE @Comentario ")
                oCmd.Parameters.AddWithValue("@Comentario", Filtro.Comentario)
            End If
            If (Filtro.Timestamp.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps rows whose stamp, cast to INT as SqlSelect does, is greater than the given
                ' value; the value is formatted into the SQL text rather than bound as a
                ' parameter.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
        End If
    End Sub

	''' <summary>
	''' Builds the column list and FROM clause with alias P and no WHERE, so callers append
	''' conditions and joins after it; the TOP rewrites depend on the text starting with "SELECT".
	''' TSTAMP is cast to INT so that it fits the object's Int32? stamp field, the same form Salva
	''' compares against.
	''' </summary>
	Protected Shared Function SqlSelect() As String

		Dim sb As New System.Text.StringBuilder()
        sb.Append("SELECT	P.COD_CHECKLIST_AVALIACAO_GRUPO ")
        sb.Append("	,P.COD_CHECKLIST_RESPOSTA ")
        sb.Append("	,P.COD_CHECKLIST_QUESTAO ")
        sb.Append("	,P.CONFORME ")
        sb.Append("	,P.COMENTARIO ")
        sb.Append("	,P.REGRA_NAO_CONFORME ")
        sb.Append("	,P.RESPOSTA_DATA ")
        sb.Append("	,P.RESPOSTA_NUMERO ")
        sb.Append("	,P.RESPOSTA_TEXTO ")
        sb.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	CHECKLIST_RESPOSTAS P ")

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields, reading each column by name, so the reader
    ''' must carry every column SqlSelect lists. DBNull becomes Nothing for the numeric, boolean and
    ''' date fields and String.Empty for the text fields, so a loaded object never holds Nothing in
    ''' its strings.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOChecklistResposta)

        If oDR("COD_CHECKLIST_AVALIACAO_GRUPO") IsNot DBNull.Value Then
            obj._CodChecklistAvaliacaoGrupo = CType(oDR("COD_CHECKLIST_AVALIACAO_GRUPO"), Int32?)
        Else
            obj._CodChecklistAvaliacaoGrupo = Nothing
        End If

		If oDR("COD_CHECKLIST_QUESTAO") IsNot DBNull.Value Then
			obj._CodChecklistQuestao = CType(oDR("COD_CHECKLIST_QUESTAO"), Int32?)
		Else
			obj._CodChecklistQuestao = Nothing
		End If

		If oDR("COD_CHECKLIST_RESPOSTA") IsNot DBNull.Value Then
			obj._CodChecklistResposta = CType(oDR("COD_CHECKLIST_RESPOSTA"), Int32?)
		Else
			obj._CodChecklistResposta = Nothing
		End If

        If oDR("COD_CHECKLIST_AVALIACAO_GRUPO") IsNot DBNull.Value Then
            obj._CodChecklistAvaliacaoGrupo = CType(oDR("COD_CHECKLIST_AVALIACAO_GRUPO"), Int32?)
        Else
            obj._CodChecklistAvaliacaoGrupo = Nothing
        End If

        If oDR("CONFORME") IsNot DBNull.Value Then
            obj._Conforme = CType(oDR("CONFORME"), Boolean?)
        Else
            obj._Conforme = Nothing
        End If

        ' A NULL comment loads as an empty string, and ParametrosSqlCommand writes an empty string
        ' back as NULL, so saving a loaded object keeps the column NULL.
        If oDR("COMENTARIO") IsNot DBNull.Value Then
            obj._Comentario = CType(oDR("COMENTARIO"), String)
        Else
            obj._Comentario = String.Empty
        End If

        If oDR("REGRA_NAO_CONFORME") IsNot DBNull.Value Then
            obj._RegraNaoConforme = CType(oDR("REGRA_NAO_CONFORME"), String)
        Else
            obj._RegraNaoConforme = String.Empty
        End If

        If oDR("RESPOSTA_DATA") IsNot DBNull.Value Then
            obj._RespostaData = CType(oDR("RESPOSTA_DATA"), Date?)
        Else
            obj._RespostaData = Nothing
        End If

        ' The stored number maps to Decimal?, matching the SqlDbType.Decimal used when it is
        ' written as NULL.
        If oDR("RESPOSTA_NUMERO") IsNot DBNull.Value Then
            obj._RespostaNumero = CType(oDR("RESPOSTA_NUMERO"), Decimal?)
        Else
            obj._RespostaNumero = Nothing
        End If

        If oDR("RESPOSTA_TEXTO") IsNot DBNull.Value Then
            obj._RespostaTexto = CType(oDR("RESPOSTA_TEXTO"), String)
        Else
            obj._RespostaTexto = String.Empty
        End If

        ' TSTAMP is already an INT here because of the cast in SqlSelect.
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Int32?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

#End Region

#Region "Métodos de Persistência"

    ''' <summary>
    ''' Inserts obj when it has no COD_CHECKLIST_RESPOSTA, otherwise updates the row only if its
    ''' stamp still matches obj's. After the write it reads back the new code for an insert and the
    ''' current stamp in both cases, storing them in obj. Throws ApplicationException when no row is
    ''' affected, on a duplicate key and on any other failure.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOChecklistResposta, _
    Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim bInsert As Boolean
        Dim sb As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        ' Decides who commits or rolls back and who releases the connection: this method when True
        ' is not set, the caller when it is.
        Dim bTransExterna As Boolean

        ' SE NÃO FOI INICIADA TRANSAÇÃO
        If Trans Is Nothing Then
            ' INDICA QUE A TRANSAÇÃO SERÁ CONTROLADA LOCALMENTE
            bTransExterna = False

            ' INICIA CONEXÃO COM BASE DE DADOS
            Try
                oConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch exSQL As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)
            End Try

            ' SE FOI INICIADA TRANSAÇÃO EXTERNA
        Else
            ' INDICA QUE A TRANSAÇÃO SERÁ CONTROLADA FORA DESTE MÉTODO
            bTransExterna = True

            ' RECUPERA A CONEXÃO DA TRANSAÇÃO
            oConn = Trans.Connection

        End If

        Try
            If bTransExterna = False Then
                ' A local transaction makes the write and the read-backs a single unit. Trans is
                ' ByVal, so assigning it here does not change the caller's variable.
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                sb = New System.Text.StringBuilder
                With oCmd
                    ' COD_CHECKLIST_RESPOSTA is not in the INSERT column list; the database
                    ' supplies it and it is read back after the insert.
                    If obj._CodChecklistResposta.HasValue = False Then
                        bInsert = True
                        sb.Append("INSERT INTO CHECKLIST_RESPOSTAS( ")
                        sb.Append("	COD_CHECKLIST_AVALIACAO_GRUPO ")
                        sb.Append("	,COD_CHECKLIST_QUESTAO ")
                        sb.Append("	,CONFORME ")
                        sb.Append("	,COMENTARIO ")
                        sb.Append("	,REGRA_NAO_CONFORME ")
                        sb.Append("	,RESPOSTA_DATA ")
                        sb.Append("	,RESPOSTA_NUMERO ")
                        sb.Append("	,RESPOSTA_TEXTO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_CHECKLIST_AVALIACAO_GRUPO ")
                        sb.Append("	,@COD_CHECKLIST_QUESTAO ")
                        sb.Append("	,@CONFORME ")
                        sb.Append("	,@COMENTARIO ")
                        sb.Append("	,@REGRA_NAO_CONFORME ")
                        sb.Append("	,@RESPOSTA_DATA ")
                        sb.Append("	,@RESPOSTA_NUMERO ")
                        sb.Append("	,@RESPOSTA_TEXTO ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE CHECKLIST_RESPOSTAS SET ")
                        sb.Append("	COD_CHECKLIST_AVALIACAO_GRUPO = @COD_CHECKLIST_AVALIACAO_GRUPO ")
                        sb.Append("	,COD_CHECKLIST_QUESTAO = @COD_CHECKLIST_QUESTAO ")
                        sb.Append("	,CONFORME = @CONFORME ")
                        sb.Append("	,COMENTARIO = @COMENTARIO ")
                        sb.Append("	,REGRA_NAO_CONFORME = @REGRA_NAO_CONFORME ")
                        sb.Append("	,RESPOSTA_DATA = @RESPOSTA_DATA ")
                        sb.Append("	,RESPOSTA_NUMERO = @RESPOSTA_NUMERO ")
                        sb.Append("	,RESPOSTA_TEXTO = @RESPOSTA_TEXTO ")
                        sb.Append("WHERE	COD_CHECKLIST_RESPOSTA = @COD_CHECKLIST_RESPOSTA ")
                        ' The TSTAMP read by SqlSelect is cast to INT, so it is compared here with
                        ' the row's current stamp cast the same way. If the row was changed or deleted
                        ' since it was loaded, nothing matches and no row is updated.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' The code parameter is bound only when the code has a value, which is the
                    ' update case, the only statement that uses it.
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = sb.ToString
                    ' Zero affected rows on an update means the stamp no longer matched or the row
                    ' is gone; the error is recorded, a local transaction is rolled back, and the
                    ' exception is thrown after the Finally block.
                    If .ExecuteNonQuery = 0 Then
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")))

                        ' Se ocorreu erro de concorrência em um objeto que não pertence a uma transação externa...
                        If Not bTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If

                        ' Exit Try skips the read-backs and the commit, but the Finally block
                        ' still runs before the Throw below.
                        Exit Try
                    End If
                End With

                If bInsert Then
                    oCmd.Parameters.Clear()
                    ' Runs on the same connection and transaction right after the INSERT,
                    ' returning the last identity value generated in this session.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodChecklistResposta = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_RESPOSTAS WHERE COD_CHECKLIST_RESPOSTA = @COD_CHECKLIST_RESPOSTA"
                ' The code always has a value at this point, either kept from the update or read
                ' back from the insert.
                oCmd.Parameters.AddWithValue("@COD_CHECKLIST_RESPOSTA", obj._CodChecklistResposta.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            If bTransExterna = False Then
                ' Commit comes only after both read-backs succeed, so a failure in them also rolls
                ' back the insert.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch exSQL As SqlClient.SqlException

            ' A duplicate key error gets a message stating that the evaluation group and question
            ' pair may not repeat; every other SQL error gets the generic save message.
            If exSQL.Number = SQL_CHAVE_DUPLICADA Or exSQL.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_RESPOSTASSingular"), String.Format("{0} {1} e {2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("TabCHECKLIST_AVALIACAO_GRUPOSSingular"), ML.Valor("TabCHECKLIST_QUESTAOSSingular"))), exSQL)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)
            End If

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection becomes Nothing once the transaction is no longer
                ' usable, so Rollback is attempted only while it can still run.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' The exception leaves here, but the Finally block below still resets obj after a
            ' failed insert and releases a local connection.
            Throw ex

        Catch exSQL As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw ex

        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bInsert AndAlso ex IsNot Nothing Then obj._CodChecklistResposta = Nothing : obj._Tstamp = Nothing
            ' Only a connection this method opened is released; with an external transaction the
            ' connection stays open for the caller.
            If Not bTransExterna Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' Reached by the concurrency path, where ex was set and Exit Try was used instead of
        ' throwing.
        If ex IsNot Nothing Then
            Throw ex
        End If

    End Sub

    ''' <summary>
    ''' Deletes the row whose code is in obj, inside a local transaction when none is given. obj
    ''' must have a code, since .Value on an empty code fails and is reported as a removal error.
    ''' The affected row count is not checked, so a code that matches no row completes without an
    ''' exception, and obj itself is not changed.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOChecklistResposta, _
   Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bTransExterna As Boolean

        ' SE NÃO FOI INICIADA TRANSAÇÃO
        If Trans Is Nothing Then
            ' INDICA QUE A TRANSAÇÃO SERÁ CONTROLADA LOCALMENTE
            bTransExterna = False

            ' INICIA CONEXÃO COM BASE DE DADOS
            Try
				oConn = DBControl.GetDBConnection(eDatabases.CHK)
			Catch exSQL As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)
			End Try

            ' SE FOI INICIADA TRANSAÇÃO EXTERNA
        Else
            ' INDICA QUE A TRANSAÇÃO SERÁ CONTROLADA FORA DESTE MÉTODO
            bTransExterna = True

            ' RECUPERA A CONEXÃO DA TRANSAÇÃO
            oConn = Trans.Connection

        End If

        Try
            If bTransExterna = False Then
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                With oCmd
                    sb = New System.Text.StringBuilder
                    sb.Append("DELETE FROM CHECKLIST_RESPOSTAS ")
                    sb.Append("WHERE	COD_CHECKLIST_RESPOSTA = @COD_CHECKLIST_RESPOSTA ")
                    .Parameters.AddWithValue("@COD_CHECKLIST_RESPOSTA", obj._CodChecklistResposta.Value)
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If bTransExterna = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch exSQL As SqlClient.SqlException

            ' A foreign-key dependency error gets its own message; any other SQL error gets the
            ' generic removal message.
            If exSQL.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)
            End If

            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch exSQL As Exception
			ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)

			If Not bTransExterna AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

		End Try

		' The connection is released after the catch blocks so that it happens on success and
		' failure alike, just before any stored error is thrown.
		If Not bTransExterna Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If ex IsNot Nothing Then
			Throw ex
		End If

	End Sub

#End Region


#Region "Métodos Auxiliares"

	''' <summary>
	''' Binds every column parameter used by the INSERT and UPDATE statements of Salva. Missing
	''' values are sent as DBNull with an explicit SqlDbType so the parameter still has a SQL type,
	''' and empty or whitespace-only strings are sent as NULL; a comment of "  " is stored as NULL.
	''' </summary>
	Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOChecklistResposta)

		With oCmd
			If obj._CodChecklistResposta.HasValue Then
				.Parameters.AddWithValue("@COD_CHECKLIST_RESPOSTA", obj._CodChecklistResposta.Value)
			End If

            If obj._CodChecklistAvaliacaoGrupo.HasValue Then
                ' The Nullable itself is passed; a Nullable that has a value boxes to its plain
                ' Integer, so the parameter receives the number.
                .Parameters.AddWithValue("@COD_CHECKLIST_AVALIACAO_GRUPO", obj._CodChecklistAvaliacaoGrupo)
            Else
                .Parameters.Add("@COD_CHECKLIST_AVALIACAO_GRUPO", SqlDbType.Int)
                .Parameters("@COD_CHECKLIST_AVALIACAO_GRUPO").Value = DBNull.Value
            End If

            If obj._CodChecklistQuestao.HasValue Then
				.Parameters.AddWithValue("@COD_CHECKLIST_QUESTAO", obj._CodChecklistQuestao)
			Else
				.Parameters.Add("@COD_CHECKLIST_QUESTAO", SqlDbType.Int)
				.Parameters("@COD_CHECKLIST_QUESTAO").Value = DBNull.Value
			End If

            If obj._Conforme.HasValue Then
                .Parameters.AddWithValue("@CONFORME", obj._Conforme.Value)
            Else
                .Parameters.Add("@CONFORME", SqlDbType.Bit)
                .Parameters("@CONFORME").Value = DBNull.Value
            End If

            If Not String.IsNullOrWhiteSpace(obj._Comentario) Then
                .Parameters.AddWithValue("@COMENTARIO", obj._Comentario)
            Else
                .Parameters.Add("@COMENTARIO", SqlDbType.VarChar)
                .Parameters("@COMENTARIO").Value = DBNull.Value
            End If

            If Not String.IsNullOrWhiteSpace(obj._RegraNaoConforme) Then
                .Parameters.AddWithValue("@REGRA_NAO_CONFORME", obj._RegraNaoConforme)
            Else
                .Parameters.Add("@REGRA_NAO_CONFORME", SqlDbType.VarChar)
                .Parameters("@REGRA_NAO_CONFORME").Value = DBNull.Value
            End If

            If obj._RespostaData.HasValue Then
                .Parameters.AddWithValue("@RESPOSTA_DATA", obj._RespostaData.Value)
            Else
                .Parameters.Add("@RESPOSTA_DATA", SqlDbType.DateTime)
                .Parameters("@RESPOSTA_DATA").Value = DBNull.Value
            End If

            If obj._RespostaNumero.HasValue Then
                .Parameters.AddWithValue("@RESPOSTA_NUMERO", obj._RespostaNumero.Value)
            Else
                .Parameters.Add("@RESPOSTA_NUMERO", SqlDbType.Decimal)
                .Parameters("@RESPOSTA_NUMERO").Value = DBNull.Value
            End If

            If Not String.IsNullOrWhiteSpace(obj._RespostaTexto) Then
                .Parameters.AddWithValue("@RESPOSTA_TEXTO", obj._RespostaTexto)
            Else
                .Parameters.Add("@RESPOSTA_TEXTO", SqlDbType.VarChar)
                .Parameters("@RESPOSTA_TEXTO").Value = DBNull.Value
            End If
        End With

    End Sub

#End Region

    ''' <summary>
    ''' Finds the most recent answer to one question for a team or a vehicle, joining each response
    ''' to its evaluation group and evaluation and keeping the first row ordered by the evaluation's
    ''' DATAHORA descending. tipoObjeto picks the filter: Equipe uses codEquipe, and any other value
    ''' uses codVeiculo. Returns True and fills obj when a row is found, otherwise False with obj
    ''' unchanged.
    ''' </summary>
    Public Shared Function CarregaUltimaResposta(
            ByRef obj As BOChecklistResposta,
            ByVal tipoObjeto As eChecklistTipoObjeto,
            ByVal codChecklistQuestao As Integer,
            ByVal codEquipe As Integer?,
            ByVal codVeiculo As Integer?,
            Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bOK As Boolean = False

        ' SE NÃO FOI INICIADA TRANSAÇÃO...
        If Trans Is Nothing Then
            ' INICIA CONEXÃO COM BASE DE DADOS
            Try
                oConn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch exSQL As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)
            End Try
            ' SE FOI INICIADA TRANSAÇÃO...
        Else
            ' RECUPERA A CONEXÃO DA TRANSAÇÃO
            oConn = Trans.Connection
        End If

        Try
            sb = New System.Text.StringBuilder
            sb.Append(SqlSelect())
            sb.Replace("SELECT", "SELECT TOP 1")
            ' The joins go straight after SqlSelect's "FROM CHECKLIST_RESPOSTAS P", which is why
            ' that text ends with the table and its alias.
            sb.AppendLine("	INNER JOIN CHECKLIST_AVALIACOES_GRUPOS AG	ON P.COD_CHECKLIST_AVALIACAO_GRUPO = AG.COD_CHECKLIST_AVALIACAO_GRUPO")
            sb.AppendLine("	INNER JOIN CHECKLIST_AVALIACOES A			ON AG.COD_CHECKLIST_AVALIACAO = A.COD_CHECKLIST_AVALIACAO")
            sb.AppendLine("WHERE P.COD_CHECKLIST_QUESTAO = @CodChecklistQuestao")
            If tipoObjeto = eChecklistTipoObjeto.Equipe Then
                sb.AppendLine("AND   A.COD_EQUIPE = @CodEquipe")
            Else
                sb.AppendLine("AND   A.COD_VEICULO = @CodVeiculo")
            End If
            sb.AppendLine("ORDER BY A.DATAHORA DESC")
            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oConn)
                oCmd.Parameters.AddWithValue("@CodChecklistQuestao", codChecklistQuestao)
                ' Only the parameter named in the WHERE clause is bound, so the unused team or
                ' vehicle code is never read.
                If tipoObjeto = eChecklistTipoObjeto.Equipe Then
                    oCmd.Parameters.AddWithValue("@CodEquipe", codEquipe)
                Else
                    oCmd.Parameters.AddWithValue("@CodVeiculo", codVeiculo)
                End If
                If Trans IsNot Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If

                dr = oCmd.ExecuteReader
                If dr.Read Then
                    bOK = True
                    ' Because of TOP 1 and the descending order, the row read comes from the
                    ' latest evaluation that answered this question for the chosen team or
                    ' vehicle.
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch exSQL As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_RESPOSTASSingular")), exSQL)

        End Try

        ' CASO NÃO TENHA SIDO FORNECIDA UMA TRANSAÇÃO, LIBERA A CONEXÃO...
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If ex IsNot Nothing Then
            Throw ex
        End If

        Return bOK

    End Function

End Class
End Namespace
