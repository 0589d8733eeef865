' Reads and writes rows of the APP_CHAMADOS table with ADO.NET and maps them to and from
' BOAPPChamado objects. The load methods share one column list from SqlSelect, one WHERE builder
' in MontaFiltros and one row mapper in CarregaDR, and return a single object, an array or a
' DataTable. Salva chooses between INSERT and UPDATE from the object's key and database, and
' Remove deletes by key. Every public method takes an optional caller transaction. With one, the
' method runs on that transaction's connection and leaves the connection and the outcome to the
' caller. Without one, it acquires its own connection, and for writes its own transaction, and
' releases them itself.
Imports System
Imports System.Text
Imports System.Collections
Imports System.Data
Imports System.Data.SqlClient
Imports EVTADOR.APP192

Namespace APP192
    ''' <summary>
    ''' The class has only Shared methods and no fields, so it keeps no state between calls; methods
    ''' pass everything to each other through parameters.
    ''' </summary>
    Public Class DBAPPChamado

#Region "Métodos para consultas (SELECT)"

#Region "Método Carrega()"
        ''' <summary>
        ''' Loads the row whose COD_APP_CHAMADO equals CodAppChamado into obj and returns True; when
        ''' no row matches, it returns False and leaves obj untouched. The connection is chosen from
        ''' obj.CurrentDB, so obj must be non-null and set to the intended database before the call.
        ''' Trans is typed as Object and used late-bound, so whatever is passed must expose
        ''' Connection and be assignable to SqlCommand.Transaction.
        ''' </summary>
        Public Shared Function Carrega(ByRef obj As BOAPPChamado, CodAppChamado As Integer, Optional Trans As Object = Nothing) As Boolean
            ' Declara as variáveis de banco de dados necessárias
            Dim oCn As SqlConnection = Nothing
            Dim sSql As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bRet As Boolean = False

            ' A connection is opened only when no transaction is given; a failure to connect is
            ' wrapped and thrown at once, before any query state exists.
            If Trans Is Nothing Then
                Try
                    oCn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex2 As Exception
                    Throw New ApplicationException("APPChamado: Erro durante a conexão com o banco de dados. ", ex2)
                End Try
            Else
                ' Reusing the transaction's connection makes the read run inside the caller's
                ' transaction.
                oCn = Trans.Connection
            End If

            Try
                sSql = New StringBuilder
                sSql.Append(SqlSelect)
                ' SqlSelect ends with a space after the table alias, so WHERE can be appended
                ' directly; the key goes in as a parameter, not as text.
                sSql.Append("WHERE  COD_APP_CHAMADO = @COD_APP_CHAMADO ")
                Using oCmd As New SqlCommand(sSql.ToString(), oCn)
                    oCmd.Parameters.AddWithValue("@COD_APP_CHAMADO", CodAppChamado)
                    ' SqlClient requires a command on a connection with a pending transaction to
                    ' carry that transaction, otherwise ExecuteReader fails.
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If

                    ' Executa a query
                    oDR = oCmd.ExecuteReader

                    ' Only the first row is read; any further rows with the same COD_APP_CHAMADO
                    ' would be ignored.
                    If oDR.Read Then
                        bRet = True
                        CarregaDR(oDR, obj)
                    End If
                    oDR.Close()
                End Using
            Catch ex2 As Exception
                ' Errors are stored in ex instead of thrown here, so the connection release below
                ' still runs before the exception leaves the method.
                DBControl.FechaDataReader(oDR)
                ex = New ApplicationException("Erro durante a carga do APPChamado. ", ex2)
            End Try

            ' The connection is released only if this method acquired it; a caller's connection
            ' stays open for its transaction.
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(oCn)
            End If

            If Not ex Is Nothing Then Throw ex

            Return bRet

        End Function
#End Region

#Region "Método CarregaArray()"
        ''' <summary>
        ''' Returns every row matching Filtro as a new BOAPPChamado, in reader order, capped at
        ''' nMaxReg when that is positive. No match gives a zero-length array, not Nothing. The
        ''' database argument picks the connection only when Trans is Nothing; with a transaction,
        ''' the transaction's connection decides.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroAPPChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOAPPChamado()
            ' Declara as variáveis de banco de dados necessárias
            Dim oCn As SqlConnection = Nothing
            Dim sSql As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            ' Starts as False because SqlSelect contains no WHERE, so the first filter that
            ' MontaFiltros adds opens the clause.
            Dim bFirstWhere As Boolean = False
            Dim alRet As New ArrayList
            Dim obj As BOAPPChamado

            If Trans Is Nothing Then
                Try
                    oCn = DBControl.GetDBConnection(database)
                Catch ex2 As Exception
                    Throw New ApplicationException("APPChamado: Erro durante a conexão com o banco de dados. ", ex2)
                End Try
            Else
                oCn = Trans.Connection
            End If

            Try
                ' Faz a carga do objeto
                Using oCmd As New SqlCommand

                    sSql = New StringBuilder
                    sSql.Append(SqlSelect)

                    ' Replace touches every occurrence of SELECT in the builder, so it must run
                    ' before MontaFiltros, whose ChamadoAberto subquery also contains SELECT. With
                    ' nMaxReg = 50 the text starts with SELECT TOP 50 followed by the column list;
                    ' zero or negative values add no limit.
                    If nMaxReg > 0 Then
                        sSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                    End If

                    ' Writes the WHERE text and adds its parameters to this same command, which is
                    ' why the command is created before the filters are built.
                    MontaFiltros(Filtro, sSql, oCmd, bFirstWhere)

                    oCmd.CommandText = sSql.ToString()
                    oCmd.Connection = oCn
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If

                    ' Executa a query
                    oDR = oCmd.ExecuteReader

                    While oDR.Read()
                        ' A fresh object per row is needed because CarregaDR writes into the
                        ' instance it is given; reusing one would fill the list with references to
                        ' a single object.
                        obj = New BOAPPChamado
                        CarregaDR(oDR, obj)
                        alRet.Add(obj)
                    End While
                    oDR.Close()
                    oDR = Nothing

                End Using
            Catch ex2 As Exception
                ' oDR is Nothing here if the failure came before ExecuteReader or after the loop
                ' had closed and cleared the reader.
                DBControl.FechaDataReader(oDR)
                ex = New ApplicationException("Erro durante a carga do array de APPChamado. ", ex2)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(oCn)
            End If

            If Not ex Is Nothing Then Throw ex

            ' ToArray with the element type builds an array whose runtime type is BOAPPChamado(),
            ' which is what lets DirectCast succeed; the parameterless ToArray would return
            ' Object() and the cast would fail.
            Return DirectCast(alRet.ToArray(GetType(BOAPPChamado)), BOAPPChamado())

        End Function
