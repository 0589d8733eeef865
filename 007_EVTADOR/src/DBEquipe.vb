' Reads and writes crew rows of the EQUIPES table in SQL Server. Rows come back as BOEquipe
' objects, DataTables, list items or tree nodes, and WHERE clauses are built from a FiltroEquipe
' by MontaFiltros (EQUIPES aliased P) or MontaFiltros2 (EQUIPES aliased E). Nearly every method
' follows one connection rule: with no Trans it takes its own connection from DBControl and
' releases it at the end; with a Trans it runs on Trans.Connection, enlists each command and
' leaves that connection to the caller. Every reader that fills a BOEquipe goes through CarregaDR,
' so each select feeding it must return all the columns SqlSelect lists. Salva and Remove can also
' write a history copy in the same transaction, and on success they clear the shared Cache that
' Valor2Texto fills on demand.
Imports SyleNia

Public Class DBEquipe

    Friend BOEquipe As Object
    ''' <summary>
    ''' Shared by every caller in the process and keyed by COD_EQUIPE. Valor2Texto fills it on first
    ''' use. Salva and Remove set it back to Nothing after a successful write, so the next lookup
    ''' reloads all crews and sees changed names.
    ''' </summary>
    Public Shared Cache As Dictionary(Of Integer, BOEquipe) = Nothing

    ''' <summary>
    ''' Returns the NOME of one crew from Cache; once Cache is loaded, no database is touched. A
    ''' code that is not among the loaded crews makes the Dictionary indexer throw
    ''' KeyNotFoundException, which is not caught here.
    ''' </summary>
    Public Shared Function Valor2Texto(Cod_Equipe As Integer) As String

        If Cache Is Nothing Then
            ' The first call loads every crew with an empty filter and no row limit. Cache is
            ' assigned only once it is filled, so a failed load is retried on the next call.
            Dim aList = CarregaArray(New FiltroEquipe())
            Dim dic As New Dictionary(Of Integer, BOEquipe)

            ' CarregaArray returns a zero-length array when no crew exists. LBound is then 0 and
            ' UBound -1, so the loop body never runs and Cache becomes an empty dictionary.
            For i = LBound(aList) To UBound(aList)
                Dim item = aList(i)
                ' Add throws ArgumentException if two loaded rows carry the same CodEquipe. Cache
                ' then stays Nothing and the exception reaches the caller.
                dic.Add(item.CodEquipe, item)
            Next
            Cache = dic

            ' Cache is set by now, so this call takes the Else branch at once; the recursion goes
            ' only one level deep.
            Return Valor2Texto(Cod_Equipe)
        Else
            Return Cache(Cod_Equipe).Nome
        End If

    End Function

    ''' <summary>
    ''' Loads the crew with the given COD_EQUIPE into obj and returns True. When no row matches it
    ''' returns False and leaves obj as it was. Without Trans it connects to the database named by
    ''' obj.CurrentDB, so obj must exist with CurrentDB set before the call. Query errors are
    ''' wrapped in an ApplicationException and thrown only after the connection has been handed
    ''' back.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOEquipe, _
                                ByVal CodEquipe As Integer, _
                                Optional ByVal Trans As Object = Nothing) As Boolean

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' Trans is typed Object and used late-bound. With a caller's transaction, the command runs
        ' on that transaction's connection, which this method never releases.
        If Trans Is Nothing Then
            Try
                ' A connection failure is thrown straight away, since nothing has been acquired
                ' yet that would need releasing.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            sql = New System.Text.StringBuilder

            ' SqlSelect is called with no object, so no READPAST hint is added. Its text ends with
            ' the table alias and a space, which lets the WHERE be appended directly.
            sql.Append(DBEquipe.SqlSelect())
            sql.Append("WHERE  COD_EQUIPE = @COD_EQUIPE ")

            Using oCmd As New SqlClient.SqlCommand(sql.ToString, oConn)

                ' The code is sent as a parameter, so CodEquipe never becomes part of the SQL
                ' text.
                oCmd.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe)

                If Trans IsNot Nothing Then
                    ' SqlClient refuses to execute a command on a connection with a pending local
                    ' transaction unless the command's Transaction is set to that transaction.
                    ' This assignment is therefore required whenever Trans is given.
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()

                ' Only the first row is read and copied into obj by CarregaDR. On an empty result
                ' obj keeps its previous values and the method returns False.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If

                ' The reader is closed inside the Using block, so the connection is free before it
                ' is released here or reused by the caller's transaction.
                oDR.Close()

            End Using

        Catch eGen As Exception
            ' A failure can leave the reader open; FechaDataReader receives it, possibly still
            ' Nothing, before the error is stored.
            DBControl.FechaDataReader(oDR)
            ' The exception is stored rather than thrown, so the connection release below still
            ' runs after a query error.
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eGen)
        End Try

        ' Only a connection this method obtained is released; with Trans the caller keeps
        ' ownership of it.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
            Return bRet
        Else
            Throw oException
        End If

    End Function

    ''' <summary>
    ''' Loads the first row matching Filtro into obj, from the database that obj.CurrentDB
    ''' holds. There is no ORDER BY, so when several rows match, SQL Server decides which one is
    ''' loaded. A Nothing Filtro adds no WHERE.
    ''' </summary>
    Public Shared Function CarregaFiltrado(ByRef obj As BOEquipe, _
                                ByVal Filtro As FiltroEquipe, _
                                Optional ByVal Trans As Object = Nothing) As Boolean

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                ' As in Carrega, the database comes from obj.CurrentDB, not from a fixed database.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            sql = New System.Text.StringBuilder

            sql.Append(DBEquipe.SqlSelect())

            Using oCmd As New SqlClient.SqlCommand

                ' bWhere starts False because SqlSelect has no WHERE. MontaFiltros opens one with
                ' the first condition it adds and places its parameters on oCmd. A Nothing Filtro
                ' appends nothing, so every row qualifies.
                DBEquipe.MontaFiltros(Filtro, sql, oCmd, bWhere)

                ' CommandText is read from the builder only after MontaFiltros has finished
                ' extending it.
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()

                ' When several rows match, only the first one returned is copied into obj.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()

            End Using

        Catch eGen As Exception
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
            Return bRet
        Else
            Throw oException
        End If

    End Function

    ''' <summary>
    ''' Loads the crew whose own GPS_ID equals GpsId, on obj.CurrentDB, and returns True when found.
    ''' Unlike CarregaAK2, it refuses an empty key before sending any query.
    ''' </summary>
    Public Shared Function CarregaGpsId(ByRef obj As BOEquipe, _
                                ByVal GpsId As String, _
                                Optional ByVal Trans As Object = Nothing) As Boolean

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            ' In Visual Basic a Nothing string compares equal to String.Empty. Both an empty and a
            ' missing GpsId therefore return False, with obj unchanged and no query sent.
            If GpsId = String.Empty Then
                Return bRet
            End If

            sql = New System.Text.StringBuilder

            sql.Append(DBEquipe.SqlSelect())
            ' The leading space separates the WHERE from the alias that ends SqlSelect's text.
            sql.Append(" WHERE GPS_ID = @GPS_ID ")

            Using oCmd As New SqlClient.SqlCommand(sql.ToString, oConn)

                oCmd.Parameters.AddWithValue("@GPS_ID", GpsId)

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()

                ' GPS_ID is compared by equality, so only an exact match loads, and the first
                ' matching row wins.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()

            End Using

        Catch eGen As Exception
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
            Return bRet
        Else
            Throw oException
        End If

    End Function

    ''' <summary>
    ''' Loads the crew whose assigned vehicle carries the given GPS_ID in VEICULOS, instead of
    ''' matching the crew's own GPS_ID. Returns False for an empty key or when no vehicle matches.
    ''' </summary>
    Public Shared Function CarregaGpsIdVeiculo(ByRef obj As BOEquipe, _
                                ByVal GpsId As String, _
                                Optional ByVal Trans As Object = Nothing) As Boolean

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            ' Nothing and empty strings are both refused here, as in CarregaGpsId.
            If GpsId = String.Empty Then
                Return bRet
            End If

            sql = New System.Text.StringBuilder

            ' The columns are written out with the E prefix instead of using SqlSelect. The joined
            ' VEICULOS table also has COD_VEICULO and GPS_ID, so unqualified names would be
            ' ambiguous. The list must still include every column that CarregaDR reads.
            sql.Append("SELECT	E.CELLPHONE ")
            sql.Append("	,E.COD_BASE ")
            sql.Append("	,E.COD_CENTRAL ")
            sql.Append("	,E.COD_EQUIPE ")
            sql.Append("	,E.COD_EVENTO ")
            sql.Append("	,E.COD_EVENTO_URGENCIA ")
            sql.Append("	,E.COD_EVENTO_SELECAO ")
            sql.Append("	,E.COD_TIPO_EQUIPE ")
            sql.Append("	,E.COD_VEICULO ")
            sql.Append("	,E.FCM_REGISTRATION_ID ")
            sql.Append("	,E.GCM_REGISTRATION_ID ")
            sql.Append("	,E.MISSION_ID ")
            sql.Append("	,E.NOME ")
            sql.Append("	,E.SITUACAO ")
            sql.Append("	,E.DESCRICAO_EVENTO ")
            sql.Append("	,E.COD_SERVICO_APOIO ")
            sql.Append("	,CAST(E.[TSTAMP] AS INT) AS [TSTAMP] ")
            sql.Append("	,E.URL ")
            sql.Append("	,E.GPS_ID ")
            sql.Append("	,E.GPS_IP ")
            sql.Append("	,E.CNES ")
            sql.Append("	,E.SAPHMOVEL_SISTEMA ")
            ' READPAST makes SQL Server skip crew rows locked by other transactions instead of
            ' waiting for them. A crew that is being written elsewhere at that moment therefore
            ' yields False rather than a delay.
            sql.Append(" FROM	EQUIPES E   WITH(READPAST) ")
            ' Because of the inner join, a crew without a vehicle can never be found by this
            ' method.
            sql.Append(" INNER JOIN VEICULOS V ON V.COD_VEICULO = E.COD_VEICULO ")
            sql.Append(" WHERE V.GPS_ID = @GPS_ID ")

            Using oCmd As New SqlClient.SqlCommand(sql.ToString, oConn)

                oCmd.Parameters.AddWithValue("@GPS_ID", GpsId)

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()

                ' If two crews share the same vehicle, only the first row returned is loaded.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()

            End Using

        Catch eGen As Exception
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
            Return bRet
        Else
            Throw oException
        End If

    End Function

    ''' <summary>
    ''' Loads by the crew's own GPS_ID on obj.CurrentDB. With no declared return type, the Boolean result
    ''' comes back as Object.
    ''' </summary>
    Public Shared Function CarregaAK2(ByRef obj As BOEquipe, _
                                ByVal GPSId As String, _
                                Optional ByVal Trans As Object = Nothing)

        Dim bExternalTrans As Boolean = Not Trans Is Nothing
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand
                sql = New System.Text.StringBuilder

                ' Unlike CarregaGpsId, an empty GPSId is not refused. It is sent as is and matches
                ' crews whose GPS_ID is an empty string.
                sql.Append(DBEquipe.SqlSelect())
                sql.Append("WHERE  GPS_ID = @GPS_ID ")
                ' Adding the parameter before CommandText is set is allowed, because SqlCommand
                ' only binds parameters when it executes.
                oCmd.Parameters.AddWithValue("@GPS_ID", GPSId)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()
                If oDR.Read Then
                    bRet = True
                    DBEquipe.CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing the variable after Close leaves the handler below with no reader to
                ' close if a later step fails.
                oDR = Nothing
            End Using

        Catch eGen As Exception
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oException Is Nothing Then
            Throw oException
        Else
            Return bRet
        End If

    End Function

    ''' <summary>
    ''' Returns one DataTable row per crew for the crew movement view, always read from the Producao
    ''' database. Each row holds the crew, its region, type flags and base, the selected or current
    ''' event with its decision and call, the previous event, an overdue scheduled location, and
    ''' optionally the patient's attention category. Filters come from MontaFiltros, which matches
    ''' the EQUIPES alias P used here. A positive nMaxReg limits the row count; there is no ORDER
    ''' BY.
    ''' </summary>
    Public Shared Function CarregaDTMovimentacao(UtilizaCategoriasAtencao As Boolean, _
                                    ByVal Filtro As FiltroEquipe, _
                                    Optional ByVal nMaxReg As Integer = 0, _
                                    Optional ByVal Trans As Object = Nothing) As DataTable

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim bRet As Boolean = False
        Dim dt As New DataTable

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                sql.Append("SELECT	")

                ' A positive nMaxReg is written as TOP right after SELECT; nMaxReg 50, for
                ' example, gives SELECT TOP 50 P.COD_EQUIPE. Zero or a negative value leaves the
                ' row count unlimited.
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If

                sql.AppendFormat("P.COD_EQUIPE, {0}", Environment.NewLine)
                sql.AppendFormat("P.NOME, {0}", Environment.NewLine)
                sql.AppendFormat("P.COD_EVENTO_SELECAO, {0}", Environment.NewLine)
                sql.AppendFormat("R.COD_REGIAO, {0}", Environment.NewLine)
                sql.AppendFormat("P.SITUACAO, {0}", Environment.NewLine)
                sql.AppendFormat("TE.NOME as TIPO, {0}", Environment.NewLine)
                sql.AppendFormat("B.NOME as BASE, {0}", Environment.NewLine)
                ' The call code comes from the first LOCAIS row of the decision's location. TOP 1
                ' keeps the subquery scalar, and a crew with no decision gets NULL.
                sql.AppendFormat(" (SELECT TOP 1 COD_CHAMADO FROM LOCAIS WHERE COD_LOCAL = D.COD_LOCAL) as CHAMADO, {0}", Environment.NewLine)
                sql.AppendFormat("E.DATAHORA, {0}", Environment.NewLine)
                sql.AppendFormat("E.EVENTO, {0}", Environment.NewLine)
                ' Rows with SITUACAO 3 show a fixed inactive-crew message. For all other rows,
                ' DESCRICAO is the crew's own DESCRICAO_EVENTO, falling back to the event's
                ' DESCRICAO when that is NULL.
                sql.AppendFormat("CASE P.SITUACAO WHEN 3 THEN 'EQUIPE INATIVA - Consulte o cadastro da Equipe' ELSE ")
                sql.AppendFormat("COALESCE(P.DESCRICAO_EVENTO, E.DESCRICAO) END AS DESCRICAO, {0}", Environment.NewLine)
                sql.AppendFormat("E.CONFIRMADO,{0}", Environment.NewLine)
                sql.AppendFormat("E.ERRO_RECEBIDO,{0}", Environment.NewLine)
                ' TSTAMP is cast to INT so it arrives in the table as an ordinary integer column.
                sql.AppendFormat(" CAST(P.[TSTAMP] AS INT) AS [TSTAMP]{0}", Environment.NewLine)
                sql.AppendFormat("   , X.EQUIPE_RESTRITA{0}", Environment.NewLine)
                sql.AppendFormat("   , X.DATAHORA_PREVISTA{0}", Environment.NewLine)
                sql.AppendFormat("   , e2.evento as EventoAnterior{0}", Environment.NewLine)
                ' TE.AMBULATORIAL, MEDICALIZADA and APOIO expose the same type flags that
                ' MontaFiltros tests for its type checkboxes.
                sql.AppendFormat("   , TE.AMBULATORIAL {0}", Environment.NewLine)
                sql.AppendFormat("   , TE.MEDICALIZADA {0}", Environment.NewLine)
                sql.AppendFormat("   , TE.APOIO {0}", Environment.NewLine)

                ' Inside this subquery, P names PACIENTES and hides the outer EQUIPES alias.
                ' D.COD_PACIENTE still refers to the outer DECISOES join.
                If UtilizaCategoriasAtencao Then
                    sql.AppendFormat("   , (SELECT CA.NOME FROM PACIENTES P INNER JOIN CATEGORIAS_ATENCAO CA ON P.COD_CA = CA.COD_CA WHERE P.COD_PACIENTE = D.COD_PACIENTE) AS CATEGORIA_ATENCAO {0}", Environment.NewLine)
                Else
                    ' The empty-string column keeps CATEGORIA_ATENCAO in the result either way, so
                    ' consumers see the same schema whether or not categories are in use.
                    sql.AppendFormat("   , '' AS CATEGORIA_ATENCAO {0}", Environment.NewLine)
                End If

                sql.AppendFormat("   , E.COD_DECISAO {0}", Environment.NewLine)
                sql.AppendFormat("   , D.DECISAO {0}", Environment.NewLine)
                sql.AppendFormat("   , IL.TIPO_CONDUTA {0}", Environment.NewLine)
                sql.AppendFormat("   , P.COD_EVENTO_URGENCIA {0}", Environment.NewLine)
                sql.AppendFormat("   , P.COD_SERVICO_APOIO {0}", Environment.NewLine)
                ' NOLOCK on each table reads without waiting on locks. Rows being changed by open
                ' transactions may therefore be seen in their uncommitted state.
                sql.AppendFormat("FROM	EQUIPES P WITH(NOLOCK){0}", Environment.NewLine)
                sql.AppendFormat("     INNER JOIN TIPOS_EQUIPES TE WITH(NOLOCK) ON TE.COD_TIPO_EQUIPE = P.COD_TIPO_EQUIPE{0}", Environment.NewLine)
                sql.AppendFormat("     INNER JOIN BASES B WITH(NOLOCK)          ON B.COD_BASE = P.COD_BASE {0}", Environment.NewLine)
                sql.AppendFormat("     INNER JOIN REGIOES r WITH(NOLOCK)        ON B.COD_REGIAO = R.COD_REGIAO {0}", Environment.NewLine)
                ' The event shown is the selected one when COD_EVENTO_SELECAO is set, and the
                ' crew's current COD_EVENTO otherwise. The left join keeps crews that have
                ' neither.
                sql.AppendFormat("     LEFT OUTER JOIN EVENTOS E WITH(NOLOCK)   ON E.COD_EVENTO = ISNULL(P.COD_EVENTO_SELECAO, P.COD_EVENTO) {0}", Environment.NewLine)
                sql.AppendFormat("     LEFT OUTER JOIN DECISOES D WITH(NOLOCK)        ON E.COD_DECISAO = D.COD_DECISAO {0}", Environment.NewLine)
                sql.AppendFormat("     LEFT OUTER JOIN  INCIDENTES_LOCAIS IL WITH(NOLOCK)        ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL {0}", Environment.NewLine)
                ' e2 is the crew's previous event: the highest cod_evento of the same crew that is
                ' below the event joined as E. With events 10, 14 and 20 and E at 20, for example,
                ' e2 is 14. When E is NULL the comparison finds no row, and EventoAnterior is
                ' NULL.
                sql.AppendFormat("     LEFT OUTER JOIN eventos e2 WITH (NOLOCK) ON e2.cod_equipe = p.cod_equipe and e2.cod_evento = (select max(cod_evento) from eventos e3 WITH(READPAST) where e3.cod_equipe = p.cod_equipe and e3.cod_evento < e.cod_evento){0}", Environment.NewLine)
                ' X takes a single row (TOP 1, without ORDER BY) from location assignments whose
                ' location has no DATAHORA but a DATAHORA_PREVISTA already reached. That row is
                ' joined to the crew by COD_EQUIPE.
                sql.AppendFormat("     LEFT OUTER JOIN (SELECT TOP 1 LE.EQUIPE_RESTRITA, L.DATAHORA_PREVISTA, LE.COD_EQUIPE{0}", Environment.NewLine)
                sql.AppendFormat("                           FROM LOCAIS_EQUIPES LE WITH(NOLOCK){0}", Environment.NewLine)
                sql.AppendFormat("                                INNER JOIN LOCAIS L WITH(NOLOCK) ON L.COD_LOCAL=LE.COD_LOCAL AND L.DATAHORA IS NULL AND L.DATAHORA_PREVISTA IS NOT NULL{0}", Environment.NewLine)
                sql.AppendFormat("                           WHERE L.DATAHORA_PREVISTA <= GetDate() ) X ON P.COD_EQUIPE=X.COD_EQUIPE{0}", Environment.NewLine)

                Dim bWhere As Boolean

                ' bWhere is False here because the query has no WHERE yet; MontaFiltros adds one
                ' only if some filter is set.
                DBEquipe.MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                dt = New DataTable

                ' Fill leaves an already open connection open, and opens and closes a closed one
                ' itself, so it works with whatever state DBControl hands back.
                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                da.Fill(dt)
                bRet = dt.Rows.Count
                da.Dispose()

            End Using

        Catch eGen As Exception
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
            Return dt
        Else
            Throw oException
        End If

    End Function

    ''' <summary>
    ''' Returns crews as a DataTable with vehicle plate, team type name, base name and current
    ''' event, read from the Producao database and ordered by NOME. Filtro is optional; Nothing
    ''' applies no condition.
    ''' </summary>
    Public Shared Function CarregaDT(Optional ByVal Filtro As FiltroEquipe = Nothing, _
                                Optional ByVal nMaxReg As Integer = 0, _
                                Optional ByVal Trans As Object = Nothing) As DataTable

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim bRet As Boolean = False
        Dim dt As New DataTable

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                ' The leading space and the tab after SELECT are the exact text that the TOP
                ' replacement below searches for. Editing this literal changes whether nMaxReg
                ' takes effect.
                sql.Append(" SELECT	P.CELLPHONE ")

                If nMaxReg > 0 Then
                    ' The replacement runs before any other text is appended, so only this first
                    ' SELECT can match and subqueries added later by MontaFiltros are left alone.
                    ' With nMaxReg 20 the statement starts with SELECT TOP 20 P.CELLPHONE.
                    sql.Replace(" SELECT" & vbTab, String.Format("SELECT TOP {0} ", nMaxReg.ToString))
                End If

                sql.Append("	,P.COD_BASE AS COD_BASE ")
                sql.Append("	,P.COD_CENTRAL AS COD_CENTRAL ")
                sql.Append("	,P.COD_EQUIPE AS COD_EQUIPE ")
                sql.Append("	,P.COD_EVENTO AS COD_EVENTO ")
                sql.Append("	,P.COD_EVENTO_URGENCIA AS COD_EVENTO_URGENCIA ")
                sql.Append("	,P.COD_EVENTO_SELECAO AS COD_EVENTO_SELECAO ")
                sql.Append("	,P.COD_TIPO_EQUIPE AS COD_TIPO_EQUIPE ")
                sql.Append("	,P.COD_VEICULO AS COD_VEICULO ")
                sql.Append("	,P.MISSION_ID AS MISSION_ID ")
                sql.Append("	,P.NOME AS NOME ")
                sql.Append("	,P.DESCRICAO_EVENTO AS DESCRICAO_EVENTO ")
                sql.Append("	,P.SITUACAO AS SITUACAO ")
                sql.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
                sql.Append("	,P.URL AS URL ")
                sql.Append("	,V.PLACA AS PLACA ")
                sql.Append("	,P.GPS_ID AS GPS_ID ")
                sql.Append("	,P.GPS_IP AS GPS_IP ")
                sql.Append("	,TE.NOME AS TIPO_EQUIPE ")
                sql.Append("	,B.NOME AS BASE ")
                sql.Append("	,EV.EVENTO AS EVENTO ")
                sql.Append(" FROM	EQUIPES P ")
                ' The inner joins drop crews that lack a vehicle, type or base. The left join on
                ' EVENTOS keeps crews with no current event, whose EVENTO is then NULL.
                sql.Append(" INNER JOIN VEICULOS V ON V.COD_VEICULO = P.COD_VEICULO ")
                sql.Append(" INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = P.COD_TIPO_EQUIPE ")
                sql.Append(" INNER JOIN BASES B ON B.COD_BASE = P.COD_BASE ")
                sql.Append(" LEFT OUTER JOIN EVENTOS EV ON EV.COD_EVENTO = P.COD_EVENTO ")

                Dim bWhere As Boolean

                DBEquipe.MontaFiltros(Filtro, sql, oCmd, bWhere)

                ' ORDER BY must follow the WHERE that MontaFiltros appended, so it is added last.
                sql.Append(" ORDER BY P.NOME ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                dt = New DataTable

                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                da.Fill(dt)
                da.Dispose()

            End Using

        Catch eGen As Exception
            ' The {1} {0} format puts the connection's database name in front of the message,
            ' showing which database the failed load was read from.
            oException = New ApplicationException(String.Format("{1} {0}", String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), oConn.Database), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
            Return dt
        Else
            Throw oException
        End If

    End Function

    ''' <summary>
    ''' Returns filtered crews as BOEquipe objects ordered by NOME, read from the Producao database.
    ''' Its select returns every column CarregaDR needs, plus display columns from the joined
    ''' tables. An empty result gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function CarregaLista(ByVal Filtro As FiltroEquipe, _
                                Optional ByVal nMaxReg As Integer = 0, _
                                Optional ByVal Trans As Object = Nothing) As List(Of BOEquipe)

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim bRet As Boolean = False
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim Item As BOEquipe
        Dim aList As New List(Of BOEquipe)

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                sql.Append(" SELECT	P.CELLPHONE ")

                ' Same TOP replacement as in CarregaDT, relying on the space and tab around
                ' SELECT.
                If nMaxReg > 0 Then
                    sql.Replace(" SELECT" & vbTab, String.Format("SELECT TOP {0} ", nMaxReg.ToString))
                End If

                sql.Append("	,P.COD_BASE AS COD_BASE ")
                sql.Append("	,P.COD_CENTRAL AS COD_CENTRAL ")
                sql.Append("	,P.COD_EQUIPE AS COD_EQUIPE ")
                sql.Append("	,P.COD_EVENTO AS COD_EVENTO ")
                sql.Append("	,P.COD_EVENTO_URGENCIA AS COD_EVENTO_URGENCIA ")
                sql.Append("	,P.COD_EVENTO_SELECAO AS COD_EVENTO_SELECAO ")
                sql.Append("	,P.COD_TIPO_EQUIPE AS COD_TIPO_EQUIPE ")
                sql.Append("	,P.COD_VEICULO AS COD_VEICULO ")
                sql.Append("	,P.FCM_REGISTRATION_ID AS FCM_REGISTRATION_ID ")
                sql.Append("	,P.GCM_REGISTRATION_ID AS GCM_REGISTRATION_ID ")
                sql.Append("	,P.MISSION_ID AS MISSION_ID ")
                sql.Append("	,P.NOME AS NOME ")
                sql.Append("	,P.SITUACAO AS SITUACAO ")
                sql.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
                sql.Append("	,P.URL AS URL ")
                sql.Append("	,P.DESCRICAO_EVENTO AS DESCRICAO_EVENTO ")
                sql.Append("	,V.PLACA AS PLACA ")
                sql.Append("	,P.GPS_ID AS GPS_ID ")
                sql.Append("	,P.GPS_IP AS GPS_IP ")
                sql.Append("	,TE.NOME AS TIPO_EQUIPE ")
                sql.Append("	,B.NOME AS BASE ")
                sql.Append("	,EV.EVENTO AS EVENTO ")
                sql.Append(" ,P.COD_SERVICO_APOIO ")
                sql.Append("	,P.CNES ")
                sql.Append("	,P.SAPHMOVEL_SISTEMA ")
                sql.Append(" FROM	EQUIPES P ")
                ' Because of the inner joins, crews without a vehicle, type or base never appear
                ' in this list.
                sql.Append(" INNER JOIN VEICULOS V ON V.COD_VEICULO = P.COD_VEICULO ")
                sql.Append(" INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = P.COD_TIPO_EQUIPE ")
                sql.Append(" INNER JOIN BASES B ON B.COD_BASE = P.COD_BASE ")
                sql.Append(" LEFT OUTER JOIN EVENTOS EV ON EV.COD_EVENTO = P.COD_EVENTO ")

                Dim bWhere As Boolean

                DBEquipe.MontaFiltros(Filtro, sql, oCmd, bWhere)

                sql.Append(" ORDER BY P.NOME ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader

                While oDR.Read
                    ' A new object is made for each row. CarregaDR overwrites every field it
                    ' knows, so reusing one object would make every entry show the last row.
                    Item = New BOEquipe
                    CarregaDR(oDR, Item)
                    aList.Add(Item)
                End While

                oDR.Close()
                oDR = Nothing

            End Using

        Catch eGen As Exception
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException(String.Format("{1} {0}", String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), oConn.Database), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
            Return aList
        Else
            Throw oException
        End If

    End Function

    ''' <summary>
    ''' Returns filtered crews as a BOEquipe array built on SqlSelect. Unlike CarregaLista it has no
    ''' joins, so crews without a vehicle, type or base are included, and the rows come in no set
    ''' order. Valor2Texto uses it to fill Cache.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEquipe, _
                                Optional ByVal nMaxReg As Integer = 0, _
                                Optional ByVal Trans As Object = Nothing) As BOEquipe()

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False
        Dim itemList As ArrayList = New ArrayList
        Dim item As BOEquipe

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch eConn As Exception
                Throw New ApplicationException("Equipes: Erro durante a conexão com o banco de dados. ", eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder
                sql.Append(DBEquipe.SqlSelect())

                If nMaxReg > 0 Then
                    ' Replace changes every SELECT present at this point. Only SqlSelect's text is
                    ' in the builder yet, so its single SELECT becomes, for nMaxReg 5, SELECT TOP
                    ' 5. The filters are appended afterwards, so their subqueries keep their own
                    ' SELECT.
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                Dim bWhere As Boolean

                ' MontaFiltros conditions use the alias P, which SqlSelect gives to EQUIPES.
                DBEquipe.MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()
                While oDR.Read
                    item = New BOEquipe
                    DBEquipe.CarregaDR(oDR, item)
                    itemList.Add(item)
                End While
                oDR.Close()
                oDR = Nothing

            End Using

        Catch eGen As Exception
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException("Erro durante a carga do array de Equipes. ", eGen)
        End Try


        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
            ' ToArray with the element type yields a real BOEquipe array. With no rows it is
            ' zero-length, so LBound/UBound loops in callers simply do not iterate.
            Return itemList.ToArray(GetType(EVTADOR.BOEquipe))
        Else
            Throw oException
        End If

    End Function

    ''' <summary>
    ''' Builds a per-crew tablet and GPS status table from two databases. A first query on Producao
    ''' counts, per crew name, the rows with evento 2 in the last N hours, split by erro_recebido
    ''' into successes and failures, and leaves placeholder columns. A second query on the GPS
    ''' database reads the last reading for each GPS id. The two results are matched on GPS_ID, and
    ''' the reading time is copied into UltimaLeituraGPS.
    ''' </summary>
    Public Shared Function CarregaDTEquipesStatusTablet(ByVal Filtro As FiltroEquipe, _
                                Optional ByVal nMaxReg As Integer = 0, _
                                Optional ByVal Trans As Object = Nothing) As DataTable

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim bRet As Boolean = False
        Dim dt As New DataTable
        Dim dtGPS As New DataTable
        Dim sIds As String

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                sql.Append("select e.nome ")
                sql.Append(", e.GPS_ID ")
                sql.Append(", v.PLACA ")
                ' The typed NULL creates a DateTime column in the DataTable that can later receive
                ' the GPS time. UltimoTesteConexaoTablet and Avaliacao stay as placeholders in
                ' this method.
                sql.Append(", cast(null as datetime) as ""UltimaLeituraGPS"" ")
                sql.Append(" , t1.Total as ""Sucessos"" ")
                sql.Append(" , t1.DataHora as DataHora1   ")
                sql.Append(" , t2.Total as ""Falhas"", t2.DataHora as DataHora2 ")
                sql.Append(" , '' Avaliacao ")
                sql.Append(" , e.gps_ip IP ")
                sql.Append(" , cast(null as datetime) as ""UltimoTesteConexaoTablet"" ")
                sql.Append(" , e.cod_equipe ")
                sql.Append(" from equipes e  ")
                sql.Append(" left outer join veiculos v on e.cod_veiculo = v.cod_veiculo ")
                sql.Append(" left outer join ( ")
                sql.Append("     select  eq.nome, count(*)  as ""Total"", max(ev.datahora) as DataHora ")
                sql.Append("     from eventos ev ")
                sql.Append("     inner join equipes eq on eq.cod_equipe = ev.cod_equipe ")
                ' The time window defaults to 8 hours; Filtro.NumeroHorasAvaliar overrides it when
                ' set.
                Dim numeroHorasAvaliar As Double = 8
                If Filtro IsNot Nothing AndAlso Filtro.NumeroHorasAvaliar.HasValue Then
                    numeroHorasAvaliar = Filtro.NumeroHorasAvaliar.Value
                End If
                ' GETDATE()-{0}/24.0 subtracts a fraction of a day; 8 hours becomes 8/24.0, about
                ' 0.333 day. This subquery (t1) counts rows with erro_recebido below 2147483647
                ' (Integer.MaxValue) as Sucessos. The t2 subquery below counts rows equal to that
                ' value as Falhas.
                sql.AppendFormat("     where evento=2 and erro_recebido < 2147483647 AND EV.DATAHORA>GETDATE()-{0}/24.0 ", numeroHorasAvaliar)
                sql.Append("     group by eq.nome ")
                ' t1 is grouped and joined by crew NOME rather than by code, so crews that share a
                ' name also share their counts.
                sql.Append("     ) t1 on t1.NOME = e.NOME  ")
                sql.Append(" left outer join  ")
                sql.Append(" ( ")
                sql.Append(" select  ")
                sql.Append(" count(*) as ""Total"" ")
                sql.Append(" , nome, max(datahora) as DataHora ")
                sql.Append(" from eventos ev ")
                sql.Append(" inner join equipes eq on eq.cod_equipe = ev.cod_equipe ")
                sql.AppendFormat(" where evento=2 and erro_recebido = 2147483647  AND EV.DATAHORA>GETDATE()-{0}/24.0 ", numeroHorasAvaliar)
                sql.Append(" group by  NOME ")
                sql.Append(" ) t2 on t2.nome = e.nome ")

                Dim bWhere As Boolean

                ' MontaFiltros2 writes its conditions on alias E, matching the EQUIPES alias of
                ' this query. MontaFiltros refers to P, a name this query does not define.
                DBEquipe.MontaFiltros2(Filtro, sql, oCmd, bWhere)

                ' The outer select has no aggregates, so grouping on every selected column
                ' collapses duplicate rows produced by the joins. ORDER BY 1 then sorts by crew
                ' name.
                sql.Append(" group by e.nome, e.GPS_ID, t1.Total, t1.DataHora, t2.Total, t2.DataHora, v.PLACA, e.gps_ip, e.cod_equipe ")
                sql.Append(" ORDER BY 1 ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                dt = New DataTable

                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                da.Fill(dt)
                da.Dispose()

            End Using

            ' The Producao connection is handed back here, before the GPS connection replaces it
            ' in oConn.
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(oConn)
            End If


            ' Builds a quoted, comma-separated list of the crews' GPS ids, doubling any single
            ' quote. Ids A1 and O'B, for example, give 'A1','O''B'. A NULL GPS_ID turns into the
            ' empty string and adds ''.
            sIds = ""
            For Each itm As DataRow In dt.Rows
                If String.IsNullOrEmpty(sIds) Then
                    sIds = String.Format("'{0}'", itm("GPS_ID").ToString.Replace("'", "''"))
                Else
                    sIds = String.Format("{0},'{1}'", sIds, itm("GPS_ID").ToString.Replace("'", "''"))
                End If
            Next

            ' With a caller's transaction there is only one connection. The GPS query then runs on
            ' the caller's database and transaction instead of the GPS database.
            If Trans Is Nothing Then
                Try
                    oConn = DBControl.GetDBConnection(eDatabases.GPS)
                Catch eConn As Exception
                    Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
                End Try
            Else
                oConn = Trans.Connection
            End If


            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                sql.Append("select   u.gps_id ")
                sql.Append("         , GPS_DH as ""UltimaLeituraGPS"" ")
                sql.Append(" from gps_dados d ")
                sql.Append(" inner join gps_ult_leitura u on u.GPS_DADOS_COD = d.cod ")
                ' With no crews the list is empty and the WHERE is left out, so every last reading
                ' in the GPS database is returned.
                If Not String.IsNullOrEmpty(sIds) Then
                    sql.AppendFormat(" where u.gps_id in ({0}) ", sIds)
                End If
                sql.Append(" ORDER BY 1 ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                dtGPS = New DataTable

                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                da.Fill(dtGPS)
                da.Dispose()

            End Using

            ' Each crew row scans all GPS rows. The first GPS row with the same non-null GPS_ID
            ' and a non-null reading supplies the time, and the inner loop stops there.
            For Each row As DataRow In dt.Rows
                For Each rowG As DataRow In dtGPS.Rows
                    ' And evaluates both sides; that does no harm here, since both sides are plain
                    ' DBNull checks.
                    If row.Item("GPS_ID") IsNot DBNull.Value And rowG.Item("GPS_ID") IsNot DBNull.Value Then
                        ' Both items are typed Object, so this comparison runs late-bound on their
                        ' values.
                        If row.Item("GPS_ID") = rowG.Item("GPS_ID") Then
                            If rowG.Item("UltimaLeituraGPS") IsNot DBNull.Value Then
                                row.Item("UltimaLeituraGPS") = rowG.Item("UltimaLeituraGPS")
                                Exit For
                            End If
                        End If
                    End If
                Next
            Next

        Catch eGen As Exception
            oException = New ApplicationException(String.Format("{1} {0}", String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), oConn.Database), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
            Return dt
        Else
            Throw oException
        End If

    End Function

    ''' <summary>
    ''' Returns crews with vehicle plate, type, base and event, ordered by NOME, and picks for each
    ''' crew which GPS id to report: the vehicle's or the crew's own. NOLOCK is used on every table,
    ''' so uncommitted changes may be read.
    ''' </summary>
    Public Shared Function CarregaDTGpsIdVeiculo(ByVal Filtro As FiltroEquipe, _
                                Optional ByVal nMaxReg As Integer = 0, _
                                Optional ByVal Trans As Object = Nothing) As DataTable

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim bRet As Boolean = False
        Dim dt As New DataTable

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                sql.Append(" SELECT	P.CELLPHONE ")

                If nMaxReg > 0 Then
                    sql.Replace(" SELECT" & vbTab, String.Format("SELECT TOP {0} ", nMaxReg.ToString))
                End If

                sql.Append("	,P.COD_BASE AS COD_BASE ")
                sql.Append("	,P.COD_CENTRAL AS COD_CENTRAL ")
                sql.Append("	,P.COD_EQUIPE AS COD_EQUIPE ")
                sql.Append("	,P.COD_EVENTO AS COD_EVENTO ")
                sql.Append("	,P.COD_EVENTO_URGENCIA AS COD_EVENTO_URGENCIA ")
                sql.Append("	,P.COD_TIPO_EQUIPE AS COD_TIPO_EQUIPE ")
                sql.Append("	,P.COD_VEICULO AS COD_VEICULO ")
                sql.Append("	,P.MISSION_ID AS MISSION_ID ")
                sql.Append("	,P.NOME AS NOME ")
                sql.Append("	,P.SITUACAO AS SITUACAO ")
                sql.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
                sql.Append("	,P.URL AS URL ")
                sql.Append("	,V.PLACA AS PLACA ")
                ' The vehicle's GPS_ID wins when, with hyphens removed, it differs from the
                ' vehicle code written as text; otherwise the crew's own GPS_ID is used. With
                ' COD_VEICULO 42, a vehicle id ABC9 is chosen, while 4-2 becomes 42, matches the
                ' code, and the crew's id is used instead. A NULL vehicle id makes the comparison
                ' unknown, which also falls back to the crew's id.
                sql.Append("	, CASE WHEN REPLACE(V.GPS_ID,'-','') <> CAST(V.COD_VEICULO AS VARCHAR) THEN V.GPS_ID  ELSE P.GPS_ID END AS GPS_ID ")
                ' GPS_ID_BACKUP holds the crew's GPS_ID when the vehicle's id was chosen above.
                ' Otherwise the inner CASE repeats the same false test and yields an empty string.
                sql.Append(" , CASE WHEN REPLACE(V.GPS_ID,'-','') <> CAST(V.COD_VEICULO AS VARCHAR) THEN P.GPS_ID  ELSE CASE WHEN REPLACE(V.GPS_ID,'-','') <> CAST(V.COD_VEICULO AS VARCHAR) THEN V.GPS_ID  ELSE '' END END AS GPS_ID_BACKUP ")
                sql.Append("	,TE.NOME AS TIPO_EQUIPE ")
                sql.Append("	,B.NOME AS BASE ")
                sql.Append("	,EV.EVENTO AS EVENTO ")
                sql.Append(" FROM	EQUIPES P with (nolock) ")
                sql.Append(" INNER JOIN VEICULOS V with (nolock) ON V.COD_VEICULO = P.COD_VEICULO ")
                sql.Append(" INNER JOIN TIPOS_EQUIPES TE with (nolock) ON TE.COD_TIPO_EQUIPE = P.COD_TIPO_EQUIPE ")
                sql.Append(" INNER JOIN BASES B with (nolock) ON B.COD_BASE = P.COD_BASE ")
                sql.Append(" LEFT OUTER JOIN EVENTOS EV with (nolock) ON EV.COD_EVENTO = P.COD_EVENTO ")

                Dim bWhere As Boolean

                DBEquipe.MontaFiltros(Filtro, sql, oCmd, bWhere)

                sql.Append(" ORDER BY P.NOME ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                dt = New DataTable

                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                da.Fill(dt)
                da.Dispose()

            End Using

        Catch eGen As Exception
            oException = New ApplicationException(String.Format("{1} {0}", String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), oConn.Database), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
            Return dt
        Else
            Throw oException
        End If

    End Function


    ''' <summary>
    ''' Returns crews with their current event, read from the Producao database and ordered by NOME.
    ''' Only EVENTOS is joined, so unlike CarregaDT this keeps crews without a vehicle, type or
    ''' base.
    ''' </summary>
    Public Shared Function CarregaDTEvento(ByVal Filtro As FiltroEquipe, _
                                Optional ByVal nMaxReg As Integer = 0, _
                                Optional ByVal Trans As Object = Nothing) As DataTable

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim bRet As Boolean = False
        Dim dt As New DataTable

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                sql.Append("SELECT	 ")

                If nMaxReg > 0 Then
                    ' Here the literal has no leading space, so the search text is SELECT followed
                    ' by a tab. With nMaxReg 10 the statement starts with SELECT TOP 10, followed
                    ' by the column list appended below.
                    sql.Replace("SELECT" & vbTab, String.Format("SELECT TOP {0} ", nMaxReg.ToString))
                End If

                sql.Append("	 P.CELLPHONE ")

                sql.Append("	,P.COD_BASE ")
                sql.Append("	,P.COD_CENTRAL ")
                sql.Append("	,P.COD_EQUIPE ")
                sql.Append("	,P.COD_EVENTO ")
                sql.Append("	,P.COD_EVENTO_URGENCIA ")
                sql.Append("	,P.COD_EVENTO_SELECAO ")
                sql.Append("	,P.COD_TIPO_EQUIPE ")
                sql.Append("	,P.COD_VEICULO ")
                sql.Append("	,P.MISSION_ID ")
                sql.Append("	,P.NOME ")
                sql.Append("	,P.DESCRICAO_EVENTO ")
                sql.Append("	,P.SITUACAO ")
                sql.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
                sql.Append("	,P.URL ")
                sql.Append("	,EV.EVENTO ")
                sql.Append(" FROM	EQUIPES P ")
                sql.Append(" LEFT OUTER JOIN EVENTOS EV ON EV.COD_EVENTO = P.COD_EVENTO ")

                Dim bWhere As Boolean

                DBEquipe.MontaFiltros(Filtro, sql, oCmd, bWhere)

                sql.Append(" ORDER BY P.NOME ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                dt = New DataTable

                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                da.Fill(dt)
                da.Dispose()

            End Using

        Catch eGen As Exception
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabACESSOSSingular")), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
            Return dt
        Else
            Throw oException
        End If

    End Function

    ''' <summary>
    ''' Counts active crews per team type name for one indicator group chosen by Status, read from
    ''' the Producao database, and returns the columns TIPO and EQUIPES.
    ''' </summary>
    Public Shared Function CarregaDTIndicador1(ByVal Status As Integer, _
                                ByVal Filtro As FiltroEquipe, _
                                Optional ByVal nMaxReg As Integer = 0, _
                                Optional ByVal Trans As Object = Nothing) As DataTable

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim bRet As Boolean = False
        Dim dt As New DataTable

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                ' Each case counts crews by the EVENTO value of their current event, with the
                ' codes written into the SQL as literals, and groups the result by type.
                Select Case Status
                    Case 1
                        'Disponiveis
                        sql.Append(" (SELECT TE.NOME AS TIPO, COUNT(*) AS EQUIPES  FROM EQUIPES EQ ")
                        ' For Status 1 and 2, the WHERE on EV.EVENTO makes this left join behave
                        ' as an inner one, so crews with no current event are not counted.
                        sql.Append(" LEFT JOIN EVENTOS EV ON EV.COD_EVENTO = EQ.COD_EVENTO ")
                        sql.Append(" INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = EQ.COD_TIPO_EQUIPE ")
                        sql.Append(String.Format(" WHERE(EV.EVENTO = {0} Or EV.EVENTO = {1} Or EV.EVENTO = {2} Or EV.EVENTO = {3} Or EV.EVENTO = {4} Or EV.EVENTO = {5}) ", _
                                                 1, 2, 3, 4, 5, 6))
                        sql.Append(String.Format(" AND EQ.SITUACAO = {0} ", 1))
                        sql.Append(" GROUP BY EQ.COD_TIPO_EQUIPE, TE.NOME) ")
                    Case 2
                        'Em Missao
                        sql.Append(" (SELECT TE.NOME AS TIPO, COUNT(*) AS EQUIPES  FROM EQUIPES EQ ")
                        sql.Append(" LEFT JOIN EVENTOS EV ON EV.COD_EVENTO = EQ.COD_EVENTO ")
                        sql.Append(" INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = EQ.COD_TIPO_EQUIPE ")
                        sql.Append(String.Format(" WHERE(EV.EVENTO = {0} Or EV.EVENTO = {1} Or EV.EVENTO = {2} Or EV.EVENTO = {3} Or EV.EVENTO = {4} Or EV.EVENTO = {5} Or EV.EVENTO = {6} Or EV.EVENTO = {7} ) ", _
                                                 7, 8, 9, 13, 14, 15, 16, 17))
                        sql.Append(String.Format(" AND EQ.SITUACAO = {0}  ", 1))
                        sql.Append(" GROUP BY EQ.COD_TIPO_EQUIPE, TE.NOME)  ")
                    Case 3
                        'Indisponíveis
                        sql.Append(" (SELECT TE.NOME AS TIPO, COUNT(*) AS EQUIPES FROM EQUIPES EQ ")
                        sql.Append(" LEFT JOIN EVENTOS EV ON EV.COD_EVENTO = EQ.COD_EVENTO ")
                        sql.Append(" INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = EQ.COD_TIPO_EQUIPE ")
                        ' Status 3 also counts crews with no current event, and counts EVENTO 9
                        ' only when SITUACAO is 2. Crews with SITUACAO 3 are excluded.
                        sql.Append(String.Format(" WHERE(EV.EVENTO = {0} Or EV.EVENTO = {1} Or EV.EVENTO = {2} Or (EV.EVENTO = {3} And EQ.SITUACAO = {4}) Or (EQ.COD_EVENTO Is NULL)) ", _
                                                 10, 11, 12, 9, 2))
                        sql.Append(String.Format(" AND EQ.SITUACAO <> {0} ", 3))
                        sql.Append(" GROUP BY EQ.COD_TIPO_EQUIPE, TE.NOME) ")
                    ' Any other Status leaves the command text empty, so Fill fails and the method
                    ' throws its wrapped load error.
                    Case Else

                End Select

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                dt = New DataTable

                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                da.Fill(dt)
                da.Dispose()

            End Using

        Catch eGen As Exception
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
            Return dt
        Else
            Throw oException
        End If

    End Function


    ''' <summary>
    ''' Loads the crew whose NOME equals the argument, on obj.CurrentDB. The Boolean result comes
    ''' back as Object.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOEquipe, _
            ByVal Nome As String, _
            Optional ByVal Trans As Object = Nothing)

        Dim bExternalTrans As Boolean = Not Trans Is Nothing
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand
                sql = New System.Text.StringBuilder

                sql.Append(DBEquipe.SqlSelect())
                ' NOME is matched exactly here, whereas the Nome filter in MontaFiltros uses LIKE.
                sql.Append("WHERE  NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()
                ' If more than one crew had this name, only the first row returned would be
                ' loaded.
                If oDR.Read Then
                    bRet = True
                    DBEquipe.CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using

        Catch eGen As Exception
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oException Is Nothing Then
            Throw oException
        Else
            Return bRet
        End If

    End Function

    ''' <summary>
    ''' Fills a list control's Items with crew codes and names from the UseDB database, ordered by
    ''' name, leaving out the codes found in oExceptionList. oList and oExceptionList are typed
    ''' Object and used late-bound, so each needs an Items collection, and each exception item's
    ''' Value must convert to an integer.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                ByVal Filtro As FiltroEquipe, _
                                        ByVal oExceptionList As Object, _
                                        Optional ByVal nMaxReg As Integer = 0, _
                                        Optional ByVal Trans As Object = Nothing, _
                                        Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim accessLocal As Boolean = False
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                sql.Append("SELECT	")

                ' A positive nMaxReg becomes TOP n right after SELECT.
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If

                sql.Append("COD_EQUIPE, NOME ")

                ' The alias P is the name MontaFiltros refers to.
                sql.Append("FROM	EQUIPES AS P ")

                DBEquipe.MontaFiltros(Filtro, sql, oCmd, bWhere)

                ' A Nothing or empty exception list adds no exclusion.
                If Not oExceptionList Is Nothing AndAlso _
                        oExceptionList.Items.Count > 0 Then
                    ' bWhere, set ByRef by MontaFiltros, tells whether this condition opens the
                    ' WHERE or extends it with AND.
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If

                    sql.Append(" COD_EQUIPE NOT IN ( ")

                    Dim sWhere As New System.Text.StringBuilder
                    Dim item As ListItem

                    For Each item In oExceptionList.Items
                        If sWhere.Length > 0 Then
                            sWhere.Append(",")
                        End If
                        ' CInt converts each Value, so only integers are written into the NOT IN
                        ' list. A non-numeric Value throws InvalidCastException, which is wrapped
                        ' below. Values 3 and 7 give COD_EQUIPE NOT IN ( 3,7 ).
                        sWhere.Append(CInt(item.Value))
                    Next

                    sql.Append(sWhere.ToString)

                    sql.Append(" ) ")

                End If

                ' ORDER BY 2 sorts by NOME, the second selected column.
                sql.Append(" ORDER BY 2 ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()

                ' Items are cleared only after the query has run, so a query failure leaves the
                ' previous items in place.
                oList.Items.Clear()

                While oDR.Read

                    ' When FullName is True, each row triggers a full Carrega on the same
                    ' database, and the item text is whatever BOEquipe.ToString returns. Otherwise
                    ' the text is the plain NOME.
                    If Not Filtro Is Nothing AndAlso Not Filtro.FullName Is Nothing AndAlso _
                        Filtro.FullName = True Then

                        Dim objBOEquipe As New BOEquipe
                        ' CurrentDB is set to UseDB so the extra load reads the same database as
                        ' the list.
                        objBOEquipe.CurrentDB = UseDB
                        objBOEquipe.Carrega(oDR.Item(0), Trans)
                        oList.Items.Add(New ListItem(objBOEquipe.ToString, oDR.Item(0)))
                    Else
                        ' Convert.ToString turns a NULL NOME into an empty string rather than
                        ' failing.
                        oList.Items.Add(New ListItem(Convert.ToString(oDR.Item(1)), oDR.Item(0)))
                    End If

                End While

                oDR.Close()
                oDR = Nothing

            End Using

        Catch eGen As Exception
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaF"), TeldeRex.ML.Valor("TabEQUIPESPlural")), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oException Is Nothing Then
        Else
            Throw oException
        End If

    End Sub


    ''' <summary>
    ''' Appends crew filter conditions for queries that alias EQUIPES as E, as
    ''' CarregaDTEquipesStatusTablet does. It covers a subset of MontaFiltros' filters with the same
    ''' WHERE/AND chaining. ExibirInativas gets its own meaning here: a direct condition rather than
    ''' part of a status group. A Nothing Filtro appends nothing.
    ''' </summary>
    Protected Shared Sub MontaFiltros2(ByVal Filtro As FiltroEquipe, _
                                     ByRef sb As System.Text.StringBuilder, _
                                     ByRef oCmd As SqlClient.SqlCommand, _
                                     ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then


            ' ExibirInativas False excludes SITUACAO 3. True appends 1=1, which keeps the
            ' WHERE/AND sequence valid without filtering anything.
            If Not Filtro.ExibirInativas Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Filtro.ExibirInativas = False Then
                    sb.Append(" (e.SITUACAO <> 3) ")
                Else
                    sb.Append(" 1=1 ")
                End If

            End If


            ' String filters are skipped when Nothing or empty, because Visual Basic compares
            ' Nothing as equal to String.Empty. LIKE filters receive the value unchanged, so the
            ' caller supplies any wildcards: Nome ABC% matches names starting with ABC, while ABC
            ' alone matches only ABC.
            If Filtro.CellPhone <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.CELLPHONE LIKE @CellPhone ")
                oCmd.Parameters.AddWithValue("@CellPhone", Filtro.CellPhone)
            End If

            If Not Filtro.CodBase Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_BASE = @CodBase ")
                oCmd.Parameters.AddWithValue("@CodBase", Filtro.CodBase.Value)
            End If

            If Not Filtro.CodBaseI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_BASE >= @CodBaseI ")
                oCmd.Parameters.AddWithValue("@CodBaseI", Filtro.CodBaseI.Value)
            End If
            If Not Filtro.CodBaseF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_BASE <= @CodBaseF ")
                oCmd.Parameters.AddWithValue("@CodBaseF", Filtro.CodBaseF.Value)
            End If

            If Not Filtro.CodCentral Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_CENTRAL = @CodCentral ")
                oCmd.Parameters.AddWithValue("@CodCentral", Filtro.CodCentral.Value)
            End If
            If Not Filtro.CodCentralI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_CENTRAL >= @CodCentralI ")
                oCmd.Parameters.AddWithValue("@CodCentralI", Filtro.CodCentralI.Value)
            End If
            If Not Filtro.CodCentralF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_CENTRAL <= @CodCentralF ")
                oCmd.Parameters.AddWithValue("@CodCentralF", Filtro.CodCentralF.Value)
            End If

            If Not Filtro.CodEquipe Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_EQUIPE = @CodEquipe ")
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If
            If Not Filtro.CodEquipeI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_EQUIPE >= @CodEquipeI ")
                oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
            End If
            If Not Filtro.CodEquipeF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_EQUIPE <= @CodEquipeF ")
                oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
            End If

            If Not Filtro.CodEvento Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_EVENTO = @CodEvento ")
                oCmd.Parameters.AddWithValue("@CodEvento", Filtro.CodEvento.Value)
            End If
            If Not Filtro.CodEventoI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_EVENTO >= @CodEventoI ")
                oCmd.Parameters.AddWithValue("@CodEventoI", Filtro.CodEventoI.Value)
            End If
            If Not Filtro.CodEventoF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_EVENTO <= @CodEventoF ")
                oCmd.Parameters.AddWithValue("@CodEventoF", Filtro.CodEventoF.Value)
            End If

            If Not Filtro.CodTipoEquipe Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_TIPO_EQUIPE = @CodTipoEquipe ")
                oCmd.Parameters.AddWithValue("@CodTipoEquipe", Filtro.CodTipoEquipe.Value)
            End If
            If Not Filtro.CodTipoEquipeI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_TIPO_EQUIPE >= @CodTipoEquipeI ")
                oCmd.Parameters.AddWithValue("@CodTipoEquipeI", Filtro.CodTipoEquipeI.Value)
            End If
            If Not Filtro.CodTipoEquipeF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_TIPO_EQUIPE <= @CodTipoEquipeF ")
                oCmd.Parameters.AddWithValue("@CodTipoEquipeF", Filtro.CodTipoEquipeF.Value)
            End If

            If Not Filtro.CodVeiculo Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_VEICULO = @CodVeiculo ")
                oCmd.Parameters.AddWithValue("@CodVeiculo", Filtro.CodVeiculo.Value)
            End If
            If Not Filtro.CodVeiculoI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_VEICULO >= @CodVeiculoI ")
                oCmd.Parameters.AddWithValue("@CodVeiculoI", Filtro.CodVeiculoI.Value)
            End If
            If Not Filtro.CodVeiculoF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_VEICULO <= @CodVeiculoF ")
                oCmd.Parameters.AddWithValue("@CodVeiculoF", Filtro.CodVeiculoF.Value)
            End If

            If Filtro.FcmRegistrationId <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.FCM_REGISTRATION_ID LIKE @FcmRegistrationId ")
                oCmd.Parameters.AddWithValue("@FcmRegistrationId", Filtro.FcmRegistrationId)
            End If

            If Filtro.GcmRegistrationId <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.GCM_REGISTRATION_ID LIKE @GcmRegistrationId ")
                oCmd.Parameters.AddWithValue("@GcmRegistrationId", Filtro.GcmRegistrationId)
            End If

            If Not Filtro.MissionID Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.MISSION_ID = @MissionID ")
                oCmd.Parameters.AddWithValue("@MissionID", Filtro.MissionID.Value)
            End If
            If Not Filtro.MissionIDI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.MISSION_ID >= @MissionIDI ")
                oCmd.Parameters.AddWithValue("@MissionIDI", Filtro.MissionIDI.Value)
            End If
            If Not Filtro.MissionIDF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.MISSION_ID <= @MissionIDF ")
                oCmd.Parameters.AddWithValue("@MissionIDF", Filtro.MissionIDF.Value)
            End If

            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

            If Not Filtro.Situacao Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.SITUACAO = @Situacao ")
                oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
            End If
            If Not Filtro.SituacaoI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.SITUACAO >= @SituacaoI ")
                oCmd.Parameters.AddWithValue("@SituacaoI", Filtro.SituacaoI.Value)
            End If
            If Not Filtro.SituacaoF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.SITUACAO <= @SituacaoF ")
                oCmd.Parameters.AddWithValue("@SituacaoF", Filtro.SituacaoF.Value)
            End If

            If Filtro.URL <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.URL LIKE @URL ")
                oCmd.Parameters.AddWithValue("@URL", Filtro.URL)
            End If

            If Not Filtro.CodRegiao Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The region is reached through the crew's base: crews whose base has COD_REGIAO
                ' equal to the parameter.
                sb.Append(" E.COD_BASE IN ( SELECT COD_BASE FROM BASES WHERE COD_REGIAO = @CodRegiao ) ")
                oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao.Value)
            End If

            If Not Filtro.Timestamp Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The timestamp is formatted into the text instead of being passed as a parameter.
                ' Rows qualify when their TSTAMP cast to INT is greater than it.
                sb.AppendFormat(" CAST(E.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

            If Filtro.CodPessoa.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Limits crews to bases in the regions linked to the given person in
                ' PESSOAS_REGIOES.
                sb.Append(" E.COD_BASE IN (SELECT COD_BASE FROM BASES WHERE COD_REGIAO IN (SELECT COD_REGIAO FROM PESSOAS_REGIOES WHERE COD_PESSOA = @CodPessoa))")
                oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
            End If

            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps crews that have a decision at any location of the given call.
                sb.Append(" E.COD_EQUIPE IN (SELECT COD_EQUIPE FROM DECISOES WHERE COD_LOCAL IN (SELECT COD_LOCAL FROM LOCAIS WHERE COD_CHAMADO = @CodChamado))")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If

            If Filtro.CodPaciente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' This patient filter reads DECISOES.COD_EQUIPE directly, whereas MontaFiltros
                ' reaches the crew through the events of the patient's decisions.
                sb.Append(" E.COD_EQUIPE IN (SELECT COD_EQUIPE FROM DECISOES WHERE COD_PACIENTE = @CodPaciente)")
                oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
            End If

            If Filtro.PlacaVeiculo <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" E.COD_VEICULO IN (SELECT COD_VEICULO FROM VEICULOS WHERE PLACA = @PlacaVeiculo)")
                oCmd.Parameters.AddWithValue("@PlacaVeiculo", Filtro.PlacaVeiculo)
            End If

            If Filtro.EquipeResponsavel.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' True keeps team types that are neither ambulatory nor support; False keeps types
                ' that are either one.
                If Filtro.EquipeResponsavel.Value = True Then
                    sb.Append(" E.COD_TIPO_EQUIPE IN (SELECT COD_TIPO_EQUIPE FROM TIPOS_EQUIPES WHERE AMBULATORIAL=0 AND APOIO=0)")
                Else
                    sb.Append(" E.COD_TIPO_EQUIPE IN (SELECT COD_TIPO_EQUIPE FROM TIPOS_EQUIPES WHERE AMBULATORIAL=1 OR APOIO=1)")
                End If
            End If

            If Filtro.UltimoEvento.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The subquery can only return @UltimoEvento itself or NULL. The condition
                ' therefore holds when the crew's current COD_EVENTO equals the parameter and that
                ' event row belongs to the crew. For crew 5 with COD_EVENTO 80 and parameter 80,
                ' event 80 must have COD_EQUIPE 5.
                sb.Append(" E.COD_EVENTO = (SELECT MAX(COD_EVENTO) FROM EVENTOS WHERE COD_EQUIPE = E.COD_EQUIPE AND COD_EVENTO=@UltimoEvento) ")
                oCmd.Parameters.AddWithValue("@UltimoEvento", Filtro.UltimoEvento.Value)
            End If

            ' A value above 1 filters by that one support service. The value 1 with a non-empty
            ' ServicosDisponiveis filters by that list instead; 4,6, for example, gives
            ' COD_SERVICO_APOIO IN (4,6). The value 1 with an empty list, or any value below 1,
            ' adds no condition.
            If Filtro.CodServicoApoio.HasValue AndAlso Filtro.CodServicoApoio.Value > 1 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_SERVICO_APOIO = @CodServicoApoio ")
                oCmd.Parameters.AddWithValue("@CodServicoApoio", Filtro.CodServicoApoio.Value)
            ElseIf Filtro.CodServicoApoio.HasValue AndAlso Filtro.CodServicoApoio.Value = 1 AndAlso Filtro.ServicosDisponiveis <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' ListaInteiros converts each comma-separated piece to an integer before it is
                ' written into the SQL text.
                sb.AppendFormat(" E.COD_SERVICO_APOIO IN ({0}) ", ListaInteiros(Filtro.ServicosDisponiveis))
            End If

            If Not Filtro.CodServicoApoioI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_SERVICO_APOIO >= @CodServicoApoioI ")
                oCmd.Parameters.AddWithValue("@CodServicoApoioI", Filtro.CodServicoApoioI.Value)
            End If
            If Not Filtro.CodServicoApoioF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.COD_SERVICO_APOIO <= @CodServicoApoioF ")
                oCmd.Parameters.AddWithValue("@CodServicoApoioF", Filtro.CodServicoApoioF.Value)
            End If

            If Filtro.GPSId <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.GPS_ID LIKE @GPS_ID ")
                oCmd.Parameters.AddWithValue("@GPS_ID", Filtro.GPSId)
            End If
            If Filtro.GPSIP <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	E.GPS_IP LIKE @GPS_IP ")
                oCmd.Parameters.AddWithValue("@GPS_IP", Filtro.GPSIP)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Appends the filter conditions of a FiltroEquipe to sb for queries that alias EQUIPES as P,
    ''' and adds the matching parameters to oCmd. The first condition opens the WHERE and sets
    ''' bWhere; each later one is joined with AND. A caller whose builder already holds a WHERE must
    ''' therefore pass bWhere True. Most values go in as parameters, but the code lists, the
    ''' enumeration codes and Timestamp are written into the text.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEquipe, _
                                     ByRef sb As System.Text.StringBuilder, _
                                     ByRef oCmd As SqlClient.SqlCommand, _
                                     ByRef bWhere As Boolean)

        '============================================================='
        '   Monta os critérios de filtragem de equipes (Cláusula WHERE)
        '============================================================='

        '========================================================
        'OBSERVAÇÃO SOBRE FILTRO DE DISPONIBILIDADE DE EQUIPES
        '========================================================
        'Um atributo de Status  - dinâmico - deve ser carregado pelo modo leitura. Este atributo, por sua vez, deve
        'ser utilizado como filtragem persistente da coleção de equipes apresentada nas consultas de status de equipes, durante os eventos de movimentação destas. 
        'Deve-se manter simples a lógica de escolha da equipe para o despacho, ou seja, a disponibilidade da equipe é verificada unicamente em função do seu Status.

        'Decisão: Manter a lógica de disponibilidade caracterizada unicamente pela verificação do status - exceto para equipes medicalizadas, 
        'que também tem de estar com pelo menos um médico esocala.

        'O status original ficará apenas como rastro de log, pois 
        'a verificação de disponibilidade das equipes sempre examina exclusivamente o Status da equipe.

        If Not Filtro Is Nothing Then

            ' As in MontaFiltros2, an empty or Nothing string skips its filter, and LIKE uses the
            ' value exactly as given.
            If Filtro.CellPhone <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CELLPHONE LIKE @CellPhone ")
                oCmd.Parameters.AddWithValue("@CellPhone", Filtro.CellPhone)
            End If

            If Not Filtro.CodBase Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BASE = @CodBase ")
                oCmd.Parameters.AddWithValue("@CodBase", Filtro.CodBase.Value)
            End If
            'Filtros mais abrangentes

            If Not Filtro.CodBairro Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append(" P.COD_BASE IN ( SELECT B.COD_BASE FROM BASES B " & _
                " INNER JOIN BAIRROS L ON L.COD_BAIRRO = B.COD_BAIRRO " & _
                " WHERE L.COD_BAIRRO = @CodBairro ) ")
                oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro.Value)
            End If

            If Not Filtro.CodCidade Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The city code is sent under the parameter name @CodMunicipio.
                sb.Append(" P.COD_BASE IN (SELECT B.COD_BASE FROM BASES B " & _
                " INNER JOIN BAIRROS L ON L.COD_BAIRRO = B.COD_BAIRRO " & _
                " INNER JOIN CIDADES C ON C.COD_CIDADE = L.COD_CIDADE " & _
                 " WHERE C.COD_CIDADE = @CodMunicipio ) ")
                oCmd.Parameters.AddWithValue("@CodMunicipio", Filtro.CodCidade.Value)
            End If

            If Not Filtro.CodEstado Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append(" P.COD_BASE IN (SELECT B.COD_BASE FROM BASES B " & _
                " INNER JOIN BAIRROS L ON L.COD_BAIRRO = B.COD_BAIRRO " & _
                " INNER JOIN CIDADES C ON C.COD_CIDADE = L.COD_CIDADE " & _
                " INNER JOIN ESTADOS E ON E.COD_ESTADO = C.COD_ESTADO " & _
                " WHERE E.COD_ESTADO = @CodEstado ) ")
                oCmd.Parameters.AddWithValue("@CodEstado", Filtro.CodEstado.Value)
            End If

            If Not Filtro.CodPais Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append(" P.COD_BASE IN (SELECT B.COD_BASE FROM BASES B " & _
                " INNER JOIN BAIRROS L ON L.COD_BAIRRO = B.COD_BAIRRO " & _
                " INNER JOIN CIDADES C ON C.COD_CIDADE = L.COD_CIDADE " & _
                " INNER JOIN ESTADOS E ON E.COD_ESTADO = C.COD_ESTADO " & _
                " INNER JOIN PAISES I ON I.COD_PAIS = E.COD_PAIS " & _
                " WHERE I.COD_PAIS = @CodPais ) ")
                oCmd.Parameters.AddWithValue("@CodPais", Filtro.CodPais.Value)
            End If

            If Not Filtro.CodBaseI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BASE >= @CodBaseI ")
                oCmd.Parameters.AddWithValue("@CodBaseI", Filtro.CodBaseI.Value)
            End If
            If Not Filtro.CodBaseF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BASE <= @CodBaseF ")
                oCmd.Parameters.AddWithValue("@CodBaseF", Filtro.CodBaseF.Value)
            End If

            If Not Filtro.CodCentral Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL = @CodCentral ")
                oCmd.Parameters.AddWithValue("@CodCentral", Filtro.CodCentral.Value)
            End If
            If Not Filtro.CodCentralI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL >= @CodCentralI ")
                oCmd.Parameters.AddWithValue("@CodCentralI", Filtro.CodCentralI.Value)
            End If
            If Not Filtro.CodCentralF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL <= @CodCentralF ")
                oCmd.Parameters.AddWithValue("@CodCentralF", Filtro.CodCentralF.Value)
            End If

            If Not Filtro.CodEquipe Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE = @CodEquipe ")
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If
            If Not Filtro.CodEquipeI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE >= @CodEquipeI ")
                oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
            End If
            If Not Filtro.CodEquipeF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE <= @CodEquipeF ")
                oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
            End If

            If Not Filtro.CodEvento Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EVENTO = @CodEvento ")
                oCmd.Parameters.AddWithValue("@CodEvento", Filtro.CodEvento.Value)
            End If
            If Not Filtro.CodEventoI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EVENTO >= @CodEventoI ")
                oCmd.Parameters.AddWithValue("@CodEventoI", Filtro.CodEventoI.Value)
            End If
            If Not Filtro.CodEventoF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EVENTO <= @CodEventoF ")
                oCmd.Parameters.AddWithValue("@CodEventoF", Filtro.CodEventoF.Value)
            End If

            If Not Filtro.CodTipoEquipe Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TIPO_EQUIPE = @CodTipoEquipe ")
                oCmd.Parameters.AddWithValue("@CodTipoEquipe", Filtro.CodTipoEquipe.Value)
            End If
            If Not Filtro.CodTipoEquipeI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TIPO_EQUIPE >= @CodTipoEquipeI ")
                oCmd.Parameters.AddWithValue("@CodTipoEquipeI", Filtro.CodTipoEquipeI.Value)
            End If
            If Not Filtro.CodTipoEquipeF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TIPO_EQUIPE <= @CodTipoEquipeF ")
                oCmd.Parameters.AddWithValue("@CodTipoEquipeF", Filtro.CodTipoEquipeF.Value)
            End If

            If Not Filtro.CodVeiculo Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_VEICULO = @CodVeiculo ")
                oCmd.Parameters.AddWithValue("@CodVeiculo", Filtro.CodVeiculo.Value)
            End If
            If Not Filtro.CodVeiculoI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_VEICULO >= @CodVeiculoI ")
                oCmd.Parameters.AddWithValue("@CodVeiculoI", Filtro.CodVeiculoI.Value)
            End If
            If Not Filtro.CodVeiculoF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_VEICULO <= @CodVeiculoF ")
                oCmd.Parameters.AddWithValue("@CodVeiculoF", Filtro.CodVeiculoF.Value)
            End If

            ' COD_EVENTO_SELECAO is filtered the same way as COD_EVENTO, with exact, lower-bound
            ' and upper-bound forms.
            If Not Filtro.CodEventoSelecao Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EVENTO_SELECAO = @CodEventoSelecao ")
                oCmd.Parameters.AddWithValue("@CodEventoSelecao", Filtro.CodEventoSelecao.Value)
            End If
            If Not Filtro.CodEventoSelecaoI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EVENTO_SELECAO >= @CodEventoSelecaoI ")
                oCmd.Parameters.AddWithValue("@CodEventoSelecaoI", Filtro.CodEventoSelecaoI.Value)
            End If
            If Not Filtro.CodEventoSelecaoF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EVENTO_SELECAO <= @CodEventoSelecaoF ")
                oCmd.Parameters.AddWithValue("@CodEventoSelecaoF", Filtro.CodEventoSelecaoF.Value)
            End If

            If Filtro.FcmRegistrationId <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.FCM_REGISTRATION_ID LIKE @FcmRegistrationId ")
                oCmd.Parameters.AddWithValue("@FcmRegistrationId", Filtro.FcmRegistrationId)
            End If

            If Filtro.GcmRegistrationId <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.GCM_REGISTRATION_ID LIKE @GcmRegistrationId ")
                oCmd.Parameters.AddWithValue("@GcmRegistrationId", Filtro.GcmRegistrationId)
            End If

            If Not Filtro.MissionID Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MISSION_ID = @MissionID ")
                oCmd.Parameters.AddWithValue("@MissionID", Filtro.MissionID.Value)
            End If
            If Not Filtro.MissionIDI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MISSION_ID >= @MissionIDI ")
                oCmd.Parameters.AddWithValue("@MissionIDI", Filtro.MissionIDI.Value)
            End If
            If Not Filtro.MissionIDF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.MISSION_ID <= @MissionIDF ")
                oCmd.Parameters.AddWithValue("@MissionIDF", Filtro.MissionIDF.Value)
            End If

            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

            If Not Filtro.Situacao Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SITUACAO = @Situacao ")
                oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
            End If
            If Not Filtro.SituacaoI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SITUACAO >= @SituacaoI ")
                oCmd.Parameters.AddWithValue("@SituacaoI", Filtro.SituacaoI.Value)
            End If
            If Not Filtro.SituacaoF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SITUACAO <= @SituacaoF ")
                oCmd.Parameters.AddWithValue("@SituacaoF", Filtro.SituacaoF.Value)
            End If

            If Filtro.URL <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.URL LIKE @URL ")
                oCmd.Parameters.AddWithValue("@URL", Filtro.URL)
            End If

            If Filtro.DescricaoEvento <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DESCRICAO_EVENTO LIKE @DescricaoEvento ")
                oCmd.Parameters.AddWithValue("@DescricaoEvento", Filtro.DescricaoEvento)
            End If

            If Not Filtro.CodRegiao Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Filters by the base's own COD_REGIAO. ListaCodRegiao further below instead
                ' matches regions through REGIOES_LOCAIS and the base's neighborhood.
                sb.Append(" P.COD_BASE IN ( SELECT COD_BASE FROM BASES WHERE COD_REGIAO = @CodRegiao ) ")
                oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao.Value)
            End If

            If Not Filtro.Timestamp Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Written into the text as in MontaFiltros2: rows whose TSTAMP cast to INT exceeds
                ' the value.
                sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

            If Filtro.CodPessoa.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_BASE IN (SELECT COD_BASE FROM BASES WHERE COD_REGIAO IN (SELECT COD_REGIAO FROM PESSOAS_REGIOES WHERE COD_PESSOA = @CodPessoa)) ")
                oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
            End If

            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_EQUIPE IN (SELECT COD_EQUIPE FROM DECISOES WHERE COD_LOCAL IN (SELECT COD_LOCAL FROM LOCAIS WHERE COD_CHAMADO = @CodChamado)) ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If

            If Filtro.CodPaciente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Keeps crews that have any event tied to a decision for this patient; DISTINCT
                ' removes repeats within the subquery.
                sb.Append(" P.COD_EQUIPE IN (SELECT	DISTINCT E.COD_EQUIPE FROM	DECISOES D INNER JOIN EVENTOS E	ON D.COD_DECISAO = E.COD_DECISAO WHERE	D.COD_PACIENTE = @CodPaciente) ")
                oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
            End If

            If Filtro.PlacaVeiculo <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_VEICULO IN (SELECT COD_VEICULO FROM VEICULOS WHERE PLACA = @PlacaVeiculo) ")
                oCmd.Parameters.AddWithValue("@PlacaVeiculo", Filtro.PlacaVeiculo)
            End If

            If Filtro.EquipeResponsavel.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Filtro.EquipeResponsavel.Value = True Then
                    sb.Append(" P.COD_TIPO_EQUIPE IN (SELECT COD_TIPO_EQUIPE FROM TIPOS_EQUIPES WHERE AMBULATORIAL=0 AND APOIO=0) ")
                Else
                    sb.Append(" P.COD_TIPO_EQUIPE IN (SELECT COD_TIPO_EQUIPE FROM TIPOS_EQUIPES WHERE AMBULATORIAL=1 OR APOIO=1) ")
                End If
            End If

            If Filtro.EmQualquerMissao.HasValue Then
                'Ultimo evento da equipe é diferente de inicio de tarefa(7) 
                'ou se fim da tarefa(9), a situação da equipe é diferente do disponível (2)
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' True keeps crews whose current event is in the mission set below; False inserts
                ' NOT and keeps the others. The set holds events that have a decision and are
                ' neither Retornando nor Ocorrencia with the Operacional crew situation. A crew
                ' with NULL COD_EVENTO fails the True form. It also fails the False form whenever
                ' the set is not empty, because in SQL, NULL NOT IN a non-empty list is never
                ' true.
                sb.Append(" P.COD_EVENTO ")
                If Filtro.EmQualquerMissao.Value = False Then
                    sb.Append(" NOT ")
                End If
                ' The event and situation codes come from the eEventos and eSituacaoEquipe
                ' enumerations, so changing those enumerations changes this SQL.
                sb.AppendFormat(" IN (SELECT COD_EVENTO FROM EVENTOS WHERE ( EVENTO <> {0} AND ( EVENTO <> {1} OR SITUACAO_EQUIPE <> {2})) AND COD_DECISAO IS NOT NULL) ", _
                                CInt(SAPHPBO.Enumeradores.eEventos.Retornando).ToString, _
                                CInt(SAPHPBO.Enumeradores.eEventos.Ocorrencia).ToString, _
                                CInt(eSituacaoEquipe.Operacional).ToString)

            End If

            If Filtro.EmMissaoChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Same mission test as EmQualquerMissao, narrowed to decisions for patients of the
                ' given call. The flag's value is used as the call code, and there is no NOT form.
                sb.AppendFormat(" P.COD_EVENTO IN (SELECT COD_EVENTO FROM EVENTOS WHERE ( EVENTO <> {0} AND ( EVENTO <> {1} OR SITUACAO_EQUIPE <> {2})) AND COD_DECISAO IN (  ", _
               CInt(SAPHPBO.Enumeradores.eEventos.Retornando).ToString, _
               CInt(SAPHPBO.Enumeradores.eEventos.Ocorrencia).ToString, _
               CInt(eSituacaoEquipe.Operacional).ToString)

                sb.Append(" SELECT COD_DECISAO FROM DECISOES WHERE COD_PACIENTE IN  (SELECT COD_PACIENTE FROM PACIENTES WHERE COD_CHAMADO = @EmMissaoChamado))) ")

                oCmd.Parameters.AddWithValue("@EmMissaoChamado", Filtro.EmMissaoChamado.Value)

            End If

            If Filtro.EmMissaoPaciente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.AppendFormat(" P.COD_EVENTO IN (SELECT COD_EVENTO FROM EVENTOS WHERE ( EVENTO <> {0} AND ( EVENTO <> {1} OR SITUACAO_EQUIPE <> {2})) AND COD_DECISAO IN (  ", _
               CInt(SAPHPBO.Enumeradores.eEventos.Retornando).ToString, _
               CInt(SAPHPBO.Enumeradores.eEventos.Ocorrencia).ToString, _
               CInt(eSituacaoEquipe.Operacional).ToString)

                ' Same mission test, narrowed to decisions for a single patient code.
                sb.Append(" SELECT COD_DECISAO FROM DECISOES WHERE COD_PACIENTE = @EmMissaoPaciente)) ")

                oCmd.Parameters.AddWithValue("@EmMissaoPaciente", Filtro.EmMissaoPaciente.Value)

            End If


            If Filtro.EmMissaoPacienteMesmoSeDisponivel.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Keeps crews that have a decision for the patient with no closing event after it.
                ' For each decision D of the crew and patient, the NOT EXISTS looks for a
                ' Retornando event, or an Ocorrencia event with the Operacional situation, on any
                ' decision of the same crew and patient made at or after D's DATAHORA. The crew's
                ' current event is not consulted, so a crew counts for as long as such a decision
                ' stays open.
                sb.AppendLine("P.COD_EQUIPE IN (")
                sb.AppendLine(" SELECT COD_EQUIPE ")
                sb.AppendLine(" FROM  DECISOES D")
                sb.AppendLine(" WHERE D.COD_EQUIPE = P.COD_EQUIPE ")
                sb.AppendLine(" AND NOT EXISTS ( ")
                sb.AppendLine("     SELECT  1 FROM EVENTOS E ")
                sb.AppendLine("     WHERE   E.COD_DECISAO IN ( ")
                sb.AppendLine("		    SELECT X.COD_DECISAO ")
                sb.AppendLine(" 		FROM DECISOES X ")
                sb.AppendLine(" 		WHERE X.COD_PACIENTE = D.COD_PACIENTE ")
                sb.AppendLine(" 		AND X.COD_EQUIPE = D.COD_EQUIPE")
                sb.AppendLine(" 		AND	X.DATAHORA >= D.DATAHORA) ")
                ' The codes come from the enumerations, as in EmQualquerMissao.
                sb.AppendLine(String.Format("                 AND ( E.EVENTO = {0} Or ( E.EVENTO = {1} AND E.SITUACAO_EQUIPE = {2}))) ", _
               CInt(SAPHPBO.Enumeradores.eEventos.Retornando), _
               CInt(SAPHPBO.Enumeradores.eEventos.Ocorrencia), _
               CInt(eSituacaoEquipe.Operacional)))
                sb.AppendLine("     AND D.COD_PACIENTE = @EmMissaoPacienteMesmoSeDisponivel )")

                oCmd.Parameters.AddWithValue("@EmMissaoPacienteMesmoSeDisponivel", Filtro.EmMissaoPacienteMesmoSeDisponivel.Value)

            End If


            If Filtro.UltimoEvento.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' As in MontaFiltros2, true only when the crew's current event is the given one
                ' and that event belongs to the crew.
                sb.Append(" P.COD_EVENTO = (SELECT MAX(COD_EVENTO) FROM EVENTOS WHERE COD_EQUIPE = P.COD_EQUIPE AND COD_EVENTO=@UltimoEvento) ")
                oCmd.Parameters.AddWithValue("@UltimoEvento", Filtro.UltimoEvento.Value)
            End If

            If Filtro.CodServicoApoio.HasValue AndAlso Filtro.CodServicoApoio.Value > 1 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SERVICO_APOIO = @CodServicoApoio ")
                oCmd.Parameters.AddWithValue("@CodServicoApoio", Filtro.CodServicoApoio.Value)
            ElseIf Filtro.CodServicoApoio.HasValue AndAlso Filtro.CodServicoApoio.Value = 1 AndAlso Filtro.ServicosDisponiveis <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Same ServicosDisponiveis rule as in MontaFiltros2, here on alias P.
                sb.AppendFormat(" P.COD_SERVICO_APOIO IN ({0}) ", ListaInteiros(Filtro.ServicosDisponiveis))
            End If

            If Not Filtro.CodServicoApoioI Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SERVICO_APOIO >= @CodServicoApoioI ")
                oCmd.Parameters.AddWithValue("@CodServicoApoioI", Filtro.CodServicoApoioI.Value)
            End If
            If Not Filtro.CodServicoApoioF Is Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SERVICO_APOIO <= @CodServicoApoioF ")
                oCmd.Parameters.AddWithValue("@CodServicoApoioF", Filtro.CodServicoApoioF.Value)
            End If

            If Filtro.GPSId <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.GPS_ID LIKE @GPS_ID ")
                oCmd.Parameters.AddWithValue("@GPS_ID", Filtro.GPSId)
            End If
            If Filtro.GPSIP <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.GPS_IP LIKE @GPS_IP ")
                oCmd.Parameters.AddWithValue("@GPS_IP", Filtro.GPSIP)
            End If

            If Not String.IsNullOrEmpty(Filtro.Cnes) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CNES LIKE @CNES ")
                ' CNES is compared with LIKE, so any wildcards in Filtro.Cnes take effect.
                oCmd.Parameters.AddWithValue("@CNES", Filtro.Cnes)
            End If

            If Filtro.SaphMovelSistema.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.SAPHMOVEL_SISTEMA = @SaphMovelSistema ")
                oCmd.Parameters.AddWithValue("@SaphMovelSistema", Filtro.SaphMovelSistema.Value)

            End If

            If Not String.IsNullOrEmpty(Filtro.ListaCodEquipe) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' A list containing a comma becomes IN, and a single value becomes =. Both go
                ' through ListaInteiros: 12,15 gives p.COD_EQUIPE IN (12,15), and 12 gives
                ' p.COD_EQUIPE = 12. A non-numeric piece makes CInt throw.
                If Filtro.ListaCodEquipe.Contains(",") Then
                    sb.AppendFormat(" p.COD_EQUIPE IN ({0}) ", ListaInteiros(Filtro.ListaCodEquipe))
                Else
                    sb.AppendFormat(" p.COD_EQUIPE = {0} ", ListaInteiros(Filtro.ListaCodEquipe))
                End If

            End If

            If Not String.IsNullOrEmpty(Filtro.ListaCodTipoServico) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Same rule applied to support service codes, filtering COD_SERVICO_APOIO.
                If Filtro.ListaCodTipoServico.Contains(",") Then
                    sb.AppendFormat(" p.COD_SERVICO_APOIO IN ({0}) ", ListaInteiros(Filtro.ListaCodTipoServico))
                Else
                    sb.AppendFormat(" p.COD_SERVICO_APOIO = {0} ", ListaInteiros(Filtro.ListaCodTipoServico))
                End If

            End If

            If Not String.IsNullOrEmpty(Filtro.ListaCodTipoEquipe) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Same rule applied to team type codes.
                If Filtro.ListaCodTipoEquipe.Contains(",") Then
                    sb.AppendFormat(" p.COD_TIPO_EQUIPE IN ({0}) ", ListaInteiros(Filtro.ListaCodTipoEquipe))
                Else
                    sb.AppendFormat(" p.COD_TIPO_EQUIPE = {0} ", ListaInteiros(Filtro.ListaCodTipoEquipe))
                End If

            End If


            ' The four type flags are ORed together in their own builder, and that group is then
            ' ANDed with the other conditions. When no flag is set, types are not restricted.
            Dim sb2 As New System.Text.StringBuilder

            If Not Filtro.ExibirTipoMedicalizadasCHK1 Is Nothing AndAlso CBool(Filtro.ExibirTipoMedicalizadasCHK1) Then
                sb2.Append(" OR (P.COD_EQUIPE IN (SELECT COD_EQUIPE FROM EQUIPES E INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE WHERE TE.MEDICALIZADA = 1) )")
            End If

            If Not Filtro.ExibirTipoBasicasCHK4 Is Nothing AndAlso CBool(Filtro.ExibirTipoBasicasCHK4) Then
                ' Basic types are those that are neither medicalized, nor support, nor ambulatory.
                sb2.Append(" OR (P.COD_EQUIPE IN (SELECT COD_EQUIPE FROM EQUIPES E INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE WHERE TE.MEDICALIZADA = 0 AND TE.APOIO = 0 AND TE.AMBULATORIAL = 0) )")
            End If

            If Not Filtro.ExibirTipoApoioCHK3 Is Nothing AndAlso CBool(Filtro.ExibirTipoApoioCHK3) Then
                sb2.Append(" OR (P.COD_EQUIPE IN (SELECT COD_EQUIPE FROM EQUIPES E INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE WHERE TE.APOIO = 1) )")
            End If

            If Not Filtro.ExibirTipoAmbulatoriaisCHK2 Is Nothing AndAlso CBool(Filtro.ExibirTipoAmbulatoriaisCHK2) Then
                sb2.Append(" OR (P.COD_EQUIPE IN (SELECT COD_EQUIPE FROM EQUIPES E INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE WHERE TE.AMBULATORIAL = 1) )")
            End If

            If sb2.Length > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Each part starts with a space and OR, and Substring(3) removes those first three
                ' characters. With two flags set, the result is ( first test OR second test ).
                sb.AppendFormat(" ( {0} ) ", sb2.ToString.Substring(3))

            End If

            ' The status flags form a second ORed group, also ANDed with the rest; together they
            ' decide which status groups are shown.
            Dim sb3 As New System.Text.StringBuilder

            If Not Filtro.ExibirDisponiveis Is Nothing AndAlso CBool(Filtro.ExibirDisponiveis) Then
                ' Available crews. When SITUACAO is 1 and the crew's current event has no
                ' decision, the MAX runs over all the crew's events, so the current event must be
                ' its newest one. Otherwise the MAX runs only over events with EVENTO 7, so the
                ' current event must be the crew's latest EVENTO 7 event. The next line adds crews
                ' with SITUACAO 1 and no event at all.
                sb3.Append(" OR (P.COD_EVENTO = (SELECT MAX(EV.COD_EVENTO) FROM EVENTOS EV WHERE P.COD_EQUIPE = EV.COD_EQUIPE AND ( (P.SITUACAO = 1 AND (SELECT COD_DECISAO FROM EVENTOS WHERE COD_EVENTO = P.COD_EVENTO) IS NULL) OR EV.EVENTO = 7)   )) ")
                sb3.Append(" OR (P.SITUACAO = 1 AND P.COD_EVENTO IS NULL) ")
            End If

            If Not Filtro.ExibirEmMissao Is Nothing AndAlso CBool(Filtro.ExibirEmMissao) Then
                ' Crews in mission: the current event must be the crew's newest event that has a
                ' decision and an EVENTO other than 7, and the crew's SITUACAO must not be 2.
                sb3.Append(" OR (P.COD_EVENTO = (SELECT MAX(EV.COD_EVENTO) FROM EVENTOS EV WHERE P.COD_EQUIPE = EV.COD_EQUIPE AND EV.EVENTO <> 7 AND P.SITUACAO <> 2 AND EV.COD_DECISAO IS NOT NULL)) ")
            End If

            If Not Filtro.ExibirEmFA Is Nothing AndAlso CBool(Filtro.ExibirEmFA) Then
                sb3.Append(" OR (P.SITUACAO = 2) ")
            End If

            ' Here ExibirInativas adds SITUACAO 3 crews as one more shown group, whereas
            ' MontaFiltros2 uses the same flag to exclude or allow them.
            If Not Filtro.ExibirInativas Is Nothing AndAlso CBool(Filtro.ExibirInativas) Then
                sb3.Append(" OR (P.SITUACAO = 3) ")
            End If

            If sb3.Length > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The leading OR is trimmed the same way as in the type group.
                sb.AppendFormat(" ( {0} ) ", sb3.ToString.Substring(3))
            End If

            If Not Filtro.ListaMotivos Is Nothing AndAlso Filtro.ListaMotivos.Count > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Keeps crews whose current event belongs to a decision, patient and call with a
                ' MOTIVO in the list. Crews whose current event has no decision are left out.
                sb.AppendLine(" P.COD_EVENTO IN (")
                sb.AppendLine("	SELECT E.COD_EVENTO FROM EVENTOS E ")
                sb.AppendLine("		INNER JOIN DECISOES D ON E.COD_DECISAO = D.COD_DECISAO ")
                sb.AppendLine("		INNER JOIN PACIENTES PA ON D.COD_PACIENTE = PA.COD_PACIENTE ")
                sb.AppendLine("		INNER JOIN CHAMADOS C ON PA.COD_CHAMADO = C.COD_CHAMADO")
                sb.AppendLine("	WHERE E.COD_EVENTO = P.COD_EVENTO ")
                sb.AppendLine("	AND C.MOTIVO ")

                ' One motive uses =, several use IN. The values are written into the text through
                ' CStr and String.Join.
                If Filtro.ListaMotivos.Count = 1 Then
                    sb.AppendFormat(" = {0} ", CStr(Filtro.ListaMotivos(0)))
                Else
                    sb.AppendFormat(" IN ({0}) ", String.Join(",", Filtro.ListaMotivos))
                End If

                sb.Append(") ")
            End If

            If Filtro.Terceirizada.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' True keeps crews that have a row in EQUIPES_TERCEIRIZADAS; False keeps those
                ' without one.
                If Not Filtro.Terceirizada Then
                    sb.Append(" NOT ")
                End If

                sb.Append(" EXISTS ( SELECT 1 FROM EQUIPES_TERCEIRIZADAS ET WHERE ET.COD_EQUIPE = P.COD_EQUIPE ) ")
            End If

            If Not Filtro.ListaCodRegiao Is Nothing AndAlso Filtro.ListaCodRegiao.Count > 0 Then

                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Regions are matched through REGIOES_LOCAIS on the base's COD_BAIRRO, so a base
                ' counts for every region that lists its neighborhood.
                sb.Append(" P.COD_EQUIPE IN ( ")
                sb.Append("	SELECT COD_EQUIPE FROM EQUIPES E1")
                sb.Append("		INNER JOIN BASES B1 ON	E1.COD_BASE = B1.COD_BASE")
                sb.Append("		INNER JOIN REGIOES_LOCAIS R1 ON B1.COD_BAIRRO = R1.COD_BAIRRO ")
                sb.Append("	WHERE R1.COD_REGIAO IN (")

                For Each i As Integer In Filtro.ListaCodRegiao
                    ' Each code is followed by a comma and a space, and the last two characters
                    ' are removed afterwards. Regions 3 and 8 give IN ( 3,  8 )). The Count check
                    ' guarantees at least one code, so there is always a trailing separator to
                    ' remove.
                    sb.AppendFormat(" {0}, ", i.ToString)
                Next

                sb.Remove(sb.Length - 2, 2)
                sb.Append(" )) ")
            End If

            If Not Filtro.ListaCodCidade Is Nothing AndAlso Filtro.ListaCodCidade.Count > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append(" P.COD_EQUIPE IN ( ")
                sb.Append("	SELECT COD_EQUIPE FROM EQUIPES E1")
                sb.Append("		INNER JOIN BASES B1 ON	E1.COD_BASE = B1.COD_BASE")
                sb.Append("		INNER JOIN BAIRROS B2 ON B1.COD_BAIRRO = B2.COD_BAIRRO ")
                ' Cities are matched through the base's neighborhood in BAIRROS; the list is built
                ' the same way as the region list.
                sb.Append("	WHERE B2.COD_CIDADE IN (")

                For Each i As Integer In Filtro.ListaCodCidade
                    sb.AppendFormat(" {0}, ", i.ToString)
                Next

                sb.Remove(sb.Length - 2, 2)
                sb.Append(" )) ")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Normalizes a comma-separated list of integers for direct use in SQL text: each piece is
    ''' split on commas, converted with CInt and joined back. 3,07,12 gives 3,7,12. A non-numeric
    ''' piece, or an empty one as in 3,,4, makes CInt throw InvalidCastException, so only integer
    ''' text reaches the SQL.
    ''' </summary>
    Private Shared Function ListaInteiros(ByVal Lista As String) As String

        Dim aItens As New List(Of String)

        For Each sItem As String In Lista.Split(","c)
            aItens.Add(CInt(sItem).ToString)
        Next

        Return String.Join(",", aItens)

    End Function

    ''' <summary>
    ''' Returns the base SELECT over EQUIPES aliased P, listing every column CarregaDR reads, with
    ''' TSTAMP cast to INT. The text ends with a space, so callers can append WHERE or filters
    ''' directly. READPAST is added only when the caller passes an object whose _IsRunning is set;
    ''' every call in this class passes none.
    ''' </summary>
    Protected Shared Function SqlSelect(Optional ByRef obj As BOEquipe = Nothing) As String

        Dim sql As New System.Text.StringBuilder

        sql.Append("SELECT	CELLPHONE ")
        sql.Append("	,COD_BASE ")
        sql.Append("	,COD_CENTRAL ")
        sql.Append("	,COD_EQUIPE ")
        sql.Append("	,COD_EVENTO ")
        sql.Append("	,COD_EVENTO_URGENCIA ")
        sql.Append("	,COD_TIPO_EQUIPE ")
        sql.Append("	,COD_VEICULO ")
        sql.Append("	,COD_EVENTO_SELECAO ")
        sql.Append("	,FCM_REGISTRATION_ID ")
        sql.Append("	,GCM_REGISTRATION_ID ")
        sql.Append("	,MISSION_ID ")
        sql.Append("	,NOME ")
        sql.Append("	,SITUACAO ")
        sql.Append("	,DESCRICAO_EVENTO ")
        sql.Append("	,COD_SERVICO_APOIO ")
        ' This INT form is what CarregaDR stores in _Tstamp and what Salva compares when it checks
        ' for concurrent changes.
        sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sql.Append("	,URL ")
        sql.Append("	,GPS_ID ")
        sql.Append("	,GPS_IP ")
        sql.Append("	,CNES ")
        sql.Append("	,SAPHMOVEL_SISTEMA ")
        sql.Append("FROM	EQUIPES P ")
        If Not obj Is Nothing AndAlso obj._IsRunning Then
            sql.Append("WITH(READPAST) ")
        End If

        Return sql.ToString

    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields, reading each column by name. The query
    ''' must return every column used here, or the reader throws IndexOutOfRangeException. NULL text
    ''' columns become String.Empty and NULL numeric columns become Nothing, except
    ''' DESCRICAO_EVENTO, which becomes Nothing.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As System.Data.SqlClient.SqlDataReader, ByRef obj As BOEquipe)

        If Not oDR.Item("CELLPHONE") Is System.DBNull.Value Then
            obj._CellPhone = oDR.Item("CELLPHONE")
        Else
            obj._CellPhone = String.Empty
        End If

        If Not oDR.Item("COD_BASE") Is System.DBNull.Value Then
            obj._CodBase = oDR.Item("COD_BASE")
        Else
            obj._CodBase = Nothing
        End If

        If Not oDR.Item("COD_CENTRAL") Is System.DBNull.Value Then
            obj._CodCentral = oDR.Item("COD_CENTRAL")
        Else
            obj._CodCentral = Nothing
        End If

        If Not oDR.Item("COD_EQUIPE") Is System.DBNull.Value Then
            obj._CodEquipe = oDR.Item("COD_EQUIPE")
        Else
            obj._CodEquipe = Nothing
        End If

        If Not oDR.Item("COD_EVENTO") Is System.DBNull.Value Then
            obj._CodEvento = oDR.Item("COD_EVENTO")
        Else
            obj._CodEvento = Nothing
        End If

        If Not oDR.Item("COD_EVENTO_SELECAO") Is System.DBNull.Value Then
            obj._CodEventoSelecao = oDR.Item("COD_EVENTO_SELECAO")
        Else
            obj._CodEventoSelecao = Nothing
        End If

        If Not oDR.Item("COD_EVENTO_URGENCIA") Is System.DBNull.Value Then
            obj._CodEventoUrgencia = oDR.Item("COD_EVENTO_URGENCIA")
        Else
            obj._CodEventoUrgencia = Nothing
        End If

        If Not oDR.Item("COD_TIPO_EQUIPE") Is System.DBNull.Value Then
            obj._CodTipoEquipe = oDR.Item("COD_TIPO_EQUIPE")
        Else
            obj._CodTipoEquipe = Nothing
        End If

        If Not oDR.Item("COD_VEICULO") Is System.DBNull.Value Then
            obj._CodVeiculo = oDR.Item("COD_VEICULO")
        Else
            obj._CodVeiculo = Nothing
        End If

        If Not oDR.Item("GCM_REGISTRATION_ID") Is System.DBNull.Value Then
            obj._GcmRegistrationId = oDR.Item("GCM_REGISTRATION_ID")
        Else
            obj._GcmRegistrationId = String.Empty
        End If

        If Not oDR.Item("FCM_REGISTRATION_ID") Is System.DBNull.Value Then
            obj._FcmRegistrationId = oDR.Item("FCM_REGISTRATION_ID")
        Else
            obj._FcmRegistrationId = String.Empty
        End If

        If Not oDR.Item("MISSION_ID") Is System.DBNull.Value Then
            obj._MissionID = oDR.Item("MISSION_ID")
        Else
            obj._MissionID = Nothing
        End If

        If Not oDR.Item("NOME") Is System.DBNull.Value Then
            obj._Nome = oDR.Item("NOME")
        Else
            obj._Nome = String.Empty
        End If

        If Not oDR.Item("SITUACAO") Is System.DBNull.Value Then
            obj._Situacao = oDR.Item("SITUACAO")
        Else
            obj._Situacao = Nothing
        End If

        If Not oDR.Item("TSTAMP") Is System.DBNull.Value Then
            obj._Tstamp = oDR.Item("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

        If Not oDR.Item("URL") Is System.DBNull.Value Then
            obj._URL = oDR.Item("URL")
        Else
            obj._URL = String.Empty
        End If

        If Not oDR.Item("COD_SERVICO_APOIO") Is System.DBNull.Value Then
            obj._CodServicoApoio = oDR.Item("COD_SERVICO_APOIO")
        Else
            obj._CodServicoApoio = Nothing
        End If

        If Not oDR.Item("GPS_ID") Is System.DBNull.Value Then
            ' GPSIdAnt records the GPS id as it was loaded, next to the editable value.
            obj._GPSId = oDR.Item("GPS_ID")
            obj.GPSIdAnt = obj._GPSId
        Else
            obj._GPSId = String.Empty
            obj.GPSIdAnt = String.Empty
        End If

        If Not oDR.Item("GPS_IP") Is System.DBNull.Value Then
            obj._GPSIP = oDR.Item("GPS_IP")
        Else
            obj._GPSIP = String.Empty
        End If

        If Not oDR.Item("CNES") Is System.DBNull.Value Then
            obj._Cnes = oDR.Item("CNES")
        Else
            obj._Cnes = String.Empty
        End If

        If Not oDR.Item("DESCRICAO_EVENTO") Is System.DBNull.Value Then
            obj._DescricaoEvento = oDR.Item("DESCRICAO_EVENTO")
        Else
            ' Nothing here is still saved as NULL, because ParametrosSqlCommand's comparison with
            ' String.Empty treats Nothing as empty.
            obj._DescricaoEvento = Nothing
        End If

        If Not oDR.Item("SAPHMOVEL_SISTEMA") Is System.DBNull.Value Then
            obj._SaphMovelSistema = oDR.Item("SAPHMOVEL_SISTEMA")
        Else
            obj._SaphMovelSistema = Nothing
        End If


    End Sub

    ''' <summary>
    ''' Inserts obj when _CodEquipe is Nothing and updates it otherwise. One transaction also covers
    ''' the optional history copy, the optional crew-vehicle record and the GPS id history. Updates
    ''' are guarded by TSTAMP, and after the write the new code and stamp are read back into obj.
    ''' Any failure rolls back a transaction this method opened and is thrown as an
    ''' ApplicationException; on success Cache is cleared.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEquipe, _
                        ByVal oLog As BOLogInfo, _
                        Optional ByVal Trans As Object = Nothing)

        Dim bExternalTrans As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim bNovo As Boolean
        ' Carries only the code and GPS id to GPSIDEquipeSalva at the end. For updates it gets the
        ' code before the write; for inserts it gets the code once @@IDENTITY has been read.
        Dim objGPSID As New BOEquipe

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try

            ' Without a caller's transaction, one is begun here, so the main write, the history
            ' copy and the related records commit or roll back together.
            If Not bExternalTrans Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                ' SQL Server requires XACT_ABORT ON for data changes made through a linked server
                ' inside a transaction. It is set only when the history copy will go through the
                ' linked server, and never on a database whose name contains DW.
                If obj.SalvarHistorico AndAlso DBControl.BaseHistoricaDisponivel AndAlso DBControl.UtilizarLinkServer AndAlso Not oConn.Database.ToUpper.Contains("DW") Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                sql = New System.Text.StringBuilder
                With oCmd

                    objGPSID._GPSId = obj._GPSId

                    ' A Nothing code marks a new crew; bNovo then triggers reading the generated
                    ' identity after the insert.
                    If obj._CodEquipe Is Nothing Then

                        bNovo = True

                        sql.Append("INSERT INTO EQUIPES( ")
                        sql.Append("	CELLPHONE ")
                        sql.Append("	,COD_BASE ")
                        sql.Append("	,COD_CENTRAL ")
                        sql.Append("	,COD_EVENTO ")
                        sql.Append("	,COD_EVENTO_URGENCIA ")
                        sql.Append("	,COD_EVENTO_SELECAO ")
                        sql.Append("	,COD_TIPO_EQUIPE ")
                        sql.Append("	,COD_VEICULO ")
                        sql.Append(" ,FCM_REGISTRATION_ID ")
                        sql.Append(" ,GCM_REGISTRATION_ID ")
                        sql.Append("	,MISSION_ID ")
                        sql.Append("	,NOME ")
                        sql.Append("	,SITUACAO ")
                        sql.Append("	,URL ")
                        sql.Append("	,DESCRICAO_EVENTO ")
                        sql.Append("	,COD_SERVICO_APOIO ")
                        sql.Append("	,GPS_ID ")
                        sql.Append("	,GPS_IP ")
                        sql.Append("	,CNES ")
                        sql.Append("	,SAPHMOVEL_SISTEMA ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@CELLPHONE ")
                        sql.Append("	,@COD_BASE ")
                        sql.Append("	,@COD_CENTRAL ")
                        sql.Append("	,@COD_EVENTO ")
                        sql.Append("	,@COD_EVENTO_URGENCIA ")
                        sql.Append("	,@COD_EVENTO_SELECAO ")
                        sql.Append("	,@COD_TIPO_EQUIPE ")
                        sql.Append("	,@COD_VEICULO ")
                        sql.Append(" ,@FCM_REGISTRATION_ID ")
                        sql.Append(" ,@GCM_REGISTRATION_ID ")
                        sql.Append("	,@MISSION_ID ")
                        sql.Append("	,@NOME ")
                        sql.Append("	,@SITUACAO ")
                        sql.Append("	,@URL ")
                        sql.Append("	,@DESCRICAO_EVENTO ")
                        sql.Append("	,@COD_SERVICO_APOIO ")
                        sql.Append("	,@GPS_ID ")
                        sql.Append("	,@GPS_IP ")
                        sql.Append("	,@CNES ")
                        sql.Append("	,@SAPHMOVEL_SISTEMA ")
                        sql.Append(") ")

                        If obj.SaveAs AndAlso obj._CodEquipe IsNot Nothing Then
                            bNovo = False
                            ' SaveAs with a set code inserts with an explicit COD_EQUIPE, placed
                            ' right after COD_BASE in both the column list and the value list so
                            ' positions stay aligned. Clearing bNovo keeps @@IDENTITY from being
                            ' read. This branch holds no code, so a SaveAs here stays a plain insert.
                            sql.Replace(",COD_BASE", ",COD_BASE ,COD_EQUIPE ")
                            sql.Replace(",@COD_BASE", ",@COD_BASE ,@COD_EQUIPE ")
                        End If

                    Else

                        ' For an update the code is already known, so the GPS history carrier gets
                        ' it right away.
                        objGPSID._CodEquipe = New Integer?(obj._CodEquipe.Value)

                        sql.Append("UPDATE EQUIPES SET ")
                        sql.Append("	CELLPHONE = @CELLPHONE ")
                        sql.Append("	,COD_BASE = @COD_BASE ")
                        sql.Append("	,COD_CENTRAL = @COD_CENTRAL ")
                        sql.Append("	,COD_EVENTO = @COD_EVENTO ")
                        sql.Append("	,COD_EVENTO_URGENCIA = @COD_EVENTO_URGENCIA ")
                        sql.Append("	,COD_EVENTO_SELECAO = @COD_EVENTO_SELECAO ")
                        sql.Append("	,COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")
                        sql.Append("	,COD_VEICULO = @COD_VEICULO ")
                        sql.Append(" ,FCM_REGISTRATION_ID = @FCM_REGISTRATION_ID ")
                        sql.Append(" ,GCM_REGISTRATION_ID = @GCM_REGISTRATION_ID ")
                        sql.Append("	,MISSION_ID = @MISSION_ID ")
                        sql.Append("	,NOME = @NOME ")
                        sql.Append("	,DESCRICAO_EVENTO = @DESCRICAO_EVENTO ")
                        sql.Append("	,SITUACAO = @SITUACAO ")
                        sql.Append("	,URL = @URL ")
                        sql.Append("	,COD_SERVICO_APOIO = @COD_SERVICO_APOIO ")
                        sql.Append("	,GPS_ID = @GPS_ID ")
                        sql.Append("	,GPS_IP = @GPS_IP ")
                        sql.Append("	,CNES = @CNES ")
                        sql.Append("	,SAPHMOVEL_SISTEMA = @SAPHMOVEL_SISTEMA ")
                        sql.Append("WHERE	COD_EQUIPE = @COD_EQUIPE ")

                        If Not obj.SaveAs Then
                            ' The INT read from TSTAMP at load time is compared with the row's
                            ' TSTAMP cast to INT. If the row was changed or removed since the
                            ' load, the UPDATE touches 0 rows and the save fails with
                            ' WDadoAlteradoF. SaveAs skips this check.
                            sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                        End If

                    End If

                    ' ParametrosSqlCommand adds a parameter for every column, and adds @COD_EQUIPE
                    ' only when a code is set.
                    DBEquipe.ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sql.ToString

                    ' Zero affected rows means the TSTAMP check failed or the row no longer
                    ' exists. A transaction opened here is rolled back. Exit Try skips the rest,
                    ' the Finally still runs, and the stored exception is thrown at the end. With
                    ' a caller's transaction, the rollback is left to the caller.
                    If .ExecuteNonQuery = 0 Then
                        oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoF"), TeldeRex.ML.Valor("TabEQUIPESSingular")))

                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If

                        Exit Try
                    End If

                End With

                If bNovo Then
                    ' The scalar query needs no parameters, so the collection is cleared.
                    ' @@IDENTITY is then read on the same connection and transaction, right after
                    ' the insert.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodEquipe = CInt(oCmd.ExecuteScalar)
                    objGPSID._CodEquipe = obj._CodEquipe
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. The DataWarehouse copy of EQUIPES has no TSTAMP, and a SaveAs
                ' copy keeps its source's stamp.
                If Not obj.SaveAs AndAlso Not oConn.Database.ToUpper.Contains("DW") Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM EQUIPES WHERE COD_EQUIPE = @COD_EQUIPE"
                    oCmd.Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
                    obj._Tstamp = CInt(oCmd.ExecuteScalar)
                End If


                ' The history copy goes to the EQUIPES table of the database named by
                ' DBControl.UserDW, through the linked server name when UtilizarLinkServer is set.
                ' Its column lists leave out COD_EVENTO, COD_EVENTO_URGENCIA, COD_EVENTO_SELECAO
                ' and DESCRICAO_EVENTO.
                If obj.SalvarHistorico AndAlso DBControl.BaseHistoricaDisponivel AndAlso Not oConn.Database.ToUpper.Contains("DW") Then

                    Dim sTabelaAtual As String

                    If DBControl.UtilizarLinkServer Then
                        sTabelaAtual = String.Format("SAPH_Historico.{0}.dbo.EQUIPES", DBControl.UserDW)
                    Else
                        sTabelaAtual = String.Format("{0}.dbo.EQUIPES", DBControl.UserDW)
                    End If

                    With oCmd


                        sql = New System.Text.StringBuilder

                        If bNovo Then

                            ' The new crew is inserted into history with the identity just
                            ' generated, so both tables share the code.
                            objGPSID._CodEquipe = New Integer?(obj._CodEquipe.Value)

                            sql.Append(String.Format("INSERT INTO {0}(CELLPHONE, COD_BASE, COD_CENTRAL, COD_EQUIPE, COD_TIPO_EQUIPE, COD_VEICULO, FCM_REGISTRATION_ID, GCM_REGISTRATION_ID, MISSION_ID, NOME, SITUACAO, URL, COD_SERVICO_APOIO, GPS_ID, GPS_IP, CNES, SAPHMOVEL_SISTEMA ", _
                                                     sTabelaAtual))
                            sql.Append(") VALUES ( ")
                            sql.Append("	@CELLPHONE ")
                            sql.Append("	,@COD_BASE ")
                            sql.Append("	,@COD_CENTRAL ")
                            sql.Append("	,@COD_EQUIPE ")
                            sql.Append("	,@COD_TIPO_EQUIPE ")
                            sql.Append("	,@COD_VEICULO ")
                            sql.Append("	,@FCM_REGISTRATION_ID ")
                            sql.Append("	,@GCM_REGISTRATION_ID ")
                            sql.Append("	,@MISSION_ID ")
                            sql.Append("	,@NOME ")
                            sql.Append("	,@SITUACAO ")
                            sql.Append("	,@URL ")
                            sql.Append("	,@COD_SERVICO_APOIO ")
                            sql.Append("	,@GPS_ID ")
                            sql.Append("	,@GPS_IP ")
                            sql.Append("	,@CNES ")
                            sql.Append("	,@SAPHMOVEL_SISTEMA ")
                            sql.Append(") ")

                        Else
                            ' The parameters are rebuilt from scratch for the history update.
                            .Parameters.Clear()

                            sql.Append(String.Format("UPDATE {0} SET ", sTabelaAtual))
                            sql.Append("	CELLPHONE = @CELLPHONE ")
                            sql.Append("	,COD_BASE = @COD_BASE ")
                            sql.Append("	,COD_CENTRAL = @COD_CENTRAL ")
                            sql.Append("	,COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")
                            sql.Append("	,COD_VEICULO = @COD_VEICULO ")
                            sql.Append("	,FCM_REGISTRATION_ID = @FCM_REGISTRATION_ID ")
                            sql.Append("	,GCM_REGISTRATION_ID = @GCM_REGISTRATION_ID ")
                            sql.Append("	,MISSION_ID = @MISSION_ID ")
                            sql.Append("	,NOME = @NOME ")
                            sql.Append("	,SITUACAO = @SITUACAO ")
                            sql.Append("	,URL = @URL ")
                            sql.Append("	,COD_SERVICO_APOIO = @COD_SERVICO_APOIO ")
                            sql.Append("	,GPS_ID = @GPS_ID ")
                            sql.Append("	,GPS_IP = @GPS_IP ")
                            sql.Append("	,CNES = @CNES ")
                            sql.Append("	,SAPHMOVEL_SISTEMA = @SAPHMOVEL_SISTEMA ")

                            ' The history copy has no TSTAMP test. A crew code that is missing
                            ' there updates zero rows.
                            sql.Append("WHERE	COD_EQUIPE = @COD_EQUIPE ")

                        End If

                        DBEquipe.ParametrosSqlCommand(oCmd, obj)
                        If .Parameters.Contains("COD_EVENTO") Then
                            .Parameters.Remove("COD_EVENTO")
                        End If
                        If .Parameters.Contains("COD_EVENTO_URGENCIA") Then
                            .Parameters.Remove("COD_EVENTO_URGENCIA")
                        End If
                        .CommandText = sql.ToString

                        ' Zero rows in the history write, such as an update for a crew absent from
                        ' the copy, is treated like a concurrency failure. A transaction opened
                        ' here is rolled back, which undoes the main write as well.
                        If .ExecuteNonQuery = 0 Then
                            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoF"), TeldeRex.ML.Valor("TabEQUIPESSingular")))

                            If Not bExternalTrans Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If

                            Exit Try
                        End If

                    End With
                End If

            End Using

            '-----------------------------------------------------------------------------------
            If Not oLog Is Nothing AndAlso Not oLog.CodUsuario Is Nothing AndAlso oLog.Operacao = eOperacoes.EquipeTrocaVeiculo Then
                Dim oEV As New BOEquipeVeiculo

                oEV.CodEquipe = obj.CodEquipe
                oEV.CodVeiculo = obj.CodVeiculo
                oEV.CodUsuario = oLog.CodUsuario

                ' And evaluates both operands, so EquipeVeiculoSalva runs even when the crew has
                ' no vehicle. The record is saved only when it returns True and CodVeiculo is set.
                If BOEquipeVeiculo.EquipeVeiculoSalva(oEV, Trans) And Not obj.CodVeiculo Is Nothing Then
                    oEV.Salva(Trans)
                End If

            End If
            '-----------------------------------------------------------------------------------

            DBEquipe.GPSIDEquipeSalva(objGPSID, Trans)

            ' The commit comes after the GPS id history has been written, so all parts succeed or
            ' fail together.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Cache is reset on every successful return, including when a caller's transaction is
            ' still open.
            Cache = Nothing

        Catch eSqlI As SqlClient.SqlException
            ' Duplicate-key errors are told apart by the constraint name in the message.
            ' EQUIPES_AK1 gives the duplicate-name message, EQUIPES_AK2 the duplicate-vehicle
            ' message, and any other constraint the duplicate GPS id message.
            If eSqlI.Number = SQL_CHAVE_DUPLICADA Or eSqlI.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                If eSqlI.Message.Contains("EQUIPES_AK1") Then
                    oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoF"), TeldeRex.ML.Valor("TabEQUIPESSingular"), String.Format("{0} {1}.", TeldeRex.ML.Valor("WNaoPodeHaverRepeticaoEntre"), TeldeRex.ML.Valor("frmEquipesColNOME"))), eSqlI)
                ElseIf eSqlI.Message.Contains("EQUIPES_AK2") Then
                    oException = New ApplicationException("A operação foi cancelada porque não podemos ter duas equipes com o mesmo veículo", eSqlI)
                Else
                    oException = New ApplicationException(String.Format("A operação foi cancelada porque não podemos ter duas equipes com o mesmo {0}", TeldeRex.ML.Valor("frmEquipesColGPS")), eSqlI)
                End If
            Else
                oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDa"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eSqlI)
            End If

            ' A completed or server-aborted SqlTransaction reports a Nothing Connection, so
            ' Rollback is called only while the transaction is still usable. A caller's
            ' transaction is never touched here.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oException
        Catch exc As Exception
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDa"), TeldeRex.ML.Valor("TabEQUIPESSingular")), exc)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oException
        Finally
            ' For a failed insert, the code read from @@IDENTITY is cleared again. obj then stays
            ' new, so a retry inserts instead of updating a row that was rolled back.
            If bNovo AndAlso oException IsNot Nothing Then obj._CodEquipe = Nothing
            ' Runs on every path, so a connection this method opened is released whether the save
            ' succeeded or failed.
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' Reached with an error only after Exit Try, because the catch blocks throw directly; the
        ' stored concurrency error is raised here.
        If Not oException Is Nothing Then
            Throw oException
        End If

    End Sub

    ''' <summary>
    ''' Deletes the crew row and its history copy in one transaction, then clears Cache. Errors are
    ''' mapped to a dependency message or a general removal message. A transaction opened here is
    ''' rolled back, and the exception is thrown once the connection has been released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEquipe, _
                            Optional ByVal Trans As Object = Nothing)

        Dim bExternalTrans As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try

            If Not bExternalTrans Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                With oCmd

                    ' Set whenever a linked server is configured, because the history delete below
                    ' goes through it.
                    If DBControl.UtilizarLinkServer Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If

                    sql = New System.Text.StringBuilder
                    sql.Append("DELETE FROM EQUIPES ")
                    sql.Append("WHERE	COD_EQUIPE = @COD_EQUIPE ")

                    ' A Nothing _CodEquipe makes .Value throw InvalidOperationException, which
                    ' ends up reported as the general removal error.
                    .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)

                    .CommandText = sql.ToString
                    ' The affected row count is not checked, so removing a crew that no longer
                    ' exists completes without error.
                    .ExecuteNonQuery()

                    sql = New System.Text.StringBuilder

                    ' The history delete runs on every call, without the BaseHistoricaDisponivel
                    ' test that Salva applies. The code is written into the text as an integer.
                    If DBControl.UtilizarLinkServer Then
                        sql.Append(String.Format("DELETE FROM {1} WHERE COD_EQUIPE = {0} ", obj._CodEquipe.Value, String.Format("SAPH_Historico.{0}.dbo.EQUIPES", DBControl.UserDW)))
                    Else
                        sql.Append(String.Format("DELETE FROM {1} WHERE COD_EQUIPE = {0} ", obj._CodEquipe.Value, String.Format("{0}.dbo.EQUIPES", DBControl.UserDW)))
                    End If

                    .CommandText = sql.ToString
                    .ExecuteNonQuery()

                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            Cache = Nothing

        Catch eSql As SqlClient.SqlException
            ' SQL_POSSUI_DEPENDENCIAS marks a reference from another table; the caller then gets
            ' the dependency message instead of the general one.
            If eSql.Number = SQL_POSSUI_DEPENDENCIAS Then
                oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaF"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eSql)
            Else
                oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eSql)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch eGen As Exception
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eGen)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        ' Errors caught above are thrown only here, after the connection has been released.
        If Not oException Is Nothing Then
            Throw oException
        End If

    End Sub

    ''' <summary>
    ''' Performs an update on one crew row that changes no values, inside a transaction, and returns
    ''' True when the row exists. A missing crew updates zero rows and throws the changed-data
    ''' error.
    ''' </summary>
    Public Shared Function UpdateTS(ByVal CodEquipe As Integer, _
                                    Optional ByVal Trans As Object = Nothing) As Boolean
        '--------------------------------------------------------------------------------------
        '   Update TS do registro Pai com a intenção de disparar o mecanismo de merge de graph
        '--------------------------------------------------------------------------------------
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch eConn As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        Try

            If Not bExternalTrans Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                sql = New System.Text.StringBuilder
                With oCmd
                    sql.Append("UPDATE EQUIPES SET ")
                    ' SITUACAO is assigned to itself: no value changes, but SQL Server still
                    ' carries out a write on the row.
                    sql.Append("	SITUACAO = SITUACAO ")
                    sql.Append("	WHERE COD_EQUIPE = @CodEquipe ")
                    .Parameters.AddWithValue("@CodEquipe", CodEquipe)
                    .CommandText = sql.ToString
                    ' A transaction opened here is rolled back before leaving through Exit Try.
                    ' The Finally releases the connection, and the stored exception is thrown
                    ' after the Try.
                    If .ExecuteNonQuery = 0 Then
                        oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoM"), TeldeRex.ML.Valor("TabEQUIPESSingular")))

                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If

                        Exit Try
                    Else
                        bRet = True
                    End If

                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch eSqlI As SqlClient.SqlException
            If eSqlI.Number = SQL_CHAVE_DUPLICADA Or eSqlI.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoM"), TeldeRex.ML.Valor("TabEQUIPESSingular"), String.Empty), eSqlI)
            Else
                oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eSqlI)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oException
        Catch exc As Exception
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabEQUIPESSingular")), exc)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oException
        Finally
            ' Always runs, and releases only a connection this method opened.
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        If Not oException Is Nothing Then
            Throw oException
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Fills the child nodes of a tree node with every crew from Producao. Each crew code becomes
    ''' the node's key, Name and Tag, and the crew name becomes its text. Nivel selects the query,
    ''' and only level 1 is defined here. oNodoPai is typed Object and used late-bound, so it needs
    ''' a Nodes collection like that of a TreeNode.
    ''' </summary>
    Public Shared Sub CarregaNodoEquipes(ByVal oNodoPai As Object, _
                                        ByVal CodPai As String, _
                                        ByVal Nivel As Integer?, _
                                        ByVal sEquipes As String)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim oNodo As System.Windows.Forms.TreeNode

        Try
            oConn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch eConn As Exception
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eConn)
        End Try

        ' Nivel must be given; a Nothing level stops here with an error before any query runs.
        If Nivel Is Nothing Then
            Throw New Exception(String.Format("{0}, Nível do Nodo não informado. ", TeldeRex.ML.Valor("TabEQUIPESSingular")))
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                Select Case CInt(Nivel)

                    Case 1
                        'Nível 1 = Equipes

                        sql.Append(" SELECT	")
                        ' FILHOS is the constant 0 for crews, so no placeholder child is added.
                        ' The column keeps the same result shape as a level that would have
                        ' children.
                        sql.Append(String.Format(" EQ.COD_EQUIPE AS CODIGO, EQ.NOME AS DESCRICAO, {0} AS FILHOS	", CInt("0")))
                        sql.Append(" FROM EQUIPES EQ	")

                End Select

                ' For any Nivel other than 1 the text stays empty, so execution fails and is
                ' reported as a list load error.
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                oDR = oCmd.ExecuteReader()
                ' Existing children are cleared only after the query has run.
                oNodoPai.Nodes.Clear()

                While oDR.Read

                    ' Nodes.Add(key, text) uses the crew code as the key, so a node can be looked
                    ' up by code later; Tag and Name hold the code as well.
                    oNodo = oNodoPai.Nodes.Add(oDR.Item("CODIGO"), Convert.ToString(oDR.Item("DESCRICAO")))
                    oNodo.Tag = oDR.Item("CODIGO")
                    oNodo.Name = oDR.Item("CODIGO")

                    ' A non-zero FILHOS would add a dummy child, making the node show as
                    ' expandable.
                    If oDR.Item("FILHOS") <> 0 Then
                        oNodo.Nodes.Add("...")
                    End If

                    ' Any non-empty sEquipes checks every node; its content is not examined.
                    If sEquipes <> String.Empty Then
                        oNodo.Checked = True
                    End If

                End While

                oDR.Close()
                oDR = Nothing

            End Using

        Catch eGen As Exception
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaF"), TeldeRex.ML.Valor("TabEQUIPESPlural")), eGen)
        End Try

        DBControl.ReleaseDBConnection(oConn)

        If Not oException Is Nothing Then
            Throw oException
        End If

    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOEquipe)

        Dim oParam As SqlClient.SqlParameterCollection
        With oCmd
            oParam = .Parameters

            If Not obj._CodEquipe Is Nothing Then
                oParam.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
            End If

            If obj._CellPhone <> String.Empty Then
                oParam.AddWithValue("@CELLPHONE", obj._CellPhone)
            Else
                ' The parameter is created with an explicit SQL type and then given DBNull, so the
                ' column receives NULL.
                oParam.Add("@CELLPHONE", SqlDbType.VarChar)
                oParam("@CELLPHONE").Value = System.DBNull.Value
            End If

            If Not obj._CodBase Is Nothing Then
                oParam.AddWithValue("@COD_BASE", obj._CodBase.Value)
            Else
                oParam.Add("@COD_BASE", SqlDbType.Int)
                oParam("@COD_BASE").Value = System.DBNull.Value
            End If

            If Not obj._CodCentral Is Nothing Then
                oParam.AddWithValue("@COD_CENTRAL", obj._CodCentral.Value)
            Else
                oParam.Add("@COD_CENTRAL", SqlDbType.Int)
                oParam("@COD_CENTRAL").Value = System.DBNull.Value
            End If

            If Not obj._CodEvento Is Nothing Then
                oParam.AddWithValue("@COD_EVENTO", obj._CodEvento.Value)
            Else
                oParam.Add("@COD_EVENTO", SqlDbType.Int)
                oParam("@COD_EVENTO").Value = System.DBNull.Value
            End If

            If Not obj._CodEventoUrgencia Is Nothing Then
                oParam.AddWithValue("@COD_EVENTO_URGENCIA", obj._CodEventoUrgencia.Value)
            Else
                oParam.Add("@COD_EVENTO_URGENCIA", SqlDbType.Int)
                oParam("@COD_EVENTO_URGENCIA").Value = System.DBNull.Value
            End If

            If Not obj._CodEventoSelecao Is Nothing Then
                oParam.AddWithValue("@COD_EVENTO_SELECAO ", obj._CodEventoSelecao.Value)
            Else
                oParam.Add("@COD_EVENTO_SELECAO", SqlDbType.Int)
                oParam("@COD_EVENTO_SELECAO").Value = System.DBNull.Value
            End If

            If Not obj._CodTipoEquipe Is Nothing Then
                oParam.AddWithValue("@COD_TIPO_EQUIPE", obj._CodTipoEquipe.Value)
            Else
                oParam.Add("@COD_TIPO_EQUIPE", SqlDbType.Int)
                oParam("@COD_TIPO_EQUIPE").Value = System.DBNull.Value
            End If

            If Not obj._CodVeiculo Is Nothing Then
                oParam.AddWithValue("@COD_VEICULO", obj._CodVeiculo.Value)
            Else
                oParam.Add("@COD_VEICULO", SqlDbType.Int)
                oParam("@COD_VEICULO").Value = System.DBNull.Value
            End If

            If obj._FcmRegistrationId <> String.Empty Then
                oParam.AddWithValue("@FCM_REGISTRATION_ID", obj._FcmRegistrationId)
            Else
                oParam.Add("@FCM_REGISTRATION_ID", SqlDbType.VarChar)
                oParam("@FCM_REGISTRATION_ID").Value = System.DBNull.Value
            End If

            If obj._GcmRegistrationId <> String.Empty Then
                oParam.AddWithValue("@GCM_REGISTRATION_ID", obj._GcmRegistrationId)
            Else
                oParam.Add("@GCM_REGISTRATION_ID", SqlDbType.VarChar)
                oParam("@GCM_REGISTRATION_ID").Value = System.DBNull.Value
            End If

            If Not obj._MissionID Is Nothing Then
                oParam.AddWithValue("@MISSION_ID", obj._MissionID.Value)
            Else
                oParam.Add("@MISSION_ID", SqlDbType.Int)
                oParam("@MISSION_ID").Value = System.DBNull.Value
            End If

            If obj._Nome <> String.Empty Then
                oParam.AddWithValue("@NOME", obj._Nome)
            Else
                oParam.Add("@NOME", SqlDbType.VarChar)
                oParam("@NOME").Value = System.DBNull.Value
            End If

            If Not obj._Situacao Is Nothing Then
                oParam.AddWithValue("@SITUACAO", obj._Situacao.Value)
            Else
                oParam.Add("@SITUACAO", SqlDbType.Int)
                oParam("@SITUACAO").Value = System.DBNull.Value
            End If

            If obj._URL <> String.Empty Then
                oParam.AddWithValue("@URL", obj._URL)
            Else
                oParam.Add("@URL", SqlDbType.VarChar)
                oParam("@URL").Value = System.DBNull.Value
            End If

            If obj._DescricaoEvento <> String.Empty Then
                oParam.AddWithValue("@DESCRICAO_EVENTO ", obj._DescricaoEvento)
            Else
                oParam.Add("@DESCRICAO_EVENTO ", SqlDbType.VarChar)
                oParam("@DESCRICAO_EVENTO ").Value = System.DBNull.Value
            End If

            If Not obj._CodServicoApoio Is Nothing Then
                oParam.AddWithValue("@COD_SERVICO_APOIO", obj._CodServicoApoio.Value)
            Else
                oParam.Add("@COD_SERVICO_APOIO", SqlDbType.Int)
                oParam("@COD_SERVICO_APOIO").Value = System.DBNull.Value
            End If

            If obj._GPSId <> String.Empty Then
                oParam.AddWithValue("@GPS_ID", obj._GPSId)
            Else
                oParam.Add("@GPS_ID", SqlDbType.VarChar)
                oParam("@GPS_ID").Value = System.DBNull.Value
            End If

            If obj._GPSIP <> String.Empty Then
                oParam.AddWithValue("@GPS_IP", obj._GPSIP)
            Else
                oParam.Add("@GPS_IP", SqlDbType.VarChar)
                oParam("@GPS_IP").Value = System.DBNull.Value
            End If



            ' String.IsNullOrEmpty gives the same result as the String.Empty comparisons used for
            ' the other text fields.
            If Not String.IsNullOrEmpty(obj._Cnes) Then
                oParam.AddWithValue("@CNES", obj._Cnes)
            Else
                oParam.Add("@CNES", SqlDbType.VarChar)
                oParam("@CNES").Value = System.DBNull.Value
            End If

            If Not obj._SaphMovelSistema Is Nothing Then
                oParam.AddWithValue("@SAPHMOVEL_SISTEMA", obj._SaphMovelSistema)
            Else
                oParam.Add("@SAPHMOVEL_SISTEMA", SqlDbType.Int)
                oParam("@SAPHMOVEL_SISTEMA").Value = System.DBNull.Value
            End If


        End With

    End Sub

    ''' <summary>
    ''' Keeps the crew's GPS id history in step with its current GPS id, inside Salva's transaction.
    ''' It loads the entries selected by a filter on the crew code with bDataFim set and treats the
    ''' first one as current. If that entry's GPS id differs from the crew's, the entry is closed
    ''' with DataFim set to now; when the crew has a GPS id, a new entry starting now is then saved.
    ''' With no entry at all, one is created only for a non-empty GPS id. For example, current A
    ''' with crew B closes A and opens B; an empty crew id closes A only; crew A changes nothing.
    ''' </summary>
    Private Shared Sub GPSIDEquipeSalva(ByVal obj As BOEquipe, Optional Trans As Object = Nothing)

        Dim FiltroGE As New FiltroGPSIDEquipe

        Try
            FiltroGE.CodEquipe = New Integer?(obj._CodEquipe.Value)
            FiltroGE.bDataFim = New Boolean?(True)

            Dim objNew As New BOGPSIDEquipe
            Dim resGE As BOGPSIDEquipe()
            ' Integer.MaxValue as the row limit sets no practical cap, yet only the first entry
            ' returned is used.
            resGE = BOGPSIDEquipe.CarregaArray(FiltroGE, Integer.MaxValue, Trans)

            If resGE.Length > 0 Then
                objNew = resGE(0)
                If objNew.GPSId <> obj._GPSId Then
                    objNew.DataFim = New DateTime?(Now)
                    objNew.Salva(Trans)
                    If Not String.IsNullOrEmpty(obj._GPSId) Then
                        objNew = New BOGPSIDEquipe
                        objNew.CodEquipe = New Integer?(obj._CodEquipe.Value)
                        objNew.DataInicio = New DateTime?(Now)
                        objNew.GPSId = obj._GPSId
                        objNew.Salva(Trans)
                    End If
                End If
            Else
                If Not String.IsNullOrEmpty(obj._GPSId) Then
                    objNew = New BOGPSIDEquipe
                    objNew.CodEquipe = New Integer?(obj._CodEquipe.Value)
                    objNew.DataInicio = New DateTime?(Now)
                    objNew.GPSId = obj._GPSId
                    objNew.Salva(Trans)
                End If

            End If

        Catch exc As Exception
            ' Any failure is wrapped and rethrown, so Salva's handler rolls back the transaction
            ' it opened.
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabGPSIDEquipeSingular")), exc)
        End Try

    End Sub


    ''' <summary>
    ''' Returns True when the crew's type is medicalized and the crew has at least one current
    ''' member whose person has COD_FP 1 and CONFIGURACAO '*'. A member counts while the hours since
    ''' its DATAHORA stay below the HorasPlantaoMovel parameter.
    ''' </summary>
    Public Shared Function VerificaEquipePossuiMedico(ByVal CodEquipe As Integer, Optional Trans As Object = Nothing) As Boolean

        Dim bExternalTrans As Boolean = Not Trans Is Nothing
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim valor As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch eConn As Exception
                Throw New ApplicationException("Equipes: Erro durante a conexão com o banco de dados. ", eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                sql.Append("SELECT ")
                sql.Append("    E.COD_EQUIPE ")
                sql.Append("FROM	")
                sql.Append("    EQUIPES E ")
                sql.Append("LEFT JOIN TIPOS_EQUIPES TE ON  ")
                sql.Append("    E.COD_TIPO_EQUIPE = TE.COD_TIPO_EQUIPE ")
                sql.Append("WHERE ")
                ' The WHERE on TE.MEDICALIZADA makes the left join behave as an inner one, so a
                ' crew without a type never matches.
                sql.Append("    TE.MEDICALIZADA = 1 ")
                sql.Append("    AND E.COD_EQUIPE = @COD_EQUIPE ")
                sql.Append("    AND EXISTS (	SELECT I.COD_EQUIPE  ")
                sql.Append("                     FROM INTEGRANTES I ")
                sql.Append("                     INNER JOIN PESSOAS P ON P.COD_PESSOA = I.COD_PESSOA ")
                sql.Append("                     WHERE ")
                sql.Append("                         P.COD_FP = 1 ")
                sql.Append("                         AND I.CONFIGURACAO = '*' ")
                ' Minutes divided by 60.0 give fractional hours. With a limit of 12, a member
                ' registered 690 minutes ago gives 11.5 and counts, while 720 minutes gives 12.0
                ' and does not.
                sql.Append("                         AND DATEDIFF(mi, I.DATAHORA, getdate())/60.0 < @HORASPLANTAOMOVEL ")
                sql.Append("                         AND I.COD_EQUIPE = E.COD_EQUIPE  ) ")

                oCmd.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe)

                Dim oBOParametro As New BOParametro
                ' When the parameter is missing or has no integer value, the limit stays 0, so no
                ' member registered in the past can count.
                Dim iHorasPlantaoMovel As Integer = 0
                If oBOParametro.CarregaAK1(eParametros.HorasPlantaoMovel, Nothing, Nothing) Then
                    If oBOParametro.ValorInt IsNot Nothing Then
                        iHorasPlantaoMovel = oBOParametro.ValorInt
                    End If
                End If
                oCmd.Parameters.AddWithValue("@HORASPLANTAOMOVEL", iHorasPlantaoMovel)


                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                ' ExecuteScalar returns the crew code or Nothing. Converted to Boolean, Nothing
                ' gives False and a non-zero code gives True.
                valor = oCmd.ExecuteScalar

            End Using

        Catch eGen As Exception
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If


        If oException Is Nothing Then
            Return valor
        Else
            Throw oException
        End If


    End Function


    ''' <summary>
    ''' Returns the codes of medicalized crews that have no current member whose person has the
    ''' given COD_FP, using the same HorasPlantaoMovel window as VerificaEquipePossuiMedico. When
    ''' every medicalized crew has such a member, it returns Nothing rather than an empty list.
    ''' </summary>
    Public Shared Function VerificaEquipeSemMedico(Funcao As Integer?, Optional Trans As Object = Nothing) As List(Of Integer)

        Dim bExternalTrans As Boolean = Not Trans Is Nothing
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim lista As List(Of Integer) = Nothing

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch eConn As Exception
                Throw New ApplicationException("Equipes: Erro durante a conexão com o banco de dados. ", eConn)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                sql.Append("SELECT E.COD_EQUIPE ")
                sql.Append("FROM	EQUIPES E ")
                sql.Append("     INNER JOIN TIPOS_EQUIPES T ON T.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE ")
                sql.Append("WHERE T.MEDICALIZADA = 1 ")
                sql.Append("  AND NOT EXISTS ")
                sql.Append("( ")
                sql.Append("    SELECT I.COD_EQUIPE ")
                sql.Append("    FROM	INTEGRANTES I")
                sql.Append("    INNER JOIN PESSOAS P ON P.COD_PESSOA = I.COD_PESSOA ")
                sql.Append("    WHERE P.COD_FP = @FUNCAO ")
                sql.Append("      AND I.CONFIGURACAO = '*' ")
                sql.Append("      AND DATEDIFF(mi, I.DATAHORA, getdate())/60.0 < @HORASPLANTAOMOVEL  AND I.COD_EQUIPE = E.COD_EQUIPE  ")
                sql.Append(") ")

                ' Funcao is required: a Nothing value makes .Value throw, and that is reported as
                ' a load error.
                oCmd.Parameters.AddWithValue("@FUNCAO", Funcao.Value)

                Dim oBOParametro As New BOParametro
                Dim iHorasPlantaoMovel As Integer = 0
                If oBOParametro.CarregaAK1(eParametros.HorasPlantaoMovel, Nothing, Nothing) Then
                    If oBOParametro.ValorInt IsNot Nothing Then
                        iHorasPlantaoMovel = oBOParametro.ValorInt
                    End If
                End If
                oCmd.Parameters.AddWithValue("@HORASPLANTAOMOVEL", iHorasPlantaoMovel)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()
                While oDR.Read

                    ' The list is created only on the first row, which is why a result with no
                    ' match stays Nothing.
                    If lista Is Nothing Then
                        lista = New List(Of Integer)
                    End If

                    lista.Add(oDR.Item("COD_EQUIPE"))

                End While
                oDR.Close()
                oDR = Nothing

            End Using

        Catch eGen As Exception
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabEQUIPESSingular")), eGen)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If


        If oException Is Nothing Then
            Return lista
        Else
            Throw oException
        End If
    End Function


End Class
