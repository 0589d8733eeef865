' Reads and writes rows of the INCIDENTES_LOCAIS table and maps them to and from BOIncidenteLocal
' objects. Every public method follows the same sequence. It takes the connection from a
' caller-supplied transaction or opens one through DBControl, builds the SQL in a StringBuilder,
' and runs it. It stores any failure as an ApplicationException, releases only a connection it
' opened itself, and then throws. The reads share SqlSelect for the column list, MontaFiltros for
' conditions taken from a FiltroIncidenteLocal, and CarregaDR to copy a row into an object. Salva
' and Remove change the main table and then apply the same change to a history table named from
' DBControl.UserDW, inside one transaction.
Imports System.Text
Imports System.Data.SqlClient
Imports SyleNia
Imports SAPHPBO
Imports TeldeRex

Public Class DBIncidenteLocal

    Friend BOIncidenteLocal As Object
    ''' <summary>
    ''' Loads the row whose COD_INCIDENTE_LOCAL equals CodIncidenteLocal into obj and returns True.
    ''' When no row matches, it returns False and leaves obj's fields as they were. Without Trans
    ''' the connection comes from obj.CurrentDB, so obj must already be an instance even though it
    ''' is the target being filled.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOIncidenteLocal, _
        ByVal CodIncidenteLocal As Integer, _
        Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        ' Trans is typed Object, so Trans.Connection here and the Transaction assignment below are
        ' late-bound. The object passed must be a SqlTransaction whose connection is still open.
        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' A connection failure is thrown at once because nothing has been opened that
                ' would need releasing.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        ' Failures from here on are stored in oAppEx instead of thrown, so the connection release
        ' below still runs before the exception leaves the method.
        Try
            sbSQL = New StringBuilder
            sbSQL.Append(SqlSelect)
            ' SqlSelect ends with the FROM clause and has no WHERE of its own, so the key
            ' condition can be appended straight after it.
            sbSQL.Append("WHERE  COD_INCIDENTE_LOCAL = @COD_INCIDENTE_LOCAL ")

            Using oCMD As New SqlClient.SqlCommand(sbSQL.ToString, oDB)
                oCMD.Parameters.AddWithValue("@COD_INCIDENTE_LOCAL", CodIncidenteLocal)

                If Not Trans Is Nothing Then
                    oCMD.Transaction = Trans
                End If

                oDR = oCMD.ExecuteReader
                ' Only the first row is read, and any further row is ignored. bRetorno stays False
                ' when the reader is empty.
                If oDR.Read Then
                    bRetorno = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' oDR may still be Nothing here if ExecuteReader itself failed;
            ' DBControl.FechaDataReader receives it either way.
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
        End Try

        ' A connection is released only when this method opened it. A caller's transaction keeps
        ' its connection for later work.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If
        
        Return bRetorno
    End Function


    ''' <summary>
    ''' Looks up by NOME and fills obj from the first row read. Without Trans it reads the
    ''' database that obj.CurrentDB holds.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOIncidenteLocal, _
        ByVal Nome As String, _
        Optional ByVal Trans As Object = Nothing)

        ' Unlike Carrega, no return type is declared, so the result reaches callers as an Object
        ' holding the Boolean.
        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            Using oCMD As New SqlClient.SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append(SqlSelect)
                ' NOME is compared with "=" here, not with LIKE as in MontaFiltros, so "%" or "_"
                ' in Nome match only those literal characters.
                sbSQL.Append("WHERE  NOME = @NOME ")

                oCMD.Parameters.AddWithValue("@NOME", Nome)

                oCMD.CommandText = sbSQL.ToString
                oCMD.Connection = oDB

                If Not Trans Is Nothing Then
                    oCMD.Transaction = Trans
                End If

                oDR = oCMD.ExecuteReader
                ' There is no ORDER BY, so if several rows share the name, which one is loaded
                ' depends on the order the server returns them.
                If oDR.Read Then
                    bRetorno = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR after closing means the catch block below only ever sees a reader
                ' that was not finished normally.
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If
        Return bRetorno

    End Function


    ''' <summary>
    ''' Replaces the contents of oList.Items with ListItem entries whose text is NOME and whose
    ''' value is COD_INCIDENTE_LOCAL, sorted by name. The rows are filtered by Filtro, and any code
    ''' already present among oExceptionList.Items is left out. oList and oExceptionList are
    ''' late-bound, so any object exposing an Items collection of ListItem fits. The database comes
    ''' from UseDB, which defaults to eDatabases.Producao, because there is no business object to
    ''' supply CurrentDB.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
        ByVal Filtro As FiltroIncidenteLocal, _
        ByVal oExceptionList As Object, _
        Optional ByVal nMaxReg As Integer = 0, _
        Optional ByVal Trans As Object = Nothing, _
        Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        'Conecta com o Banco de Dados
        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            Using oCMD As New SqlClient.SqlCommand
                sbSQL = New StringBuilder
                'Cria a instruçao SQL

                sbSQL.Append("SELECT	")
                If nMaxReg > 0 Then
                    ' For example, nMaxReg = 50 gives "SELECT TOP 50 COD_INCIDENTE_LOCAL, NOME". A
                    ' value of zero or below leaves the row count unlimited.
                    sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sbSQL.Append("COD_INCIDENTE_LOCAL, NOME ")
                sbSQL.Append("FROM	INCIDENTES_LOCAIS AS P ")

                ' bWhere is the "WHERE already written" flag. It tells the exclusion
                ' clause below whether to open with WHERE or AND.
                MontaFiltros(Filtro, sbSQL, oCMD, bWhere)

                'se o objeto oExceptionList veio preenchido, monta uma clausula WHERE com os
                'itens a serem excluidos do retorno
                If Not oExceptionList Is Nothing Then
                    ' An empty exception list adds no clause, because "NOT IN ( )" with nothing
                    ' inside is not valid SQL.
                    If oExceptionList.Items.Count > 0 Then

                        If Not bWhere Then
                            sbSQL.Append(" WHERE ")
                            bWhere = True
                        Else
                            sbSQL.Append(" AND ")
                        End If
                        sbSQL.Append(" COD_INCIDENTE_LOCAL NOT IN ( ")

                        'monta uma STRING com os códigos a serem excluidos
                        Dim sbCod As New StringBuilder
                        Dim oItem As ListItem
                        ' Each value goes through CInt before joining the list, so items with
                        ' values "3" and "17" produce "COD_INCIDENTE_LOCAL NOT IN ( 3,17 )". A
                        ' non-numeric value makes CInt throw, and the catch below wraps that as a
                        ' list-loading error.
                        For Each oItem In oExceptionList.Items
                            If sbCod.Length > 0 Then
                                sbCod.Append(",")
                            End If
                            sbCod.Append(CInt(oItem.Value))
                        Next

                        'coloca essa string como exceção de maneira que o Banco de dados
                        'não precise retornar esses codigos, aumentando assim a performance
                        'do retorno da lista
                        sbSQL.Append(sbCod.ToString)
                        sbSQL.Append(" ) ")
                    End If
                End If

                ' ORDER BY 2 sorts by the second selected column, NOME. This keeps working when
                ' the TOP clause changes the text before the column list.
                sbSQL.Append("ORDER BY 2 ")

                oCMD.CommandText = sbSQL.ToString
                oCMD.Connection = oDB

                If Not Trans Is Nothing Then
                    oCMD.Transaction = Trans
                End If

                oDR = oCMD.ExecuteReader
                ' The list is cleared only after ExecuteReader has succeeded, so a failure while
                ' building or running the query leaves the previous items in place.
                oList.Items.Clear()
                While oDR.Read
                    ' oDR(1) is NOME and becomes the displayed text, while oDR(0) is the code and
                    ' becomes the item value; both are converted by late binding for the ListItem
                    ' constructor.
                    oList.Items.Add(New ListItem(oDR(1), oDR(0)))
                End While
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                ML.Valor("TabINCIDENTES_LOCAISPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If

    End Sub


    ''' <summary>
    ''' Sets oDados.nConta to the number of rows matching oFiltro and oDados.nMaxTS to the largest
    ''' TSTAMP among them, cast to INT. No rows themselves are read.
    ''' </summary>
    Public Shared Sub InfoDados(ByRef oDados As CacheInfoDados, _
        ByVal oFiltro As FiltroIncidenteLocal, _
        Optional ByVal Trans As Object = Nothing, _
        Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        'Conecta com o Banco de Dados
        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            Using oCMD As New SqlClient.SqlCommand
                sbSQL = New StringBuilder
                'Cria a instruçao SQL

                sbSQL.Append("SELECT	")
                ' COUNT and MAX without GROUP BY always return exactly one row, even when no row
                ' matches the filter.
                sbSQL.Append("COUNT(*) CONTA,   ")

                sbSQL.Append("CAST(MAX( P.[TSTAMP]) AS INT ) MAX_TS ")

                sbSQL.Append("FROM	INCIDENTES_LOCAIS AS P ")

                'filtra o retorno
                MontaFiltros(oFiltro, sbSQL, oCMD, bWhere)

                oCMD.CommandText = sbSQL.ToString
                oCMD.Connection = oDB

                If Not Trans Is Nothing Then
                    oCMD.Transaction = Trans
                End If

                oDR = oCMD.ExecuteReader
                If oDR.Read Then
                 
                    If oDR("CONTA") IsNot DBNull.Value Then
                        oDados.nConta = oDR("CONTA")
                    End If
                    ' Example: when no row matches, CONTA is 0 and MAX_TS is NULL, so nConta
                    ' becomes 0 and nMaxTS becomes Nothing rather than keeping an earlier value.
                    If oDR("MAX_TS") IsNot DBNull.Value Then
                        oDados.nMaxTS = CType(oDR("MAX_TS"), Int32?)
                    Else
                        oDados.nMaxTS = Nothing
                    End If
                End If
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                ML.Valor("TabINCIDENTES_LOCAISPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If

    End Sub


    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroIncidenteLocal, _
        ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then

            If Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            If Filtro.CodIncidenteLocal.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INCIDENTE_LOCAL = @CodIncidenteLocal ")
                oCmd.Parameters.AddWithValue("@CodIncidenteLocal", Filtro.CodIncidenteLocal.Value)
            End If

            If Filtro.CodIncidenteLocalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INCIDENTE_LOCAL >= @CodIncidenteLocalI ")
                oCmd.Parameters.AddWithValue("@CodIncidenteLocalI", Filtro.CodIncidenteLocalI.Value)
            End If

            If Filtro.CodIncidenteLocalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_INCIDENTE_LOCAL <= @CodIncidenteLocalF ")
                oCmd.Parameters.AddWithValue("@CodIncidenteLocalF", Filtro.CodIncidenteLocalF.Value)
            End If

            ' In VB, Nothing compares equal to String.Empty, so an unset name adds no condition.
            ' The value goes to LIKE unchanged: "abc%" matches names starting with abc, while
            ' "abc" alone matches only that exact name.
            If Not Filtro.Nome = String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

            If Filtro.TipoConduta.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_CONDUTA = @TipoConduta ")
                oCmd.Parameters.AddWithValue("@TipoConduta", Filtro.TipoConduta.Value)
            End If

            If Filtro.TipoCondutaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_CONDUTA >= @TipoCondutaI ")
                oCmd.Parameters.AddWithValue("@TipoCondutaI", Filtro.TipoCondutaI.Value)
            End If

            If Filtro.TipoCondutaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_CONDUTA <= @TipoCondutaF ")
                oCmd.Parameters.AddWithValue("@TipoCondutaF", Filtro.TipoCondutaF.Value)
            End If

            ' Keeps only rows whose TSTAMP, cast to INT, is strictly greater than
            ' Filtro.Timestamp. For example, 500 keeps rows stamped 501 and above.
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

        End If
    End Sub


    ''' <summary>
    ''' Returns the shared column list and FROM clause, ending at "AS P " with no WHERE. CarregaDR
    ''' reads these same columns by name, so a column added here must also be handled there, and the
    ''' reverse. TSTAMP is cast to INT so it can be held in Int32 fields and compared with them.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sbSQL As New StringBuilder
        sbSQL.Append("SELECT	ATIVO ")
        sbSQL.Append("	,COD_INCIDENTE_LOCAL ")
        sbSQL.Append("	,NOME ")
        sbSQL.Append("	,TIPO_CONDUTA ")
        sbSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")

        sbSQL.Append("FROM	INCIDENTES_LOCAIS AS P ")

        Return sbSQL.ToString
    End Function


    ''' <summary>
    ''' Returns a new BOIncidenteLocal for every row matching Filtro, or an empty array when none
    ''' match. A positive nMaxReg limits how many are returned. The database comes from UseDB, not
    ''' from any object's CurrentDB.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroIncidenteLocal, _
        Optional ByVal nMaxReg As Integer = 0, _
        Optional ByVal Trans As Object = Nothing, _
        Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOIncidenteLocal()

        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alObj As New ArrayList
        Dim oObj As BOIncidenteLocal

        If Trans Is Nothing Then
            Try
                oDB = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            Using oCMD As New SqlClient.SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append(SqlSelect)

                If nMaxReg > 0 Then
                    ' At this point the builder holds only SqlSelect's text, which contains
                    ' "SELECT" once. With nMaxReg = 50 that becomes "SELECT TOP 50\tATIVO ...".
                    sbSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                sbSQL.Append(" P ")

                MontaFiltros(Filtro, sbSQL, oCMD, bWhere)

                oCMD.CommandText = sbSQL.ToString
                oCMD.Connection = oDB
                If Not Trans Is Nothing Then
                    oCMD.Transaction = Trans
                End If

                ' Each row gets its own new object, so no state is shared between the returned
                ' elements.
                oDR = oCMD.ExecuteReader
                While oDR.Read
                    oObj = New BOIncidenteLocal
                    CarregaDR(oDR, oObj)
                    alObj.Add(oObj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
            ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If

        ' ToArray with the element type builds a typed array, which is returned as
        ' BOIncidenteLocal().
        Return alObj.ToArray(GetType(BOIncidenteLocal))

    End Function


    ''' <summary>
    ''' Copies one reader row into obj's fields by column name, so the reader must carry every
    ''' column that SqlSelect lists. A NULL column becomes Nothing in the nullable fields. A NULL
    ''' NOME becomes String.Empty, and ParametrosSqlCommand turns an empty name back into NULL when
    ''' saving.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOIncidenteLocal)

        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = oDR("ATIVO")
        Else
            obj._Ativo = Nothing
        End If

        If oDR("COD_INCIDENTE_LOCAL") IsNot DBNull.Value Then
            obj._CodIncidenteLocal = oDR("COD_INCIDENTE_LOCAL")
        Else
            obj._CodIncidenteLocal = Nothing
        End If

        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = oDR("NOME")
        Else
            obj._Nome = String.Empty
        End If

        If oDR("TIPO_CONDUTA") IsNot DBNull.Value Then
            obj._TipoConduta = oDR("TIPO_CONDUTA")
        Else
            obj._TipoConduta = Nothing
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            ' TSTAMP arrives already cast to INT by SqlSelect, which is why it converts directly
            ' to Int32?.
            obj._Tstamp = CType(oDR("TSTAMP"), Int32?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Inserts when obj has no code; otherwise updates under the rowversion check. Each change is
    ''' mirrored into the history table within the same transaction. obj._Tstamp is read back
    ''' afterwards, so the same object can be saved again without reloading.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOIncidenteLocal, _
        Optional ByVal Trans As Object = Nothing)

        Dim bInsert As Boolean
        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        ' bIsBatch is True when the caller passed Trans. The caller then owns the transaction and
        ' the connection: this method never begins, commits, rolls back or releases them in that
        ' case.
        Dim bIsBatch As Boolean

        If Trans Is Nothing Then
            bIsBatch = False
            Try
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
            End Try
        Else
            bIsBatch = True
            oDB = Trans.Connection
        End If

        Try
            If Not bIsBatch Then
                ' Its own transaction makes the main-table write and the history write succeed or
                ' fail together.
                Trans = oDB.BeginTransaction
            End If

            Using oCMD As New SqlClient.SqlCommand
                With oCMD
                    .Connection = oDB
                    .Transaction = Trans
                    ' SQL Server requires XACT_ABORT ON for data changes against a linked server
                    ' inside a transaction. It also makes a run-time error end the whole
                    ' transaction.
                    If DBControl.UtilizarLinkServer Then
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    sbSQL = New StringBuilder

                    ' Insert or update is decided only by whether obj._CodIncidenteLocal has a
                    ' value. The INSERT leaves out the code column because the database generates
                    ' it, and it is read back further down.
                    If Not obj._CodIncidenteLocal.HasValue Then
                        bInsert = True
                        sbSQL.Append("INSERT INTO INCIDENTES_LOCAIS( ")
                        sbSQL.Append("	ATIVO ")
                        sbSQL.Append("	,NOME ")
                        sbSQL.Append("	,TIPO_CONDUTA ")
                        sbSQL.Append(") VALUES ( ")
                        sbSQL.Append("	@ATIVO ")
                        sbSQL.Append("	,@NOME ")
                        sbSQL.Append("	,@TIPO_CONDUTA ")
                        sbSQL.Append(") ")
                    Else
                        sbSQL.Append("UPDATE INCIDENTES_LOCAIS SET ")
                        sbSQL.Append("	ATIVO = @ATIVO ")
                        sbSQL.Append("	,NOME = @NOME ")
                        sbSQL.Append("	,TIPO_CONDUTA = @TIPO_CONDUTA ")
                        sbSQL.Append("WHERE	COD_INCIDENTE_LOCAL = @COD_INCIDENTE_LOCAL ")
                        ' The update matches only while the row's TSTAMP still equals the value
                        ' obj carries. For example, obj is loaded at 1200 and someone else saves
                        ' the row, moving it to 1205. This update then affects 0 rows and reports
                        ' the WDadoAlteradoM message.
                        sbSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' On an insert _CodIncidenteLocal has no value, so no @COD_INCIDENTE_LOCAL
                    ' parameter is added, and the INSERT does not use one.
                    ParametrosSqlCommand(oCMD, obj)

                    .CommandText = sbSQL.ToString
                    ' Zero rows affected means either the row no longer exists or its TSTAMP moved
                    ' on. Only a transaction this method began is rolled back here; a caller's
                    ' transaction is left for the caller to handle.
                    If .ExecuteNonQuery = 0 Then
                        oAppEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), _
                            ML.Valor("TabINCIDENTES_LOCAISSingular")))
                        If Not bIsBatch Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try goes straight to Finally. Finally clears a failed insert's
                        ' code, and the stored exception is thrown after End Try.
                        Exit Try
                    End If
                End With

                Dim sDBH As String

                ' With a linked server, the history table is named with four parts under
                ' SAPH_Historico. Otherwise it is the database named by DBControl.UserDW on the
                ' same server.
                If DBControl.UtilizarLinkServer Then
                    sDBH = String.Format("SAPH_Historico.{0}.dbo.INCIDENTES_LOCAIS", DBControl.UserDW)
                Else
                    sDBH = String.Format("{0}.dbo.INCIDENTES_LOCAIS", DBControl.UserDW)
                End If

                sbSQL = New StringBuilder

                If bInsert Then
                    ' Parameters are cleared so that ParametrosSqlCommand below can add each name
                    ' once more without duplicates.
                    oCMD.Parameters.Clear()
                    ' SELECT @@IDENTITY runs on the same connection and transaction right after
                    ' the INSERT and returns the identity value it generated. That value becomes
                    ' obj's code, which the history insert and the TSTAMP read rely on.
                    oCMD.CommandText = "SELECT @@IDENTITY"
                    obj._CodIncidenteLocal = CInt(oCMD.ExecuteScalar)

                    ' The history row is inserted with the same explicit code as the main row so
                    ' the two stay keyed alike.
                    sbSQL.Append(String.Format("INSERT INTO {0}(ATIVO, COD_INCIDENTE_LOCAL, NOME, TIPO_CONDUTA ", sDBH))
                    sbSQL.Append(") VALUES ( ")
                    sbSQL.Append("	@ATIVO ")
                    sbSQL.Append("	,@COD_INCIDENTE_LOCAL ")
                    sbSQL.Append("	,@NOME ")
                    sbSQL.Append("	,@TIPO_CONDUTA ")
                    sbSQL.Append(") ")
                Else
                    oCMD.Parameters.Clear()
                    sbSQL.Append(String.Format("UPDATE {0} SET ", sDBH))
                    sbSQL.Append("	ATIVO = @ATIVO ")
                    sbSQL.Append("	,NOME = @NOME ")
                    sbSQL.Append("	,TIPO_CONDUTA = @TIPO_CONDUTA ")
                    ' The history update is keyed only by the code, with no TSTAMP condition,
                    ' since the main update has already passed that check.
                    sbSQL.Append("WHERE	COD_INCIDENTE_LOCAL = @COD_INCIDENTE_LOCAL ")
                End If

                ParametrosSqlCommand(oCMD, obj)

                oCMD.CommandText = sbSQL.ToString
                ' A history statement that affects no rows, for example when no history row exists
                ' for this code, is treated like a concurrency failure. It undoes the main-table
                ' change as well.
                If oCMD.ExecuteNonQuery = 0 Then
                    oAppEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), _
                        ML.Valor("TabINCIDENTES_LOCAISSingular")))
                    If Not bIsBatch Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If

                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCMD.Parameters.Clear()
                oCMD.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM INCIDENTES_LOCAIS WHERE COD_INCIDENTE_LOCAL = @COD_INCIDENTE_LOCAL"
                oCMD.Parameters.AddWithValue("@COD_INCIDENTE_LOCAL", obj._CodIncidenteLocal.Value)
                ' The TSTAMP is read inside the same transaction after both writes, so obj holds
                ' the value the committed row will have.
                obj._Tstamp = CInt(oCMD.ExecuteScalar())
            End Using

            If Not bIsBatch Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' When the server reports either duplicate-key error number, the message says names
            ' may not repeat. It uses the NOME column's caption.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), _
                    ML.Valor("TabINCIDENTES_LOCAISSingular"), _
                    String.Format("{0} {1}.", _
                        ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                        ML.Valor("frmIncidentesLocaisColNOME"))), ex)
            Else
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                    ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
            End If
            If Not bIsBatch AndAlso Trans IsNot Nothing Then
                ' Rollback is attempted only while the transaction still has a connection. Once
                ' the server has ended the transaction, for instance under XACT_ABORT, Connection
                ' is Nothing and Rollback would throw.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Finally still runs before this exception leaves the method, so the connection is
            ' released and a failed insert's code is cleared.
            Throw oAppEx
        Catch ex As Exception
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
            If Not bIsBatch AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oAppEx
        Finally
            ' For an insert that failed, the code and stamp read back earlier are reset, because
            ' the rollback removed that row. obj can then be saved again as a fresh insert.
            If bInsert AndAlso oAppEx IsNot Nothing Then obj._CodIncidenteLocal = Nothing : obj._Tstamp = Nothing
            If Not bIsBatch Then
                DBControl.ReleaseDBConnection(oDB)
            End If
        End Try

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If
    End Sub


    ''' <summary>
    ''' Deletes the row with obj._CodIncidenteLocal from the main table and then from the history
    ''' table, within one transaction. obj must hold a code: .Value on an empty code throws inside
    ''' the Try and comes out as a removal error. No TSTAMP is checked and no row count is tested,
    ''' so removing a code that no longer exists completes without error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOIncidenteLocal, _
        Optional ByVal Trans As Object = Nothing)

        Dim oDB As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim bIsBatch As Boolean

        If Trans Is Nothing Then
            bIsBatch = False
            Try
                oDB = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
            End Try
        Else
            bIsBatch = True
            oDB = Trans.Connection
        End If

        Try
            If Not bIsBatch Then
                Trans = oDB.BeginTransaction
            End If

            Using oCMD As New SqlClient.SqlCommand
                With oCMD
                    .Connection = oDB
                    .Transaction = Trans
                    If DBControl.UtilizarLinkServer Then
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    sbSQL = New StringBuilder
                    sbSQL.Append("DELETE FROM INCIDENTES_LOCAIS ")
                    sbSQL.Append("WHERE	COD_INCIDENTE_LOCAL = @COD_INCIDENTE_LOCAL ")

                    ' The same transaction carries both deletes. If the history delete fails, the
                    ' main-table delete is rolled back along with it.
                    .Parameters.AddWithValue("@COD_INCIDENTE_LOCAL", obj._CodIncidenteLocal.Value)

                    .CommandText = sbSQL.ToString
                    .ExecuteNonQuery()

                    sbSQL = New StringBuilder
                    If DBControl.UtilizarLinkServer Then
                        ' Here {0} is the code and {1} the history table name. Code 42 gives
                        ' "DELETE FROM <history table> WHERE COD_INCIDENTE_LOCAL = 42".
                        sbSQL.Append(String.Format("DELETE FROM {1} WHERE COD_INCIDENTE_LOCAL = {0} ", _
                            obj._CodIncidenteLocal.Value, String.Format("SAPH_Historico.{0}.dbo.INCIDENTES_LOCAIS", DBControl.UserDW)))
                    Else
                        sbSQL.Append(String.Format("DELETE FROM {1} WHERE COD_INCIDENTE_LOCAL = {0} ", _
                            obj._CodIncidenteLocal.Value, String.Format("{0}.dbo.INCIDENTES_LOCAIS", DBControl.UserDW)))
                    End If

                    .CommandText = sbSQL.ToString
                    .ExecuteNonQuery()

                End With
            End Using

            If Not bIsBatch Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' The error number held in SQL_POSSUI_DEPENDENCIAS gets its own message, telling the
            ' user the row is still referenced.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), _
                    ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
            Else
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                    ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
            End If
            If Not bIsBatch AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                ML.Valor("TabINCIDENTES_LOCAISSingular")), ex)
            If Not bIsBatch AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Only a connection opened by this method is released; in batch mode the caller's
        ' connection stays open.
        If Not bIsBatch Then
            DBControl.ReleaseDBConnection(oDB)
        End If

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If

    End Sub


    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOIncidenteLocal)
        With oCmd
            If obj._CodIncidenteLocal.HasValue Then
                .Parameters.AddWithValue("@COD_INCIDENTE_LOCAL", obj._CodIncidenteLocal.Value)
            End If

            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If

            ' A Nothing or empty name is written as NULL, which is the reverse of CarregaDR
            ' turning a NULL NOME into String.Empty.
            If Not obj._Nome = String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If

            If obj._TipoConduta.HasValue Then
                .Parameters.AddWithValue("@TIPO_CONDUTA", obj._TipoConduta.Value)
            Else
                .Parameters.Add("@TIPO_CONDUTA", SqlDbType.Int)
                .Parameters("@TIPO_CONDUTA").Value = DBNull.Value
            End If
        End With
    End Sub

End Class