#End Region

#Region "Método CarregaDT()"
        ''' <summary>
        ''' Runs the same filtered query as CarregaArray but returns the raw rows in a DataTable
        ''' whose columns are those listed in SqlSelect, without going through CarregaDR. Without a
        ''' transaction it always connects to eDatabases.Producao, since there is no database
        ''' argument.
        ''' </summary>
        Public Shared Function CarregaDT(ByVal Filtro As FiltroAPPChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
            ' Declara as variáveis de banco de dados necessárias
            Dim oCn As SqlConnection = Nothing
            Dim sSql As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim dt As New DataTable
            Dim bFirstWhere As Boolean = False

            If Trans Is Nothing Then
                Try
                    oCn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex2 As Exception
                    Throw New ApplicationException("APPChamado: Erro durante a conexão com o banco de dados. ", ex2)
                End Try
            Else
                oCn = Trans.Connection
            End If

            Try
                ' Faz a carga do objeto
                Using oCmd As New SqlCommand
                    sSql = New StringBuilder
                    sSql.Append(SqlSelect)

                    If nMaxReg > 0 Then
                        sSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                    End If

                    MontaFiltros(Filtro, sSql, oCmd, bFirstWhere)

                    oCmd.CommandText = sSql.ToString()
                    oCmd.Connection = oCn
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If

                    ' The adapter executes oCmd itself, so the command text, connection and
                    ' transaction must all be set before Fill.
                    Dim da As New SqlDataAdapter(oCmd)
                    da.Fill(dt)
                    da.Dispose()
                End Using
            Catch ex2 As Exception
                ' No reader is opened in this method, so the error path only wraps the exception;
                ' a partly filled table is discarded because the exception is thrown before the
                ' return.
                ex = New ApplicationException("Erro durante a carga do data table de APPChamado. ", ex2)
            End Try

            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(oCn)
            End If

            If Not ex Is Nothing Then Throw ex

            Return dt

        End Function
#End Region

#Region "Método MontaFiltros(...)"
        Protected Shared Sub MontaFiltros(Filtro As FiltroAPPChamado, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
            If Not Filtro Is Nothing Then
                If Filtro.CodChamado.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_CHAMADO = @CodChamado ")
                    oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
                End If

                If Filtro.CodChamadoI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
                    oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
                End If

                If Filtro.CodChamadoF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
                    oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
                End If

                If Filtro.CodAppChamado.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_APP_CHAMADO = @CodAppChamado ")
                    oCmd.Parameters.AddWithValue("@CodAppChamado", Filtro.CodAppChamado.Value)
                End If

                If Filtro.CodAppChamadoI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_APP_CHAMADO >= @CodAppChamadoI ")
                    oCmd.Parameters.AddWithValue("@CodAppChamadoI", Filtro.CodAppChamadoI.Value)
                End If

                If Filtro.CodAppChamadoF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_APP_CHAMADO <= @CodAppChamadoF ")
                    oCmd.Parameters.AddWithValue("@CodAppChamadoF", Filtro.CodAppChamadoF.Value)
                End If

                If Filtro.CodAppLigacaoCompletada.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_APP_LIGACAO_COMPLETADA = @CodAppLigacaoCompletada ")
                    oCmd.Parameters.AddWithValue("@CodAppLigacaoCompletada", Filtro.CodAppLigacaoCompletada.Value)
                End If

                If Filtro.CodAppLigacaoCompletadaI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_APP_LIGACAO_COMPLETADA >= @CodAppLigacaoCompletadaI ")
                    oCmd.Parameters.AddWithValue("@CodAppLigacaoCompletadaI", Filtro.CodAppLigacaoCompletadaI.Value)
                End If

                If Filtro.CodAppLigacaoCompletadaF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_APP_LIGACAO_COMPLETADA <= @CodAppLigacaoCompletadaF ")
                    oCmd.Parameters.AddWithValue("@CodAppLigacaoCompletadaF", Filtro.CodAppLigacaoCompletadaF.Value)
                End If

                If Filtro.CodAppConversaCompletada.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_APP_CONVERSA_COMPLETADA = @CodAppConversaCompletada ")
                    oCmd.Parameters.AddWithValue("@CodAppConversaCompletada", Filtro.CodAppConversaCompletada.Value)
                End If

                If Filtro.CodAppConversaCompletadaI.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_APP_CONVERSA_COMPLETADA >= @CodAppConversaCompletadaI ")
                    oCmd.Parameters.AddWithValue("@CodAppConversaCompletadaI", Filtro.CodAppConversaCompletadaI.Value)
                End If

                If Filtro.CodAppConversaCompletadaF.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_APP_CONVERSA_COMPLETADA <= @CodAppConversaCompletadaF ")
                    oCmd.Parameters.AddWithValue("@CodAppConversaCompletadaF", Filtro.CodAppConversaCompletadaF.Value)
                End If

                ' In VB, Nothing compares equal to String.Empty, so both an empty and a Nothing
                ' Identificador add no condition. The value goes to LIKE unchanged, so the caller
                ' supplies any wildcards; without them the filter acts as an exact match.
                If Not Filtro.Identificador = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.identificador LIKE @identificador ")
                    oCmd.Parameters.AddWithValue("@identificador", Filtro.Identificador)
                End If

                ' ChamadoAberto is a nullable flag: Nothing adds no condition, while True and
                ' False choose between the two subquery texts below.
                If Filtro.ChamadoAberto.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' The situation values are written into the SQL text with CStr rather than
                    ' passed as parameters, so they come from the eSituacaoChamado enum and not
                    ' from caller input. The subquery is correlated to the outer row through
                    ' P.COD_CHAMADO against the CHAMADOS table.
                    If Filtro.ChamadoAberto Then
                        sb.AppendFormat("	P.COD_CHAMADO IN (SELECT C.COD_CHAMADO FROM CHAMADOS C WHERE C.COD_CHAMADO = P.COD_CHAMADO AND SITUACAO <> '{0}' AND SITUACAO <> '{1}' ) ", CStr(eSituacaoChamado.Encerrado), CStr(eSituacaoChamado.Interrompido))
                    Else
                        sb.AppendFormat("	P.COD_CHAMADO IN (SELECT C.COD_CHAMADO FROM CHAMADOS C WHERE C.COD_CHAMADO = P.COD_CHAMADO AND SITUACAO = '{0}' OR SITUACAO = '{1}' ) ", CStr(eSituacaoChamado.Encerrado), CStr(eSituacaoChamado.Interrompido))
                    End If

                End If

                ' Keeps rows where MIDIA_LIBERADA is set and NOTIFICACAO_MIDIA is below 1000, with
                ' ISNULL counting a missing value as 0. For example, values of NULL, 0 or 999
                ' pass, and 1000 does not.
                If Filtro.NotificacaoDeMidiaPendente Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.AppendFormat(" ( ISNULL(P.NOTIFICACAO_MIDIA,0) < {0} AND P.MIDIA_LIBERADA IS NOT NULL ) ", CStr(1000))
                End If

                ' This plain Boolean adds only MIDIA_LIBERADA IS NOT NULL; together with
                ' NotificacaoDeMidiaPendente the condition appears twice with the same result.
                If Filtro.NotificacaoDeMidiaAutorizada Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" P.MIDIA_LIBERADA IS NOT NULL ")
                End If

            End If

        End Sub
#End Region

#Region "Método SqlSelect()"
        ''' <summary>
        ''' Builds the shared column list over APP_CHAMADOS aliased as P, with no WHERE and a
        ''' trailing space so callers can append directly. CarregaDR reads these columns by name, so
        ''' removing a column here breaks the mapping.
        ''' </summary>
        Protected Shared Function SqlSelect() As String
            Dim sSql As New StringBuilder

            sSql.Append("SELECT	COD_CHAMADO ")
            sSql.Append("	,COD_APP_CHAMADO ")
            sSql.Append("	,COD_APP_LIGACAO_COMPLETADA ")
            sSql.Append("	,COD_APP_CONVERSA_COMPLETADA ")
            sSql.Append("	,IDENTIFICADOR ")
            sSql.Append("	,NOTIFICACAO_MIDIA ")
            sSql.Append("	,MIDIA_LIBERADA ")
            sSql.Append("FROM	APP_CHAMADOS P ")

            Return sSql.ToString

        End Function
#End Region

#Region "Método CarregaDR()"
        ''' <summary>
        ''' Copies the current reader row into obj's backing fields, mapping DBNull to Nothing for
        ''' the nullable values and to String.Empty for IDENTIFICADOR. DirectCast needs the exact
        ''' boxed type, so the numeric columns must come back as Int32 and MIDIA_LIBERADA as
        ''' DateTime; otherwise an InvalidCastException is raised and wrapped by the calling load
        ''' method. The reader must already be positioned on a row by Read.
        ''' </summary>
        Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOAPPChamado)
            If Not oDR.Item("COD_CHAMADO") Is System.DBNull.Value Then
                obj._CodChamado = DirectCast(oDR.Item("COD_CHAMADO"), Integer)
            Else
                obj._CodChamado = Nothing
            End If
            If Not oDR.Item("COD_APP_CHAMADO") Is System.DBNull.Value Then
                obj._CodAppChamado = DirectCast(oDR.Item("COD_APP_CHAMADO"), Integer)
            Else
                obj._CodAppChamado = Nothing
            End If
            If Not oDR.Item("COD_APP_LIGACAO_COMPLETADA") Is System.DBNull.Value Then
                obj._CodAppLigacaoCompletada = DirectCast(oDR.Item("COD_APP_LIGACAO_COMPLETADA"), Integer)
            Else
                obj._CodAppLigacaoCompletada = Nothing
            End If
            If Not oDR.Item("COD_APP_CONVERSA_COMPLETADA") Is System.DBNull.Value Then
                obj._CodAppConversaCompletada = DirectCast(oDR.Item("COD_APP_CONVERSA_COMPLETADA"), Integer)
            Else
                obj._CodAppConversaCompletada = Nothing
            End If
            ' NULL becomes String.Empty, which matches Salva, where an empty Identificador is
            ' written back as NULL.
            If Not oDR.Item("IDENTIFICADOR") Is System.DBNull.Value Then
                obj._Identificador = CStr(oDR.Item("IDENTIFICADOR"))
            Else
                obj._Identificador = String.Empty
            End If
            If Not oDR.Item("NOTIFICACAO_MIDIA") Is System.DBNull.Value Then
                obj._NotificacaoMidia = DirectCast(oDR.Item("NOTIFICACAO_MIDIA"), Integer)
            Else
                obj._NotificacaoMidia = Nothing
            End If
            If Not oDR.Item("MIDIA_LIBERADA") Is System.DBNull.Value Then
                obj._MidiaLiberada = DirectCast(oDR.Item("MIDIA_LIBERADA"), Date)
            Else
                obj._MidiaLiberada = Nothing
            End If
        End Sub
