' Reads, lists, saves and deletes rows of the TERMOS_ASSINATURAS table, mapping them to and from
' BOTermoAssinatura objects. Each public method follows one pattern: it takes the connection of
' the caller's transaction, or opens a connection from obj.CurrentDB or UseDB; it runs a
' parameterized command; and it releases only a connection it opened itself. Queries start from
' SqlSelect, get an optional TOP and the WHERE conditions built by MontaFiltros, and each row
' becomes an object through CarregaDR. Writes bind their values through ParametrosSqlCommand.
' Errors are wrapped in ApplicationException with a message from ML.Valor and are thrown after the
' connection is released.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

Public Class DBTermoAssinatura

    ''' <summary>
    ''' Loads the row whose COD_TERMO_ASSINATURA equals CodTermoAssinatura into obj and returns
    ''' True. If no row matches, it returns False and leaves obj's fields as they were. Only the
    ''' first row the reader returns is copied.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTermoAssinatura, _
                                   ByVal CodTermoAssinatura As Int32, _
                                   Optional ByVal Trans As Object = Nothing) _
                                   As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        ' e holds the wrapped error so the connection can be released before the error is thrown.
        Dim e As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bLidos As Boolean = False

        ' Without a transaction, the connection comes from obj.CurrentDB, so obj must have
        ' CurrentDB set. A failure here is thrown at once because nothing has been opened yet that
        ' needs release.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                                             ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
            End Try
        Else
            ' Trans is late-bound, so it must expose Connection. The command is enlisted in it
            ' below because SqlClient rejects a command on a connection with a pending local
            ' transaction unless the command's Transaction is set.
            oConn = Trans.Connection
        End If

        Try
            sbSql = New StringBuilder
            sbSql.Append(SqlSelect)
            ' SqlSelect ends with the FROM clause and its alias P, so the WHERE clause can follow
            ' it directly.
            sbSql.Append("WHERE  COD_TERMO_ASSINATURA = @COD_TERMO_ASSINATURA ")

            Using oCmd As New SqlCommand(sbSql.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_TERMO_ASSINATURA", _
                                                CodTermoAssinatura)

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()

                ' Read returns False when nothing matches. bLidos then stays False and CarregaDR
                ' is not called.
                If oDR.Read() Then
                    bLidos = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()

            End Using
        Catch ex As Exception
            ' The reader may still be open, or may be Nothing if ExecuteReader failed. Either way
            ' it goes to DBControl.FechaDataReader before the connection is released below.
            DBControl.FechaDataReader(oDR)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                                                       ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
        End Try

        ' Only a connection this method opened is released. A caller's transaction keeps its
        ' connection for the caller's further work.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        ' The error is thrown only after the release above, so a failed read does not hold the
        ' connection.
        If e IsNot Nothing Then
            Throw e
        End If


        Return bLidos
    End Function

    ''' <summary>
    ''' Loads by the pair COD_TERMO_PACIENTE and TIPO_PESSOA. The result is the same found flag as
    ''' in Carrega, typed as Object. Both arguments must have values.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTermoAssinatura, _
                                    ByVal CodTermoPaciente As System.Nullable(Of Int32), _
                                    ByVal TipoPessoa As System.Nullable(Of Int32), _
                                    Optional ByVal Trans As Object = Nothing) _
                                    As Object
        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        Dim e As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bLidos As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                                             ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sbSql = New StringBuilder
                sbSql.Append(SqlSelect)
                sbSql.Append("WHERE  COD_TERMO_PACIENTE = @COD_TERMO_PACIENTE ")
                ' Reading .Value of an empty Nullable throws InvalidOperationException. Because
                ' that happens inside the Try, a missing argument ends as the wrapped load error.
                oCmd.Parameters.AddWithValue("@COD_TERMO_PACIENTE", CodTermoPaciente.Value)
                sbSql.Append("AND  TIPO_PESSOA = @TIPO_PESSOA ")
                oCmd.Parameters.AddWithValue("@TIPO_PESSOA", TipoPessoa.Value)

                oCmd.CommandText = sbSql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader

                If oDR.Read() Then
                    bLidos = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
                ' The reader is set to Nothing after Close, so a failure while the command is
                ' disposed gives FechaDataReader Nothing instead of a closed reader.
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"),
                                                       ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If e IsNot Nothing Then
            Throw e
        End If

        Return bLidos
    End Function

    ''' <summary>
    ''' Fills oList with one item per matching row. Each item's text is "COD_TERMO_PACIENTE -
    ''' TIPO_PESSOA" and its value is COD_TERMO_ASSINATURA, and codes listed in oExceptionList are
    ''' left out. Both lists are late-bound and must expose Items.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                    ByVal Filtro As FiltroTermoAssinatura, _
                                    ByVal oExceptionList As Object, _
                                    Optional ByVal nMaxReg As Int32 = 0, _
                                    Optional ByVal Trans As Object = Nothing, _
                                    Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        Dim e As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing

        ' bWhere records whether WHERE has already been written, so every later condition starts
        ' with AND. It passes ByRef through MontaFiltros and is then used for the exclusion
        ' clause.
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                                             ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sbSql = New StringBuilder
                sbSql.Append("SELECT	")
                ' An nMaxReg of 0 or less means no limit. For example, 50 produces "SELECT TOP 50
                ' COD_TERMO_ASSINATURA, ...".
                If nMaxReg > 0 Then
                    sbSql.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                ' VARCHAR(11) holds any Int32 as text, sign included. Code 12 with type 1 gives
                ' "12 - 1". If either column is NULL, SQL Server's default settings make the sum
                ' NULL, and ToString turns that DBNull into an empty text.
                sbSql.Append("COD_TERMO_ASSINATURA, CAST(COD_TERMO_PACIENTE AS VARCHAR(11)) + ' - ' + CAST(TIPO_PESSOA AS VARCHAR(11)) ")
                ' The alias P is required because MontaFiltros qualifies its columns with P.
                sbSql.Append("FROM	TERMOS_ASSINATURAS AS P ")

                MontaFiltros(Filtro, sbSql, oCmd, bWhere)

                ' An exception list that is Nothing or empty adds no clause, so the query never
                ' gets an empty "NOT IN ( )".
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sbSql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sbSql.Append(" AND ")
                    End If
                    sbSql.Append(" COD_TERMO_ASSINATURA NOT IN ( ")
                    Dim sbTemp As New StringBuilder
                    Dim nExcecao As Int32 = 0

                    ' Each excluded value gets its own numbered parameter. Three items give
                    ' "COD_TERMO_ASSINATURA NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )". Each item
                    ' must be a list item, because the loop variable is typed that way.
                    For Each Item As SyleNia.ListItem In oExceptionList.Items
                        If sbTemp.Length > 0 Then
                            sbTemp.Append(",")
                        End If
                        sbTemp.Append("@EXCECAO" & nExcecao.ToString())
                        oCmd.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString(), Item.Value)
                        nExcecao += 1
                    Next

                    sbSql.Append(sbTemp.ToString())
                    sbSql.Append(" ) ")
                End If

                ' ORDER BY 2 sorts on the display text, which compares as a string. So "10 - 1"
                ' comes before "9 - 1".
                sbSql.Append("ORDER BY 2 ")

                oCmd.CommandText = sbSql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                ' The list is cleared only after ExecuteReader succeeds, so a failing query leaves
                ' the old items in place.
                oList.Items.Clear()


                While oDR.Read()
                    ' Column 1 is the display text and column 0 is the code used as the item
                    ' value.
                    oList.Items.Add(New SyleNia.ListItem(oDR(1).ToString, oDR(0)))
                End While

                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                                                       ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If e IsNot Nothing Then
            Throw e
        End If

    End Sub

    ''' <summary>
    ''' Returns one new BOTermoAssinatura per matching row. A query with no matches returns an empty
    ''' array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTermoAssinatura, _
                                        Optional ByVal nMaxReg As Int32 = 0, _
                                        Optional ByVal Trans As Object = Nothing, _
                                        Optional ByVal UseDB As eDatabases = eDatabases.Producao) _
                                        As BOTermoAssinatura()

        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        Dim e As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alTemp As New ArrayList()
        Dim obj As BOTermoAssinatura


        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                                             ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sbSql = New StringBuilder
                sbSql.Append(SqlSelect)

                If nMaxReg > 0 Then
                    ' Replace changes every "SELECT" in the builder. It runs before MontaFiltros,
                    ' so the subquery that the CodPaciente filter appends keeps its own SELECT
                    ' without a TOP.
                    sbSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                MontaFiltros(Filtro, sbSql, oCmd, bWhere)

                oCmd.CommandText = sbSql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If


                oDR = oCmd.ExecuteReader

                While oDR.Read()
                    obj = New BOTermoAssinatura
                    ' Each object records the database it came from. Salva and Remove later open
                    ' their connection from CurrentDB, so they reach the same database.
                    obj.CurrentDB = UseDB
                    CarregaDR(oDR, obj)
                    alTemp.Add(obj)
                End While


                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), _
                                                       ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If e IsNot Nothing Then
            Throw e
        End If

        ' ArrayList.ToArray with the element type builds a typed array, which the CType then
        ' accepts.
        Return CType(alTemp.ToArray(GetType(BOTermoAssinatura)), BOTermoAssinatura())
    End Function

    ''' <summary>
    ''' Runs the same query as CarregaArray but fills a DataTable. Its columns carry the names from
    ''' SqlSelect, with TSTAMP already cast to int.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroTermoAssinatura, _
                                     Optional ByVal nMaxReg As Int32 = 0, _
                                     Optional ByVal Trans As Object = Nothing, _
                                     Optional ByVal UseDB As eDatabases = eDatabases.Producao) _
                                     As DataTable

        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        Dim e As ApplicationException = Nothing
        ' The table is created before the query. A query with no rows still returns a table,
        ' holding the selected columns and no rows.
        Dim oDT As DataTable = New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                                             ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sbSql = New StringBuilder
                sbSql.Append(SqlSelect)

                If nMaxReg > 0 Then
                    sbSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                MontaFiltros(Filtro, sbSql, oCmd, bWhere)

                oCmd.CommandText = sbSql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                Dim oDA As New SqlDataAdapter(oCmd)
                ' SqlDataAdapter.Fill reads every row into oDT. No reader variable exists here, so
                ' the Catch has no reader to close.
                oDA.Fill(oDT)
                oDA.Dispose()

            End Using
        Catch ex As Exception
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                                                       ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If e IsNot Nothing Then
            Throw e
        End If

        Return oDT


    End Function


    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTermoAssinatura, _
                                      ByRef sb As StringBuilder, _
                                      ByRef oCmd As SqlCommand, _
                                      ByRef bWhere As Boolean)

        If Filtro IsNot Nothing Then
            If Filtro.CodTermoPaciente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TERMO_PACIENTE = @CodTermoPaciente ")
                oCmd.Parameters.AddWithValue("@CodTermoPaciente", Filtro.CodTermoPaciente.Value)
            End If

            If Filtro.CodTermoAssinatura.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TERMO_ASSINATURA = @CodTermoAssinatura ")
                oCmd.Parameters.AddWithValue("@CodTermoAssinatura", Filtro.CodTermoAssinatura.Value)
            End If

            ' In VB, Nothing compares equal to String.Empty, so a Nothing Documento adds no
            ' condition. No wildcard is added here, so a partial match needs % in the value the
            ' caller supplies.
            If Filtro.Documento <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DOCUMENTO LIKE @Documento ")
                oCmd.Parameters.AddWithValue("@Documento", Filtro.Documento)
            End If

            ' Same rule as Documento: Nothing or an empty string skips the condition, and any LIKE
            ' pattern comes from the caller.
            If Filtro.Responsavel <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.RESPONSAVEL LIKE @Responsavel ")
                oCmd.Parameters.AddWithValue("@Responsavel", Filtro.Responsavel)
            End If

            If Filtro.TipoPessoa.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_PESSOA = @TipoPessoa ")
                oCmd.Parameters.AddWithValue("@TipoPessoa", Filtro.TipoPessoa.Value)
            End If

            ' The stamp is written into the SQL as a number and keeps only later rows. For
            ' example, Timestamp 1000 keeps rows whose INT-cast TSTAMP is 1001 or higher.
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

            ' Restricts rows to the patient terms of one COD_PACIENTE through a subquery on
            ' TERMOS_PACIENTES. It is combined by AND with any CodTermoPaciente condition above.
            If Filtro.CodPaciente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" P.COD_TERMO_PACIENTE IN (SELECT COD_TERMO_PACIENTE FROM TERMOS_PACIENTES WHERE COD_PACIENTE = {0}) ", Filtro.CodPaciente.Value)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Contains exactly one "SELECT", which the TOP replacement relies on. TSTAMP is cast to
    ''' INT so CarregaDR reads it as Int32 and Salva compares it as INT for the concurrency check.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sbSql As New StringBuilder

        ' CarregaDR reads columns by name, so their order matters only to the DataTable from
        ' CarregaDT. That table's columns follow this order.
        sbSql.Append("SELECT	ASSINATURA ")
        sbSql.Append("	,COD_TERMO_ASSINATURA ")
        sbSql.Append("	,COD_TERMO_PACIENTE ")
        sbSql.Append("	,DOCUMENTO ")
        sbSql.Append("	,RESPONSAVEL ")
        sbSql.Append("	,TIPO_PESSOA ")
        sbSql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' No WHERE clause ends this text, so each caller appends its own conditions after the
        ' alias P.
        sbSql.Append("FROM	TERMOS_ASSINATURAS P ")

        Return sbSql.ToString
    End Function

    ''' <summary>
    ''' Copies the current row into obj's fields by column name. NULL becomes Nothing for the binary
    ''' and numeric fields and String.Empty for the two text fields. ParametrosSqlCommand writes
    ''' empty text back as NULL, so a round trip keeps the value.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTermoAssinatura)

        If oDR("ASSINATURA") IsNot DBNull.Value Then
            obj._Assinatura = CType(oDR("ASSINATURA"), Byte())
        Else
            obj._Assinatura = Nothing
        End If

        If oDR("COD_TERMO_ASSINATURA") IsNot DBNull.Value Then
            obj._CodTermoAssinatura = CType(oDR("COD_TERMO_ASSINATURA"), Int32)
        Else
            ' A code with no value makes Salva treat the object as new and run an INSERT.
            obj._CodTermoAssinatura = Nothing
        End If

        If oDR("COD_TERMO_PACIENTE") IsNot DBNull.Value Then
            obj._CodTermoPaciente = CType(oDR("COD_TERMO_PACIENTE"), Int32)
        Else
            obj._CodTermoPaciente = Nothing
        End If

        If oDR("DOCUMENTO") IsNot DBNull.Value Then
            obj._Documento = CType(oDR("DOCUMENTO"), String)
        Else
            obj._Documento = String.Empty
        End If

        If oDR("RESPONSAVEL") IsNot DBNull.Value Then
            obj._Responsavel = CType(oDR("RESPONSAVEL"), String)
        Else
            obj._Responsavel = String.Empty
        End If

        If oDR("TIPO_PESSOA") IsNot DBNull.Value Then
            obj._TipoPessoa = CType(oDR("TIPO_PESSOA"), Int32)
        Else
            obj._TipoPessoa = Nothing
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            ' Salva's UPDATE compares this stamp with the row's current one. It must come from the
            ' INT cast in SqlSelect.
            obj._Tstamp = CType(oDR("TSTAMP"), Int32)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Writes obj in one of three ways. With no code, it inserts and reads back the generated code.
    ''' With SaveAs and a code, it inserts that code explicitly. Otherwise it updates the row,
    ''' guarded by the stamp. When no transaction is passed, it opens its own and commits or rolls
    ''' it back.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTermoAssinatura, _
                            Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        Dim e As ApplicationException = Nothing
        ' bHasInTrans decides ownership: only when it is False does this method begin, commit,
        ' roll back and dispose the transaction and release the connection.
        Dim bHasInTrans As Boolean

        If Trans Is Nothing Then
            bHasInTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                                                             ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
            End Try
        Else
            bHasInTrans = True
            oConn = Trans.Connection
        End If

        ' True only when the database generates the code. In that case the code is read back on
        ' success and cleared in Finally on failure.
        Dim bInsertedObject As Boolean = False
        Try

            If Not bHasInTrans Then
                ' An own transaction keeps the write and the reads of stamp and identity on one
                ' connection. @@IDENTITY belongs to the session.
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                sbSql = New StringBuilder

                ' Or evaluates both sides, which is harmless here. No code gives an insert. SaveAs
                ' with a code gives an insert that the block below changes to carry the code. A
                ' code without SaveAs gives an update.
                If (Not obj._CodTermoAssinatura.HasValue) Or (obj.SaveAs And obj._CodTermoAssinatura.HasValue) Then

                    bInsertedObject = True

                    sbSql.Append("INSERT INTO TERMOS_ASSINATURAS( ")
                    sbSql.Append("	ASSINATURA ")
                    sbSql.Append("	,COD_TERMO_PACIENTE ")
                    sbSql.Append("	,DOCUMENTO ")
                    sbSql.Append("	,RESPONSAVEL ")
                    sbSql.Append("	,TIPO_PESSOA ")
                    sbSql.Append(") VALUES ( ")
                    sbSql.Append("	@ASSINATURA ")
                    sbSql.Append("	,@COD_TERMO_PACIENTE ")
                    sbSql.Append("	,@DOCUMENTO ")
                    sbSql.Append("	,@RESPONSAVEL ")
                    sbSql.Append("	,@TIPO_PESSOA ")
                    sbSql.Append(") ")

                    ' For SaveAs with a code, the two Replace calls add COD_TERMO_ASSINATURA to
                    ' the column list and the value list. bInsertedObject is cleared so the code
                    ' is not read back afterwards. The first pattern has no "@", so it never
                    ' matches inside the VALUES list. With no code SaveAs stays a plain insert.
                    If obj.SaveAs AndAlso obj._CodTermoAssinatura.HasValue Then
                        bInsertedObject = False
                        sbSql.Replace(",COD_TERMO_PACIENTE", ",COD_TERMO_ASSINATURA ,COD_TERMO_PACIENTE ")
                        sbSql.Replace(",@COD_TERMO_PACIENTE", ",@COD_TERMO_ASSINATURA ,@COD_TERMO_PACIENTE ")
                    End If

                Else
                    sbSql.Append("UPDATE TERMOS_ASSINATURAS SET ")
                    sbSql.Append("	ASSINATURA = @ASSINATURA ")
                    sbSql.Append("	,COD_TERMO_PACIENTE = @COD_TERMO_PACIENTE ")
                    sbSql.Append("	,DOCUMENTO = @DOCUMENTO ")
                    sbSql.Append("	,RESPONSAVEL = @RESPONSAVEL ")
                    sbSql.Append("	,TIPO_PESSOA = @TIPO_PESSOA ")
                    sbSql.Append("WHERE	COD_TERMO_ASSINATURA = @COD_TERMO_ASSINATURA ")
                    ' Optimistic concurrency check. SqlSelect read TSTAMP as INT and the
                    ' column is cast to INT here too, so the update matches only while the row is unchanged
                    ' since it was loaded. No match means zero rows affected.
                    sbSql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                    ' Binds the stamp last set by CarregaDR or by an earlier Salva.
                    oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                End If

                ' @COD_TERMO_ASSINATURA is bound only when the code has a value. That matches the
                ' commands: the plain insert never references it, while the explicit-code insert
                ' and the update do.
                ParametrosSqlCommand(oCmd, obj)

                oCmd.CommandText = sbSql.ToString()

                ' Zero rows on an update means the row was deleted or its stamp changed. For
                ' example, obj was loaded at stamp 1000 and another save moved the row to 1001.
                ' Exit Try skips the read-backs and the commit, Finally still runs, and e is
                ' thrown at the end of the method.
                If oCmd.ExecuteNonQuery() = 0 Then
                    e = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), _
                                                         ML.Valor("TabTERMOS_ASSINATURASSingular")))
                    If Not bHasInTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
                ' A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    ' For a generated row the key is @@IDENTITY, and otherwise it is the bound
                    ' code. The stamp is read before the parameters are cleared below.
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TERMOS_ASSINATURAS WHERE COD_TERMO_ASSINATURA = " & If(bInsertedObject, "@@IDENTITY", "@COD_TERMO_ASSINATURA")
                    obj._Tstamp = CInt(oCmd.ExecuteScalar)
                End If
                ' The parameters are cleared before this query because the query binds none of
                ' them.
                If bInsertedObject Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodTermoAssinatura = CType(oCmd.ExecuteScalar(), Integer)
                End If
            End Using
            ' Commits only the transaction begun above. A caller's transaction stays open for the
            ' caller to finish.
            If Not bHasInTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException

            ' The two duplicate-key error numbers become a message that names COD_TERMO_PACIENTE
            ' and TIPO_PESSOA as the pair that cannot repeat.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                e = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"),
                                                            ML.Valor("TabTERMOS_ASSINATURASSingular"),
                                                            String.Format("{0} {1} e {2}.",
                                                                            ML.Valor("WNaoPodeHaverRepeticaoEntre"),
                                                                            ML.Valor("frmTermosAssinaturasColCOD_TERMO_PACIENTE"),
                                                                            ML.Valor("frmTermosAssinaturasColTIPO_PESSOA"))),
                                                ex)
            Else
                e = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"),
                                                                ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
            End If

            If Not bHasInTrans AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction is no longer usable,
                ' and Rollback is skipped in that case. Dispose still runs.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Finally runs before this exception leaves the method.
            Throw e

        Catch ex As Exception

            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"),
                                                        ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)

            If Not bHasInTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw e

        Finally
            ' After a failed generated insert, the code is cleared so obj looks new again and a
            ' retry inserts. A SaveAs insert with an explicit code keeps its code.
            If bInsertedObject AndAlso e IsNot Nothing Then obj._CodTermoAssinatura = Nothing
            If Not bHasInTrans Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' Reached with e set only on the Exit Try path, where no exception was thrown inside the
        ' Try.
        If e IsNot Nothing Then
            Throw e
        End If

    End Sub

    ''' <summary>
    ''' Deletes the row with obj's code. An empty code throws inside the Try and ends as the wrapped
    ''' removal error. The affected row count is not checked, so an absent row is deleted without
    ''' error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTermoAssinatura, _
                            Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sbSql As StringBuilder
        Dim e As ApplicationException = Nothing
        ' bExternalTrans ends up True when the caller passed Trans. It is False when this
        ' method begins and ends its own transaction.
        Dim bExternalTrans As Boolean = True

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                ' The connection comes from obj.CurrentDB.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                                                             ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                ' The DELETE runs in its own transaction only when the caller gave none.
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                With oCmd
                    sbSql = New StringBuilder
                    sbSql.Append("DELETE FROM TERMOS_ASSINATURAS ")
                    sbSql.Append("WHERE	COD_TERMO_ASSINATURA = @COD_TERMO_ASSINATURA ")

                    .Parameters.AddWithValue("@COD_TERMO_ASSINATURA", obj._CodTermoAssinatura.Value)

                    .CommandText = sbSql.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException

            ' A foreign-key dependency error number gets its own message. All other SQL errors get
            ' the general removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                e = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), _
                                                           ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
            Else
                e = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                                                           ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' As in Salva, Rollback runs only while the transaction still has a connection.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            e = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                                                       ML.Valor("TabTERMOS_ASSINATURASSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' The connection is released before the error is thrown, and only when this method opened
        ' it.
        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If e IsNot Nothing Then
            Throw e
        End If

    End Sub

    ''' <summary>
    ''' Binds the values for INSERT and UPDATE. Each NULL is sent with an explicit SqlDbType,
    ''' because a DBNull value gives no type to infer. Empty text is stored as NULL, so an empty
    ''' string is never saved.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOTermoAssinatura)
        With oCmd

            If obj._CodTermoAssinatura.HasValue Then
                .Parameters.AddWithValue("@COD_TERMO_ASSINATURA", obj._CodTermoAssinatura.Value)
            End If

            If obj._Assinatura IsNot Nothing Then
                .Parameters.AddWithValue("@ASSINATURA", obj._Assinatura)
            Else
                ' SqlDbType.Image is the type used for NULL in the binary ASSINATURA column.
                .Parameters.Add("@ASSINATURA", SqlDbType.Image)
                .Parameters("@ASSINATURA").Value = DBNull.Value
            End If

            If obj._CodTermoPaciente.HasValue Then
                .Parameters.AddWithValue("@COD_TERMO_PACIENTE", obj._CodTermoPaciente.Value)
            Else
                .Parameters.Add("@COD_TERMO_PACIENTE", SqlDbType.Int)
                .Parameters("@COD_TERMO_PACIENTE").Value = DBNull.Value
            End If

            ' Nothing also counts as empty under VB string comparison, so both end as a VarChar
            ' NULL.
            If obj._Documento <> String.Empty Then
                .Parameters.AddWithValue("@DOCUMENTO", obj._Documento)
            Else
                .Parameters.Add("@DOCUMENTO", SqlDbType.VarChar)
                .Parameters("@DOCUMENTO").Value = DBNull.Value
            End If

            If obj._Responsavel <> String.Empty Then
                .Parameters.AddWithValue("@RESPONSAVEL", obj._Responsavel)
            Else
                .Parameters.Add("@RESPONSAVEL", SqlDbType.VarChar)
                .Parameters("@RESPONSAVEL").Value = DBNull.Value
            End If

            If obj._TipoPessoa.HasValue Then
                .Parameters.AddWithValue("@TIPO_PESSOA", obj._TipoPessoa.Value)
            Else
                .Parameters.Add("@TIPO_PESSOA", SqlDbType.Int)
                .Parameters("@TIPO_PESSOA").Value = DBNull.Value
            End If

        End With
    End Sub

End Class
