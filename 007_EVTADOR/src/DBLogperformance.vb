' Reads and writes LOGPERFORMANCE rows as BOLogperformance objects, and builds two summary queries
' for the timing reports. Read queries start from SqlSelect or from a grouped SELECT. MontaFiltros
' appends WHERE/AND conditions to that text and adds their parameters to the same command.
' Consulta fills a DataTable, and CarregaDR copies each row into an object. Salva and Remove send
' their statement through Grava, which opens a transaction when the caller gives none. Both
' helpers wrap any failure in an ApplicationException whose text comes from ML.Valor.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

''' <summary>
''' Data access for the LOGPERFORMANCE table, one row per timed run of a process (PROCESSOS). Every
''' public method takes an optional Trans: when it is given, the caller's connection and
''' transaction are used and left open, and otherwise the method opens and releases its own.
''' </summary>
Public Class DBLogperformance

    Public Shared Function Carrega(ByRef obj As BOLogperformance, ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' SqlSelect ends with a space after the alias P, so the WHERE can be appended directly.
        Dim oCmd As New SqlCommand(DBLogperformance.SqlSelect() & "WHERE P.Cod = @Cod ")
        oCmd.Parameters.AddWithValue("@Cod", Cod)
        ' This read uses obj.CurrentDB, while CarregaArray, CarregaArrayAgrupado and
        ' CarregaComputadores always query eDatabases.Producao.
        Dim DT As DataTable = DBLogperformance.Consulta(oCmd, Trans, obj.CurrentDB)
        ' A Cod with no row returns False and leaves obj as it was.
        If DT.Rows.Count = 0 Then Return False
        DBLogperformance.CarregaDR(DT.Rows(0), obj)
        Return True
    End Function

    ''' <summary>
    ''' An empty result gives a zero-length array. A nMaxReg of 0 or less returns all rows.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroLogperformance, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOLogperformance()
        Dim Sql As New StringBuilder(DBLogperformance.SqlSelect())
        Dim oCmd As New SqlCommand
        Dim bWhere As Boolean = False
        If nMaxReg > 0 Then
            ' TOP is written into the text because it precedes the column list; SqlSelect holds
            ' one SELECT, so nMaxReg 50 gives "SELECT TOP 50 P.Cod, ...".
            Sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If
        ' bWhere starts False because SqlSelect has no WHERE, so the first filter that is set
        ' opens one.
        DBLogperformance.MontaFiltros(Filtro, Sql, oCmd, bWhere)
        oCmd.CommandText = Sql.ToString
        Dim BOs As New List(Of BOLogperformance)
        For Each DR As DataRow In DBLogperformance.Consulta(oCmd, Trans, eDatabases.Producao).Rows
            Dim obj As New BOLogperformance
            DBLogperformance.CarregaDR(DR, obj)
            BOs.Add(obj)
        Next
        Return BOs.ToArray
    End Function

    ''' <summary>
    ''' Finished runs grouped by process, and also by computer when MostrarEquipamento is set and by
    ''' hour of the start when MostrarHora is set. Each group gives the count, the mean, shortest and
    ''' longest time in milliseconds, and how many runs fell in each band: up to Faixa1, up to
    ''' Faixa2, up to Faixa3, up to Faixa4 and above Faixa4.
    ''' </summary>
    Public Shared Function CarregaArrayAgrupado(ByVal Filtro As FiltroLogperformance, Optional ByVal Trans As Object = Nothing) As DataTable
        ' DATEDIFF in ms yields an int, so AVG over it is an integer mean in SQL Server; runs of
        ' 1500 and 2001 ms average 1750.
        Const Tempo As String = "DATEDIFF(ms, P.DataHoraInicial, P.DataHoraFinal)"
        ' Grupo and Colunas grow together, each grouping expression also being selected (Colunas
        ' adds the alias), so the SELECT list always matches the GROUP BY.
        Dim Grupo As New List(Of String) From {"PR.Descricao"}
        Dim Colunas As New List(Of String) From {"PR.Descricao AS Processo"}
        If Filtro.MostrarEquipamento Then
            Grupo.Add("P.Equipamento")
            Colunas.Add("P.Equipamento")
        End If
        If Filtro.MostrarHora Then
            Grupo.Add("DATEPART(HOUR, P.DataHoraInicial)")
            Colunas.Add("DATEPART(HOUR, P.DataHoraInicial) AS Hora")
        End If

        Dim Sql As New StringBuilder
        Dim oCmd As New SqlCommand
        ' bWhere starts True because the text already holds WHERE P.DataHoraFinal IS NOT NULL, so
        ' every filter is joined with AND.
        Dim bWhere As Boolean = True
        Sql.AppendFormat("SELECT {0}, COUNT(*) AS Quantidade, AVG({1}) AS Media, MIN({1}) AS Minimo, MAX({1}) AS Maximo ", String.Join(", ", Colunas), Tempo)
        ' With limits 100, 500, 1000 and 5000, a run of 500 ms counts in Faixa2 and one of 5001 ms
        ' in AcimaFaixa4; each run lands in exactly one band only while the limits ascend.
        Sql.AppendFormat(",SUM(CASE WHEN {0} <= @Faixa1 THEN 1 ELSE 0 END) AS Faixa1 ", Tempo)
        Sql.AppendFormat(",SUM(CASE WHEN {0} > @Faixa1 AND {0} <= @Faixa2 THEN 1 ELSE 0 END) AS Faixa2 ", Tempo)
        Sql.AppendFormat(",SUM(CASE WHEN {0} > @Faixa2 AND {0} <= @Faixa3 THEN 1 ELSE 0 END) AS Faixa3 ", Tempo)
        Sql.AppendFormat(",SUM(CASE WHEN {0} > @Faixa3 AND {0} <= @Faixa4 THEN 1 ELSE 0 END) AS Faixa4 ", Tempo)
        Sql.AppendFormat(",SUM(CASE WHEN {0} > @Faixa4 THEN 1 ELSE 0 END) AS AcimaFaixa4 ", Tempo)
        Sql.Append("FROM LOGPERFORMANCE P INNER JOIN PROCESSOS PR ON PR.Cod = P.CodProcesso ")
        ' Runs without DataHoraFinal are left out of every figure, including COUNT(*), not only
        ' out of the time aggregates where DATEDIFF would be NULL.
        Sql.Append("WHERE P.DataHoraFinal IS NOT NULL ")
        ' Each limit is bound once and reused by every CASE expression that names it.
        oCmd.Parameters.AddWithValue("@Faixa1", Filtro.Faixa1)
        oCmd.Parameters.AddWithValue("@Faixa2", Filtro.Faixa2)
        oCmd.Parameters.AddWithValue("@Faixa3", Filtro.Faixa3)
        oCmd.Parameters.AddWithValue("@Faixa4", Filtro.Faixa4)
        DBLogperformance.MontaFiltros(Filtro, Sql, oCmd, bWhere)
        ' Appended after MontaFiltros so that the conditions precede GROUP BY; ORDER BY repeats
        ' the grouping list, so rows come out by process, then computer, then hour.
        Sql.AppendFormat(" GROUP BY {0} ORDER BY {0} ", String.Join(", ", Grupo))
        oCmd.CommandText = Sql.ToString
        Return DBLogperformance.Consulta(oCmd, Trans, eDatabases.Producao)
    End Function

    ''' <summary>
    ''' The distinct computer names that have logged runs, in the column Equipamento.
    ''' </summary>
    Public Shared Function CarregaComputadores(Optional ByVal Trans As Object = Nothing) As DataTable
        ' Reads the whole table without any filter; rows with a NULL Equipamento are excluded.
        Dim oCmd As New SqlCommand("SELECT DISTINCT Equipamento FROM LOGPERFORMANCE WHERE Equipamento IS NOT NULL ORDER BY Equipamento ")
        Return DBLogperformance.Consulta(oCmd, Trans, eDatabases.Producao)
    End Function

    ''' <summary>
    ''' Inserts when obj has no Cod, storing the new Cod in obj, and updates otherwise.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOLogperformance, Optional ByVal Trans As Object = Nothing)
        Dim oCmd As New SqlCommand
        ' Insert or update is decided by obj._Cod alone, so a Cod set by hand on a new object
        ' turns the save into an UPDATE that may match no row.
        If obj._Cod Is Nothing Then
            oCmd.CommandText = "INSERT INTO LOGPERFORMANCE (Cod_Usuario, CodProcesso, DataHoraInicial, DataHoraFinal, Equipamento, Sessao) VALUES (@Cod_Usuario, @CodProcesso, @DataHoraInicial, @DataHoraFinal, @Equipamento, @Sessao) "
        Else
            oCmd.CommandText = "UPDATE LOGPERFORMANCE SET Cod_Usuario = @Cod_Usuario, CodProcesso = @CodProcesso, DataHoraInicial = @DataHoraInicial, DataHoraFinal = @DataHoraFinal, Equipamento = @Equipamento, Sessao = @Sessao WHERE Cod = @Cod "
            ' @Cod belongs only to the UPDATE; on insert the key comes back from SELECT @@IDENTITY
            ' in Grava.
            oCmd.Parameters.AddWithValue("@Cod", obj._Cod.Value)
        End If
        DBControl.AdicionaParametro(oCmd.Parameters, obj._CodUsuario, "@Cod_Usuario", SqlDbType.Int)
        DBControl.AdicionaParametro(oCmd.Parameters, obj._Codprocesso, "@CodProcesso", SqlDbType.Int)
        DBControl.AdicionaParametro(oCmd.Parameters, obj._Datahorainicial, "@DataHoraInicial", SqlDbType.DateTime)
        DBControl.AdicionaParametro(oCmd.Parameters, obj._Datahorafinal, "@DataHoraFinal", SqlDbType.DateTime)
        DBControl.AdicionaParametro(oCmd.Parameters, obj._Equipamento, "@Equipamento", SqlDbType.VarChar)
        DBControl.AdicionaParametro(oCmd.Parameters, obj._Sessao, "@Sessao", SqlDbType.Int)
        Dim bNovo As Boolean = obj._Cod Is Nothing
        ' Grava returns the identity only when bNovo; for an update it returns Nothing, which is
        ' ignored.
        Dim Cod As Object = DBLogperformance.Grava(oCmd, Trans, obj.CurrentDB, bNovo, "WErroDuranteGravacaoDo")
        ' CInt converts the Decimal that SELECT @@IDENTITY yields into the Integer key.
        If bNovo Then obj._Cod = CInt(Cod)
    End Sub

    ''' <summary>
    ''' Deletes the row matching obj._Cod.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOLogperformance, Optional ByVal Trans As Object = Nothing)
        Dim oCmd As New SqlCommand("DELETE FROM LOGPERFORMANCE WHERE Cod = @Cod ")
        ' obj._Cod.Value throws InvalidOperationException for an object never saved, before any
        ' connection is opened.
        oCmd.Parameters.AddWithValue("@Cod", obj._Cod.Value)
        DBLogperformance.Grava(oCmd, Trans, obj.CurrentDB, False, "WErroDuranteRemocaoDo")
    End Sub

    ''' <summary>
    ''' Runs oCmd on Trans or on a transaction of its own. With bNovo the identity just generated is
    ''' returned. Errors are thrown after the connection opened here is released.
    ''' </summary>
    Private Shared Function Grava(ByVal oCmd As SqlCommand, ByVal Trans As Object, ByVal Database As eDatabases, ByVal bNovo As Boolean, ByVal MsgErro As String) As Object
        Dim Conn As SqlConnection = Nothing
        Dim Ex As ApplicationException = Nothing
        ' Trans is typed Object, so its Connection, Commit and Rollback are resolved late, at run
        ' time.
        Dim bTransExterna As Boolean = Trans IsNot Nothing
        Dim Retorno As Object = Nothing
        If bTransExterna Then
            Conn = Trans.Connection
        Else
            Try
                Conn = DBControl.GetDBConnection(Database)
            Catch exConexao As Exception
                ' A failed connection is wrapped and thrown at once; no transaction exists yet to
                ' undo.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOGPERFORMANCESingular")), exConexao)
            End Try
            ' A local transaction keeps the statement and the later SELECT @@IDENTITY on one
            ' connection and commits them together.
            Trans = Conn.BeginTransaction
        End If
        Try
            oCmd.Connection = Conn
            oCmd.Transaction = Trans
            oCmd.ExecuteNonQuery()
            If bNovo Then
                ' The INSERT's parameters are cleared before the command is reused for the
                ' identity query on the same connection and transaction.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT @@IDENTITY"
                Retorno = oCmd.ExecuteScalar
            End If
            ' A transaction passed in is left for the caller to commit or roll back, even after an
            ' error.
            If Not bTransExterna Then Trans.Commit()
        Catch ex1 As Exception
            ' Trans.Connection is Nothing once a SqlTransaction has ended, so this test skips
            ' Rollback on a transaction that is already finished.
            If Not bTransExterna AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback()
            Ex = New ApplicationException(String.Format(ML.Valor(MsgErro), ML.Valor("TabLOGPERFORMANCESingular")), ex1)
        Finally
            oCmd.Dispose()
        End Try
        ' Releasing outside the Try runs on both success and failure, and the wrapped error is
        ' thrown only after the connection is returned.
        If Not bTransExterna Then DBControl.ReleaseDBConnection(Conn)
        If Not Ex Is Nothing Then Throw Ex
        Return Retorno
    End Function

    Private Shared Function Consulta(ByVal oCmd As SqlCommand, ByVal Trans As Object, ByVal Database As eDatabases) As DataTable
        Dim Conn As SqlConnection = Nothing
        Dim Ex As ApplicationException = Nothing
        Dim DT As New DataTable
        ' Reads opened here run without a transaction, unlike the writes in Grava.
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(Database)
            Catch exConexao As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOGPERFORMANCESingular")), exConexao)
            End Try
        Else
            Conn = Trans.Connection
        End If
        Try
            oCmd.Connection = Conn
            ' With a caller's transaction the command must be enlisted, since SqlClient refuses a
            ' command on a connection with a pending transaction unless its Transaction is set.
            If Not Trans Is Nothing Then oCmd.Transaction = Trans
            Using DA As New SqlDataAdapter(oCmd)
                DA.Fill(DT)
            End Using
        Catch ex1 As Exception
            ' A failure while filling is wrapped with WErroDuranteCargaDo, and the partly filled
            ' DataTable is discarded.
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLOGPERFORMANCESingular")), ex1)
        Finally
            oCmd.Dispose()
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)
        If Not Ex Is Nothing Then Throw Ex
        Return DT
    End Function

    ''' <summary>
    ''' Each filter that is set adds WHERE if it is the first condition and AND otherwise. A
    ''' Nothing Filtro adds no conditions. Equipamento is compared with LIKE, as given.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroLogperformance, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro Is Nothing Then Return
        With Filtro
            ' Each entry pairs a filter value, boxed with CObj so an unset Nullable becomes
            ' Nothing, with its condition and parameter name; the list order fixes the order of
            ' conditions in the SQL, and an empty Equipamento is turned into Nothing.
            For Each f In {Tuple.Create(CObj(.Cod), "P.Cod = @Cod", "@Cod"), Tuple.Create(CObj(.CodI), "P.Cod >= @CodI", "@CodI"), Tuple.Create(CObj(.CodF), "P.Cod <= @CodF", "@CodF"),
                           Tuple.Create(CObj(.CodUsuario), "P.Cod_Usuario = @CodUsuario", "@CodUsuario"), Tuple.Create(CObj(.CodUsuarioI), "P.Cod_Usuario >= @CodUsuarioI", "@CodUsuarioI"), Tuple.Create(CObj(.CodUsuarioF), "P.Cod_Usuario <= @CodUsuarioF", "@CodUsuarioF"),
                           Tuple.Create(CObj(.Codprocesso), "P.CodProcesso = @Codprocesso", "@Codprocesso"), Tuple.Create(CObj(.CodprocessoI), "P.CodProcesso >= @CodprocessoI", "@CodprocessoI"), Tuple.Create(CObj(.CodprocessoF), "P.CodProcesso <= @CodprocessoF", "@CodprocessoF"),
                           Tuple.Create(CObj(.Datahorafinal), "P.DataHoraFinal = @Datahorafinal", "@Datahorafinal"), Tuple.Create(CObj(.DatahorafinalI), "P.DataHoraFinal >= @DatahorafinalI", "@DatahorafinalI"), Tuple.Create(CObj(.DatahorafinalF), "P.DataHoraFinal <= @DatahorafinalF", "@DatahorafinalF"),
                           Tuple.Create(CObj(.Datahorainicial), "P.DataHoraInicial = @Datahorainicial", "@Datahorainicial"), Tuple.Create(CObj(.DatahorainicialI), "P.DataHoraInicial >= @DatahorainicialI", "@DatahorainicialI"), Tuple.Create(CObj(.DatahorainicialF), "P.DataHoraInicial <= @DatahorainicialF", "@DatahorainicialF"),
                           Tuple.Create(CObj(If(String.IsNullOrEmpty(.Equipamento), Nothing, .Equipamento)), "P.Equipamento LIKE @Equipamento", "@Equipamento"),
                           Tuple.Create(CObj(.Sessao), "P.Sessao = @Sessao", "@Sessao"), Tuple.Create(CObj(.SessaoI), "P.Sessao >= @SessaoI", "@SessaoI"), Tuple.Create(CObj(.SessaoF), "P.Sessao <= @SessaoF", "@SessaoF")}
                ' Unset filters add nothing, so an empty Equipamento is skipped instead of
                ' producing LIKE ''.
                If f.Item1 Is Nothing Then Continue For
                ' The spaces on both sides keep the condition apart from text already in sb and
                ' from text appended after it, such as GROUP BY.
                sb.Append(If(bWhere, " AND ", " WHERE "))
                bWhere = True
                sb.Append(f.Item2)
                ' AddWithValue takes the SQL type from the boxed value: Int32, DateTime or, for
                ' Equipamento, String.
                oCmd.Parameters.AddWithValue(f.Item3, f.Item1)
            Next
        End With
    End Sub

    Protected Shared Function SqlSelect() As String
        ' The alias P is what every condition in MontaFiltros refers to, and the trailing space
        ' lets WHERE follow directly.
        Return "SELECT P.Cod, P.Cod_Usuario, P.CodProcesso, P.DataHoraInicial, P.DataHoraFinal, P.Equipamento, P.Sessao FROM LOGPERFORMANCE P "
    End Function

    ''' <summary>
    ''' NULL columns become Nothing, and a NULL Equipamento becomes String.Empty. Runs loaded are
    ''' already stored, so Logar is left False.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As DataRow, ByRef obj As BOLogperformance)
        ' IsNull is tested before each cast because a DBNull cannot be cast to a Nullable.
        obj._Cod = If(oDR.IsNull("Cod"), Nothing, CType(oDR("Cod"), Integer?))
        obj._CodUsuario = If(oDR.IsNull("Cod_Usuario"), Nothing, CType(oDR("Cod_Usuario"), Integer?))
        obj._Codprocesso = If(oDR.IsNull("CodProcesso"), Nothing, CType(oDR("CodProcesso"), Integer?))
        obj._Datahorainicial = If(oDR.IsNull("DataHoraInicial"), Nothing, CType(oDR("DataHoraInicial"), DateTime?))
        obj._Datahorafinal = If(oDR.IsNull("DataHoraFinal"), Nothing, CType(oDR("DataHoraFinal"), DateTime?))
        obj._Equipamento = If(oDR.IsNull("Equipamento"), String.Empty, CStr(oDR("Equipamento")))
        obj._Sessao = If(oDR.IsNull("Sessao"), Nothing, CType(oDR("Sessao"), Integer?))
    End Sub

End Class