#End Region

#End Region

#Region "Método de manipulação Salva(...) (INSERT ou UPDATE)"
        ''' <summary>
        ''' Inserts or updates obj. With no transaction passed in, the method opens its own
        ''' transaction and commits or rolls it back itself. With a caller's transaction (bTransExterna =
        ''' True), it never commits or rolls back, and the caller decides the outcome.
        ''' </summary>
        Public Shared Sub Salva(ByRef obj As BOAPPChamado, Optional ByVal Trans As Object = Nothing)
            Dim oCn As SqlConnection = Nothing
            Dim sSql As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim bTransExterna As Boolean
            ' Captured before any statement runs, because the identity read later overwrites
            ' _CodAppChamado and the original state would otherwise be lost.
            Dim bNovo As Boolean = obj._CodAppChamado Is Nothing

            If Trans Is Nothing Then
                bTransExterna = False
                Try
                    oCn = DBControl.GetDBConnection(obj.CurrentDB)
                Catch ex2 As Exception
                    Throw New ApplicationException("APPChamado: Erro durante a conexão com o banco de dados. ", ex2)
                End Try
            Else
                bTransExterna = True
                oCn = Trans.Connection
            End If

            Try
                If Not bTransExterna Then
                    ' The transaction is started inside the Try, so any failure after this point
                    ' reaches the rollback in the Catch blocks.
                    Trans = oCn.BeginTransaction
                End If
                Using oCmd As New SqlCommand
                    oCmd.Connection = oCn
                    oCmd.Transaction = Trans

                    ' Three cases follow. Without a key on a database other than DataWarehouse,
                    ' the row is inserted and the identity is read back. With a key on
                    ' DataWarehouse, the row is inserted with that key. With a key elsewhere, the
                    ' row is updated by key. DataWarehouse without a key has no identity path and
                    ' is rejected.
                    Dim bInsert As Boolean = obj.CodAppChamado Is Nothing Or obj.CurrentDB = eDatabases.DataWarehouse
                    If obj.CodAppChamado Is Nothing AndAlso obj.CurrentDB = eDatabases.DataWarehouse Then
                        ' Thrown inside the Try, so the generic Catch wraps it and rolls back a
                        ' transaction this method opened.
                        Throw New ApplicationException("Chave primária não especificada")
                    End If

                    sSql = New StringBuilder
                    If bInsert Then
                        sSql.Append("INSERT INTO APP_CHAMADOS( ")
                        sSql.Append("	COD_CHAMADO ")
                        ' The key column is listed only in the DataWarehouse insert, where the
                        ' caller supplies the key; otherwise the database assigns it.
                        If obj.CodAppChamado IsNot Nothing Then
                            sSql.Append("	,COD_APP_CHAMADO ")
                        End If
                        sSql.Append("	,COD_APP_LIGACAO_COMPLETADA ")
                        sSql.Append("	,COD_APP_CONVERSA_COMPLETADA ")
                        sSql.Append("	,IDENTIFICADOR ")
                        sSql.Append("	,NOTIFICACAO_MIDIA ")
                        sSql.Append("	,MIDIA_LIBERADA ")
                        sSql.Append(") VALUES ( ")
                        sSql.Append("	@COD_CHAMADO ")
                        If obj._CodAppChamado.HasValue Then
                            sSql.Append("	,@COD_APP_CHAMADO ")
                            oCmd.Parameters.AddWithValue("@COD_APP_CHAMADO", obj._CodAppChamado.Value)
                        End If
                        sSql.Append("	,@COD_APP_LIGACAO_COMPLETADA ")
                        sSql.Append("	,@COD_APP_CONVERSA_COMPLETADA ")
                        sSql.Append("	,@IDENTIFICADOR ")
                        sSql.Append("	,@NOTIFICACAO_MIDIA ")
                        sSql.Append("	,@MIDIA_LIBERADA ")
                        sSql.Append(") ")
                    Else
                        sSql.Append("UPDATE APP_CHAMADOS ")
                        sSql.Append("	SET COD_CHAMADO = @COD_CHAMADO ")
                        sSql.Append("	,COD_APP_LIGACAO_COMPLETADA = @COD_APP_LIGACAO_COMPLETADA ")
                        sSql.Append("	,COD_APP_CONVERSA_COMPLETADA = @COD_APP_CONVERSA_COMPLETADA ")
                        sSql.Append("	,IDENTIFICADOR = @IDENTIFICADOR ")
                        sSql.Append("	,NOTIFICACAO_MIDIA = @NOTIFICACAO_MIDIA ")
                        sSql.Append("	,MIDIA_LIBERADA = @MIDIA_LIBERADA ")
                        sSql.Append("WHERE COD_APP_CHAMADO = @COD_APP_CHAMADO ")
                        ' The key parameter is added here only for UPDATE; the INSERT branch adds
                        ' it above when present, so the parameter is never added twice.
                        oCmd.Parameters.AddWithValue("@COD_APP_CHAMADO", obj._CodAppChamado.Value)
                    End If

                    With oCmd
                        ' Null values get a parameter with an explicit SqlDbType and DBNull, since
                        ' there is no .NET value to infer the type from. Every column named in
                        ' either statement text needs a parameter here.
                        If obj._CodChamado.HasValue Then
                            .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                        Else
                            .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                            .Parameters("@COD_CHAMADO").Value = System.DBNull.Value
                        End If
                        If obj._CodAppLigacaoCompletada.HasValue Then
                            .Parameters.AddWithValue("@COD_APP_LIGACAO_COMPLETADA", obj._CodAppLigacaoCompletada.Value)
                        Else
                            .Parameters.Add("@COD_APP_LIGACAO_COMPLETADA", SqlDbType.Int)
                            .Parameters("@COD_APP_LIGACAO_COMPLETADA").Value = System.DBNull.Value
                        End If
                        If obj._CodAppConversaCompletada.HasValue Then
                            .Parameters.AddWithValue("@COD_APP_CONVERSA_COMPLETADA", obj._CodAppConversaCompletada.Value)
                        Else
                            .Parameters.Add("@COD_APP_CONVERSA_COMPLETADA", SqlDbType.Int)
                            .Parameters("@COD_APP_CONVERSA_COMPLETADA").Value = System.DBNull.Value
                        End If
                        ' An empty string is sent as NULL, so a blank Identificador is stored as
                        ' NULL and not as an empty value.
                        If Not obj._Identificador = String.Empty Then
                            .Parameters.AddWithValue("@IDENTIFICADOR", obj._Identificador)
                        Else
                            .Parameters.Add("@IDENTIFICADOR", SqlDbType.VarChar)
                            .Parameters("@IDENTIFICADOR").Value = System.DBNull.Value
                        End If
                        If obj._NotificacaoMidia.HasValue Then
                            .Parameters.AddWithValue("@NOTIFICACAO_MIDIA", obj._NotificacaoMidia.Value)
                        Else
                            .Parameters.Add("@NOTIFICACAO_MIDIA", SqlDbType.Int)
                            .Parameters("@NOTIFICACAO_MIDIA").Value = System.DBNull.Value
                        End If
                        If obj._MidiaLiberada.HasValue Then
                            .Parameters.AddWithValue("@MIDIA_LIBERADA", obj._MidiaLiberada.Value)
                        Else
                            .Parameters.Add("@MIDIA_LIBERADA", SqlDbType.DateTime)
                            .Parameters("@MIDIA_LIBERADA").Value = System.DBNull.Value
                        End If
                        .CommandText = sSql.ToString()
                        ' Zero affected rows, which for the UPDATE means no row had that key, is
                        ' reported as a change by another user. Only a transaction this method
                        ' opened is rolled back here. Exit Try then skips the identity read and
                        ' the commit, runs Finally, and reaches the throw at the end of the
                        ' method.
                        If .ExecuteNonQuery() = 0 Then
                            ex = New ApplicationException("Este APPChamado foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                            If Not bTransExterna Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If
                            Exit Try
                        End If
                    End With

                    ' Para os casos de insert, é preciso pegar o identity desta tabela
                    If obj._CodAppChamado Is Nothing Then
                        ' Clearing removes the INSERT parameters before the command is reused. The
                        ' command stays on the same connection and transaction, so the identity is
                        ' read in the same session as the insert.
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        ' CType converts the scalar, which SQL Server returns as a decimal for
                        ' @@IDENTITY, into Integer.
                        obj._CodAppChamado = CType(oCmd.ExecuteScalar(), Integer)
                    End If

                End Using

                ' The commit comes only after both the write and the identity read have succeeded,
                ' so a failure in either leaves nothing saved.
                If Not bTransExterna Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If

            Catch ex2 As SqlException
                ' The duplicate-key error numbers get a specific message, and all other SQL errors
                ' get the generic one; both keep the SqlException as the inner exception.
                If ex2.Number = SQL_CHAVE_DUPLICADA Or ex2.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                    ex = New ApplicationException("Este AppChamado já está cadastrado no sistema. ", ex2)
                Else
                    ex = New ApplicationException("Erro durante a gravação do Appchamado. ", ex2)
                End If

                ' Trans is Nothing if BeginTransaction itself failed, and a SqlTransaction's
                ' Connection is Nothing once it has been committed or rolled back. Both checks
                ' keep Rollback from being called on a transaction that cannot take it.
                If Not bTransExterna AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If

                ' Rethrowing inside the Catch still runs Finally, so the key reset and connection
                ' release happen before the exception reaches the caller.
                Throw ex
            Catch ex2 As Exception
                ex = New ApplicationException("Erro durante a gravação do Appchamado. ", ex2)
                If Not bTransExterna AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If

                Throw ex
            Finally
                ' A new record whose save failed does not keep the key read before the failure.
                If bNovo AndAlso ex IsNot Nothing Then obj._CodAppChamado = Nothing
                ' The release sits in Finally so that the connection is freed on success, on the
                ' zero-rows exit, and on every exception.
                If Not bTransExterna Then
                    DBControl.ReleaseDBConnection(oCn)
                End If
            End Try

            ' With both Catch blocks throwing on their own, ex can only be set here through the
            ' zero-rows Exit Try.
            If Not ex Is Nothing Then Throw ex
        End Sub
#End Region

#Region "Método de manipulação Remove(...) (DELETE)"
        ''' <summary>
        ''' Deletes the row with obj's COD_APP_CHAMADO under the same transaction rules as Salva.
        ''' Without a transaction it always connects to eDatabases.Producao, whatever obj.CurrentDB
        ''' is. obj must carry a key: a Nothing key fails at .Value, and the failure is wrapped as a
        ''' removal error.
        ''' </summary>
        Public Shared Sub Remove(ByRef obj As BOAPPChamado, Optional ByVal Trans As Object = Nothing)
            Dim oCn As SqlConnection = Nothing
            Dim sSql As StringBuilder
            Dim ex As ApplicationException = Nothing
            Dim bTransExterna As Boolean

            If Trans Is Nothing Then
                bTransExterna = False
                Try
                    oCn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex2 As Exception
                    Throw New ApplicationException("APPChamado: Erro durante a conexão com o banco de dados. ", ex2)
                End Try
            Else
                bTransExterna = True
                oCn = Trans.Connection
            End If

            Try
                If Not bTransExterna Then
                    Trans = oCn.BeginTransaction
                End If
                Using oCmd As New SqlCommand
                    oCmd.Connection = oCn
                    oCmd.Transaction = Trans
                    With oCmd
                        sSql = New StringBuilder()
                        sSql.Append("DELETE FROM APP_CHAMADOS ")
                        sSql.Append("WHERE	COD_APP_CHAMADO = @COD_APP_CHAMADO ")
                        .Parameters.AddWithValue("@COD_APP_CHAMADO", obj._CodAppChamado.Value)
                        .CommandText = sSql.ToString()
                        ' The affected-row count is not checked, so removing a key that no longer
                        ' exists completes without error.
                        .ExecuteNonQuery()
                    End With
                End Using

                If Not bTransExterna Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex2 As SqlException
                ' A dependency error number gets its own message. Unlike Salva, these Catch blocks
                ' store ex instead of throwing, and the throw happens after the connection is
                ' released.
                If ex2.Number = SQL_POSSUI_DEPENDENCIAS Then
                    ex = New ApplicationException("Este AppChamado não pode ser removido porque outros objetos dependem dele.", ex2)
                Else
                    ex = New ApplicationException("Erro durante a remoção do AppChamado. ", ex2)
                End If
                If Not bTransExterna AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex2 As Exception
                ex = New ApplicationException("Erro durante a remoção do AppChamado. ", ex2)
                If Not bTransExterna AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try

            ' Because the Catch blocks do not rethrow, this release is reached on every path once
            ' a connection was acquired.
            If Not bTransExterna Then
                DBControl.ReleaseDBConnection(oCn)
            End If

            If Not ex Is Nothing Then Throw ex
        End Sub
#End Region

    End Class
End Namespace
