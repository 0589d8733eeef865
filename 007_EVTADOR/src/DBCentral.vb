' Reads, filters, saves and deletes rows of the CENTRAIS table, mapping each row to a BOCentral
' object, and keeps a shared code-to-name cache. SqlSelect supplies the column list, MontaFiltros
' appends WHERE conditions and their parameters to the same command, and CarregaDR copies one
' reader row into the object's fields. Each public method either opens its own connection through
' DBControl and releases it at the end, or uses the connection of a caller-supplied transaction
' and leaves it open. Salva and Remove also write to a history CENTRAIS table in the
' DBControl.UserDW database, optionally through a linked server, inside the same transaction.
' After either of them succeeds, the cache is cleared.
Imports System.Data.SqlClient
Imports SyleNia
Imports System.Text
Imports TeldeRex

''' <summary>
''' Every method shown is Shared. Each one wraps database errors in an ApplicationException and
''' releases any connection it opened before throwing.
''' </summary>
Public Class DBCentral
#Region "Variáveis"
    Friend BOCentral As Object
    
    'Cache para Descrição (De Para)
    Public Shared Cache As Dictionary(Of Integer, BOCentral) = Nothing
#End Region

#Region "Metodos Herdados"
    ''' <summary>
    ''' Returns the Nome of the row with the given code. The first call, or the first call after a
    ''' reset, loads the whole table into Cache. Later calls are dictionary lookups with no database
    ''' access.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Cod_Central As Integer) As String
        If Cache Is Nothing Then
            ' Uses a default FiltroCentral with no row limit and no transaction, so CarregaArray
            ' opens and releases its own connection.
            Dim aItens As Array = DBCentral.CarregaArray(New FiltroCentral)
            Dim oCache As New Dictionary(Of Integer, BOCentral)
            ' For an empty result, LBound is 0 and UBound is -1, so the loop does not run. Cache
            ' then becomes an empty dictionary and every lookup throws until Salva or Remove
            ' resets it.
            For i As Integer = LBound(aItens, 1) To UBound(aItens, 1)
                Dim item As BOCentral = aItens(i)
                ' Value throws when a row has no COD_CENTRAL, and Add throws on a repeated code.
                ' Either way Cache stays Nothing and the next call tries again.
                oCache.Add(item.CodCentral.Value, item)
            Next
            ' Cache is assigned only after the dictionary is fully built, so callers never see a
            ' partly filled cache.
            Cache = oCache

            ' Recurses once. Cache is now set, so the second call takes the Else branch.
            Return Valor2Texto(Cod_Central)
        Else
            ' Item throws KeyNotFoundException when the code is not in the dictionary, for example
            ' a code inserted by another process after the cache was loaded.
            Return Cache.Item(Cod_Central).Nome
        End If
    End Function

#Region "CarregaArray"
    ''' <summary>
    ''' Returns every row matching Filtro as a BOCentral array, capped at nMaxReg rows when nMaxReg
    ''' is above zero. Trans is typed Object and is used through late binding. When it is given, it
    ''' must be a SqlTransaction; its connection is used and is not released here. A failure during
    ''' the query is held until the connection has been released, then thrown.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroCentral, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOCentral()
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim Array As New ArrayList
        Dim obj As BOCentral

        'Obtem objeto de conexao
        If Trans Is Nothing Then
            Try
                ' This method always connects to eDatabases.Producao, whereas Carrega, CarregaAK1
                ' and CarregaPadrao use obj.CurrentDB.
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("TurnoHorario: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' Trans is an Object, so Connection is resolved at run time. Passing anything without
            ' a Connection property fails here, before the Try.
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand

                'Monta SQL
                sSQL = New StringBuilder()
                sSQL.Append(SqlSelect)

                'SE TIVER TOP NOS PARAMETROS, SETA
                If nMaxReg > 0 Then
                    ' At this point the builder holds only SqlSelect's text, whose only "SELECT"
                    ' is the first word. For example, nMaxReg = 50 turns "SELECT\tP.ATIVO" into
                    ' "SELECT TOP 50\tP.ATIVO".
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' bWhere starts as False because SqlSelect ends at the FROM clause, so the first
                ' active filter opens with WHERE.
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                ' The command must be enlisted in the caller's transaction. SqlClient rejects a
                ' command that runs on a connection with an open transaction unless it is
                ' enlisted.
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader
                While oDR.Read
                    obj = New BOCentral
                    ' A new BOCentral is created for each row, because CarregaDR writes into the
                    ' object it is given.
                    CarregaDR(oDR, obj)
                    Array.Add(obj)
                End While
                oDR.Close()
                ' Clearing the variable stops the Catch handler from acting on a reader that is
                ' already closed.
                oDR = Nothing
            End Using
        Catch Exc As Exception
            ' The error is stored rather than thrown, so the connection release below still runs.
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException("Erro durante a carga do array de TurnoHorario. ", Exc)
        End Try

        ' The connection is released only when this method opened it. A caller's transaction keeps
        ' its connection.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If objException Is Nothing Then
            'Retorna Array de Objetos
            Return CType(Array.ToArray(GetType(BOCentral)), BOCentral())
        Else
            Throw objException
        End If
    End Function
#End Region

#Region "Carrega"
    ''' <summary>
    ''' Loads the row with the given code into obj and returns True, or returns False and leaves obj
    ''' unchanged when no row matches. obj must not be Nothing when Trans is Nothing, because its
    ''' CurrentDB picks the database.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOCentral, ByVal CodCentral As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim Exists As Boolean = False

        'Obtem objeto de conexao
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCENTRAISSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            'Monta SQL
            sSQL = New StringBuilder()
            sSQL.Append(SqlSelect)
            ' SqlSelect ends with "FROM CENTRAIS P " and a trailing space, so the WHERE clause can
            ' be appended directly.
            sSQL.Append("WHERE  P.COD_CENTRAL = @COD_CENTRAL ")

            Using oCmd As New SqlCommand(sSQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_CENTRAL", CodCentral)
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                'Executa Query
                oDR = oCmd.ExecuteReader
                ' Only the first row is read. Any further matching rows are ignored.
                If oDR.Read Then
                    Exists = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch Exc As Exception
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCENTRAISSingular")), Exc)
        End Try

        ' As in CarregaArray, only a connection opened here is released. The stored error is
        ' thrown after the release.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If objException Is Nothing Then
            Return Exists
        Else
            Throw objException
        End If
    End Function
#End Region

#Region "CarregaAK1"
    ''' <summary>
    ''' Loads by exact NOME rather than by code, with the same True/False contract as Carrega. The
    ''' function has no As clause, so callers receive the Boolean as an Object.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOCentral, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim Exists As Boolean = False

        'Obtem objeto de conexao
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCENTRAISSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand

                'Monta SQL
                sSQL = New StringBuilder()
                sSQL.Append(SqlSelect)
                ' Uses =, unlike the Nome filter in MontaFiltros, which uses LIKE. Wildcard
                ' characters here are therefore matched literally.
                sSQL.Append("WHERE  P.NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                'Executa Query
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    Exists = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch Exc As Exception
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCENTRAISSingular")), Exc)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If objException Is Nothing Then
            Return Exists
        Else
            Throw objException
        End If
    End Function
#End Region

#Region "Carrega Padrao"
    ''' <summary>
    ''' Loads the row flagged PADRAO = 1 into obj and returns whether one exists, as an Object like
    ''' CarregaAK1. The query has no ORDER BY, so when several rows are flagged, the query does not
    ''' fix which one is loaded.
    ''' </summary>
    Public Shared Function CarregaPadrao(ByRef obj As BOCentral, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim Exists As Boolean = False

        'Obtem objeto de conexao
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCENTRAISSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                'Monta SQL
                sSQL = New StringBuilder()
                sSQL.Append(SqlSelect)
                ' The column is unqualified, but the query reads only CENTRAIS P, so it resolves
                ' to P.PADRAO.
                sSQL.Append("WHERE  PADRAO = 1 ")

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                'Executa Query
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    Exists = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch Exc As Exception
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCENTRAISSingular")), Exc)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If objException Is Nothing Then
            Return Exists
        Else
            Throw objException
        End If
    End Function
#End Region

#Region "CarregaListaAK1Excecao"
    ''' <summary>
    ''' Fills oList.Items with name and code pairs for rows matching Filtro, sorted by name, leaving
    ''' out codes already in oExceptionList.Items. Both lists are used through late binding and must
    ''' expose an Items collection. The first must support Clear and Add; the second must hold
    ''' SyleNia.ListItem values.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroCentral, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        'Obtem objeto de conexao
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCENTRAISSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                'Monta SQL
                sSQL = New StringBuilder
                ' Builds its own two-column SELECT instead of using SqlSelect. It keeps the alias
                ' P, so MontaFiltros conditions still apply. TOP is placed here directly, with no
                ' Replace.
                sSQL.Append("SELECT	")
                If nMaxReg > 0 Then sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sSQL.Append("P.COD_CENTRAL, P.NOME ")
                sSQL.Append("FROM	CENTRAIS AS P ")

                ' bWhere comes back True if any filter was applied. That tells the exclusion
                ' clause below whether to start with WHERE or AND.
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                'Se Não Houver Lista de Excecoes, Nao Utiliza o Filtro
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    sSQL.Append(" P.COD_CENTRAL NOT IN ( ")
                    'Percorre a Lista e Monta Filtro
                    Dim itens As New StringBuilder
                    Dim item As SyleNia.ListItem
                    ' Each item's Value is written into the SQL text, separated by commas. For
                    ' example, Values 3 and 7 give " P.COD_CENTRAL NOT IN ( 3,7 ) ".
                    For Each item In oExceptionList.Items
                        If itens.Length > 0 Then itens.Append(",")
                        itens.Append(item.Value)
                    Next
                    sSQL.Append(itens.ToString)
                    sSQL.Append(" ) ")
                End If
                ' Sorts by the second selected column, P.NOME. Reordering the columns at the
                ' SELECT changes the sort key.
                sSQL.Append("ORDER BY 2 ")
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)

                'Executa Query
                oDR = oCmd.ExecuteReader
                ' The list is cleared only after the query has executed. A failed ExecuteReader
                ' leaves the old items in place, while a failure during reading leaves a partly
                ' filled list.
                oList.Items.Clear()
                'Lê
                While oDR.Read
                    ' Column 1 (NOME) is passed first and column 0 (COD_CENTRAL) second, each
                    ' converted to String.
                    oList.Items.Add(New SyleNia.ListItem(CType(oDR.Item(1), String), CType(oDR.Item(0), String)))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch Exc As Exception
            DBControl.FechaDataReader(oDR)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCENTRAISPlural")), Exc)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

        If Not objException Is Nothing Then
            Throw objException
        End If
    End Sub
#End Region


    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroCentral, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ATIVO = @Ativo ")
                ' Parameter names are fixed, so calling this twice on the same command would try
                ' to add the same names again.
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            ' In Visual Basic string comparison, Nothing equals String.Empty, so a Nothing CNPJ is
            ' skipped just like an empty one.
            If Filtro.CNPJ <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CNPJ LIKE @CNPJ ")
                oCmd.Parameters.AddWithValue("@CNPJ", Filtro.CNPJ)
            End If

            If Filtro.CodBairro.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO = @CodBairro ")
                oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro.Value)
            End If

            ' CodBairroI and CodBairroF are inclusive bounds and can be used alone or together.
            ' For example, 10 and 20 select COD_BAIRRO from 10 through 20, and they combine with
            ' CodBairro if that is also set.
            If Filtro.CodBairroI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO >= @CodBairroI ")
                oCmd.Parameters.AddWithValue("@CodBairroI", Filtro.CodBairroI.Value)
            End If

            If Filtro.CodBairroF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO <= @CodBairroF ")
                oCmd.Parameters.AddWithValue("@CodBairroF", Filtro.CodBairroF.Value)
            End If

            If Filtro.CodCentral.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL = @CodCentral ")
                oCmd.Parameters.AddWithValue("@CodCentral", Filtro.CodCentral.Value)
            End If

            ' The same inclusive range rule applies to COD_CENTRAL.
            If Filtro.CodCentralI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL >= @CodCentralI ")
                oCmd.Parameters.AddWithValue("@CodCentralI", Filtro.CodCentralI.Value)
            End If

            If Filtro.CodCentralF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL <= @CodCentralF ")
                oCmd.Parameters.AddWithValue("@CodCentralF", Filtro.CodCentralF.Value)
            End If

            If Filtro.Endereco <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ENDERECO LIKE @Endereco ")
                oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
            End If

            If Filtro.IE <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.IE LIKE @IE ")
                oCmd.Parameters.AddWithValue("@IE", Filtro.IE)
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

            If Filtro.Numeral <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NUMERAL LIKE @Numeral ")
                oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
            End If

            If Filtro.Padrao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PADRAO = @Padrao ")
                oCmd.Parameters.AddWithValue("@Padrao", Filtro.Padrao.Value)
            End If

            If Filtro.RazaoSocial <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.RAZAO_SOCIAL LIKE @RazaoSocial ")
                oCmd.Parameters.AddWithValue("@RazaoSocial", Filtro.RazaoSocial)
            End If

            If Filtro.Telefone <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TELEFONE LIKE @Telefone ")
                oCmd.Parameters.AddWithValue("@Telefone", Filtro.Telefone)
            End If

            ' IsNullOrEmpty has the same effect as the <> String.Empty checks above.
            If Not String.IsNullOrEmpty(Filtro.Cnes) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CNES LIKE @CNES ")
                oCmd.Parameters.AddWithValue("@CNES", Filtro.Cnes)
            End If

            If Filtro.InfoGPS.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' No parameter is used here. True gives "P.INFO_GPS IS NOT NULL" and False gives
                ' "P.INFO_GPS IS  NULL", which selects rows with or without GPS data.
                sb.AppendFormat(" P.INFO_GPS IS {0} NULL  ", IIf(Filtro.InfoGPS.Value, "NOT", ""))
            End If
        End If

    End Sub


#Region "SqlSelect"
    ''' <summary>
    ''' Returns the shared column list with alias P and no WHERE clause, ending in a space so
    ''' callers can append conditions. CarregaDR reads columns by these names, so any column it
    ''' reads must stay listed here. CarregaArray's TOP relies on the text starting with "SELECT".
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sSQL As New StringBuilder

        sSQL.Append("SELECT	P.ATIVO ")
        sSQL.Append("	,P.CNPJ ")
        sSQL.Append("	,P.COD_BAIRRO ")
        sSQL.Append("	,P.COD_CENTRAL ")
        sSQL.Append("	,P.ENDERECO ")
        sSQL.Append("	,P.IE ")
        sSQL.Append("	,P.LOGOTIPO ")
        sSQL.Append("	,P.NOME ")
        sSQL.Append("	,P.NUMERAL ")
        sSQL.Append("	,P.PADRAO ")
        sSQL.Append("	,P.RAZAO_SOCIAL ")
        sSQL.Append("	,P.TELEFONE ")
        ' TSTAMP is a rowversion cast to INT so it fits the Integer? field in BOCentral. Salva
        ' compares it with CAST([TSTAMP] AS INT) for its concurrency check, so these two
        ' casts must be changed together.
        sSQL.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        sSQL.Append("	,P.CNES ")
        sSQL.Append("	,P.INFO_GPS ")
        sSQL.Append("FROM	CENTRAIS P ")

        Return sSQL.ToString

    End Function
#End Region

#Region "CarregaDR"
    ''' <summary>
    ''' Copies the current reader row into obj's underscore fields. NULL text columns become
    ''' String.Empty, and NULL numeric, boolean, binary and GPS columns become Nothing.
    ''' ParametrosSqlCommand writes empty strings back as NULL, so a load-then-save round trip keeps
    ''' NULLs as NULL.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOCentral)
        If oDR.Item("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = CType(oDR.Item("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If

        If oDR.Item("CNPJ") IsNot DBNull.Value Then
            obj._CNPJ = CType(oDR.Item("CNPJ"), String)
        Else
            obj._CNPJ = String.Empty
        End If

        If oDR.Item("COD_BAIRRO") IsNot DBNull.Value Then
            obj._CodBairro = CType(oDR.Item("COD_BAIRRO"), Integer?)
        Else
            obj._CodBairro = Nothing
        End If

        If oDR.Item("COD_CENTRAL") IsNot DBNull.Value Then
            obj._CodCentral = CType(oDR.Item("COD_CENTRAL"), Integer?)
        Else
            obj._CodCentral = Nothing
        End If

        If oDR.Item("ENDERECO") IsNot DBNull.Value Then
            obj._Endereco = CType(oDR.Item("ENDERECO"), String)
        Else
            obj._Endereco = String.Empty
        End If

        If oDR.Item("IE") IsNot DBNull.Value Then
            obj._IE = CType(oDR.Item("IE"), String)
        Else
            obj._IE = String.Empty
        End If

        ' DirectCast requires the column to come back as a Byte array, so it must stay a binary
        ' column.
        If oDR.Item("LOGOTIPO") IsNot DBNull.Value Then
            obj._Logotipo = DirectCast(oDR.Item("LOGOTIPO"), Byte())
        Else
            obj._Logotipo = Nothing
        End If

        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR.Item("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If

        If oDR.Item("NUMERAL") IsNot DBNull.Value Then
            obj._Numeral = CType(oDR.Item("NUMERAL"), String)
        Else
            obj._Numeral = String.Empty
        End If

        If oDR.Item("PADRAO") IsNot DBNull.Value Then
            obj._Padrao = CType(oDR.Item("PADRAO"), Boolean?)
        Else
            obj._Padrao = Nothing
        End If

        If oDR.Item("RAZAO_SOCIAL") IsNot DBNull.Value Then
            obj._RazaoSocial = CType(oDR.Item("RAZAO_SOCIAL"), String)
        Else
            obj._RazaoSocial = String.Empty
        End If

        If oDR.Item("TELEFONE") IsNot DBNull.Value Then
            obj._Telefone = CType(oDR.Item("TELEFONE"), String)
        Else
            obj._Telefone = String.Empty
        End If

        ' The column arrives already cast to INT by SqlSelect, so it fits Integer?.
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

        If oDR.Item("CNES") IsNot DBNull.Value Then
            obj._Cnes = CType(oDR.Item("CNES"), String)
        Else
            obj._Cnes = String.Empty
        End If

        If oDR.Item("INFO_GPS") IsNot DBNull.Value Then
            ' INFO_GPS is stored as text. Its format is whatever BOInfoGPS.Serialize writes and
            ' Deserialize reads.
            obj._InfoGPS = BOInfoGPS.Deserialize(CStr(oDR.Item("INFO_GPS")))
        Else
            obj._InfoGPS = Nothing
        End If

    End Sub
#End Region

#End Region

#Region "Salva"
    ''' <summary>
    ''' Inserts when obj has no CodCentral, and otherwise updates under the TSTAMP check. Either
    ''' way, the same row is then written to the history CENTRAIS table in the same transaction.
    ''' bExternTrans is True when the caller supplied Trans.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOCentral, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim bInsert As Boolean
        Dim sSQL As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim bExternTrans As Boolean

        'Obtem objeto de conexao
        If Trans Is Nothing Then
            bExternTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCENTRAISSingular")), ex)
            End Try
        Else
            bExternTrans = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            ' When the caller supplies no transaction, this method opens one so that the CENTRAIS
            ' write and the history write commit or roll back together.
            If Not bExternTrans Then Trans = oConn.BeginTransaction

            Using oCmd As New SqlCommand

                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                ' SQL Server expects XACT_ABORT ON for data changes against a linked server inside
                ' a transaction. It also makes any run-time error roll back the whole transaction,
                ' which the Catch blocks allow for when they check Trans.Connection.
                If DBControl.UtilizarLinkServer Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If

                sSQL = New StringBuilder

                ' A missing code means the object has never been saved, so it is inserted. Any
                ' code present means an update.
                If Not obj._CodCentral.HasValue Then
                    bInsert = True
                    ' COD_CENTRAL is not in the insert list because the database generates it. The
                    ' new value is read back after the insert.
                    sSQL.Append("INSERT INTO CENTRAIS( ")
                    sSQL.Append("	ATIVO ")
                    sSQL.Append("	,CNPJ ")
                    sSQL.Append("	,COD_BAIRRO ")
                    sSQL.Append("	,ENDERECO ")
                    sSQL.Append("	,IE ")
                    sSQL.Append("	,LOGOTIPO ")
                    sSQL.Append("	,NOME ")
                    sSQL.Append("	,NUMERAL ")
                    sSQL.Append("	,PADRAO ")
                    sSQL.Append("	,RAZAO_SOCIAL ")
                    sSQL.Append("	,TELEFONE ")
                    sSQL.Append("	,CNES ")
                    sSQL.Append("	,INFO_GPS ")
                    sSQL.Append(") VALUES ( ")
                    sSQL.Append("	@ATIVO ")
                    sSQL.Append("	,@CNPJ ")
                    sSQL.Append("	,@COD_BAIRRO ")
                    sSQL.Append("	,@ENDERECO ")
                    sSQL.Append("	,@IE ")
                    sSQL.Append("	,@LOGOTIPO ")
                    sSQL.Append("	,@NOME ")
                    sSQL.Append("	,@NUMERAL ")
                    sSQL.Append("	,@PADRAO ")
                    sSQL.Append("	,@RAZAO_SOCIAL ")
                    sSQL.Append("	,@TELEFONE ")
                    sSQL.Append("	,@CNES ")
                    sSQL.Append("	,@INFO_GPS ")
                    sSQL.Append(") ")
                Else
                    sSQL.Append("UPDATE CENTRAIS SET ")
                    sSQL.Append("	ATIVO = @ATIVO ")
                    sSQL.Append("	,CNPJ = @CNPJ ")
                    sSQL.Append("	,COD_BAIRRO = @COD_BAIRRO ")
                    sSQL.Append("	,ENDERECO = @ENDERECO ")
                    sSQL.Append("	,IE = @IE ")
                    sSQL.Append("	,LOGOTIPO = @LOGOTIPO ")
                    sSQL.Append("	,NOME = @NOME ")
                    sSQL.Append("	,NUMERAL = @NUMERAL ")
                    sSQL.Append("	,PADRAO = @PADRAO ")
                    sSQL.Append("	,RAZAO_SOCIAL = @RAZAO_SOCIAL ")
                    sSQL.Append("	,TELEFONE = @TELEFONE ")
                    sSQL.Append("	,CNES = @CNES ")
                    sSQL.Append("	,INFO_GPS = @INFO_GPS ")
                    sSQL.Append("WHERE	COD_CENTRAL = @COD_CENTRAL ")
                    ' The update matches only while the stored stamp still equals the one loaded
                    ' into obj. If another save changed the row in the meantime, no row matches.
                    sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                    oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                End If
                ' @COD_CENTRAL is added only when obj already has a code, which suits both
                ' statements: the insert never references it.
                ParametrosSqlCommand(oCmd, obj)
                oCmd.CommandText = sSQL.ToString
                ' Zero rows means the update found no row with this code and stamp. The error is
                ' stored and any transaction opened here is rolled back. Exit Try then goes
                ' through Finally, and the Throw at the end of the method raises the error. With a
                ' caller's transaction, nothing is rolled back here.
                If oCmd.ExecuteNonQuery = 0 Then
                    objException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCENTRAISSingular")))
                    If Not bExternTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If

                ' Names the history table either by four parts through the SAPH_Historico linked
                ' server or by three parts on the same server. For example, a UserDW of "DW" gives
                ' "DW.dbo.CENTRAIS" or "SAPH_Historico.DW.dbo.CENTRAIS".
                Dim sTabelaNoTransacional As String
                If DBControl.UtilizarLinkServer Then
                    sTabelaNoTransacional = String.Format("SAPH_Historico.{0}.dbo.CENTRAIS", DBControl.UserDW)
                Else
                    sTabelaNoTransacional = String.Format("{0}.dbo.CENTRAIS", DBControl.UserDW)
                End If

                sSQL = New StringBuilder

                If bInsert Then
                    ' Clears the insert's parameters so the identity query runs with none, and so
                    ' ParametrosSqlCommand can add them again, now including @COD_CENTRAL.
                    oCmd.Parameters.Clear()

                    'Recupera o ID gerado
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' @@IDENTITY is read on the same connection and transaction right after the
                    ' insert. ExecuteScalar returns it as a number, which CType converts to
                    ' Integer before the history insert needs @COD_CENTRAL.
                    obj._CodCentral = CType(oCmd.ExecuteScalar, Integer)

                    ' The column order differs from the main insert, but each value binds by
                    ' parameter name, so only the names must match.
                    sSQL.Append(String.Format("INSERT INTO {0}(ATIVO, COD_BAIRRO, COD_CENTRAL, ENDERECO, NOME, NUMERAL, PADRAO, TELEFONE, CNPJ, IE, LOGOTIPO, RAZAO_SOCIAL, CNES, INFO_GPS ", sTabelaNoTransacional))
                    sSQL.Append(") VALUES ( ")
                    sSQL.Append("	@ATIVO ")
                    sSQL.Append("	,@COD_BAIRRO ")
                    sSQL.Append("	,@COD_CENTRAL ")
                    sSQL.Append("	,@ENDERECO ")
                    sSQL.Append("	,@NOME ")
                    sSQL.Append("	,@NUMERAL ")
                    sSQL.Append("	,@PADRAO ")
                    sSQL.Append("	,@TELEFONE ")
                    sSQL.Append("	,@CNPJ ")
                    sSQL.Append("	,@IE ")
                    sSQL.Append("	,@LOGOTIPO ")
                    sSQL.Append("	,@RAZAO_SOCIAL ")
                    sSQL.Append("	,@CNES ")
                    sSQL.Append("	,@INFO_GPS ")
                    sSQL.Append(") ")
                Else
                    ' Clearing removes @TSTAMP and the earlier values. The history update has no
                    ' stamp check and gets a fresh set of parameters.
                    oCmd.Parameters.Clear()
                    'Update
                    sSQL.Append(String.Format("UPDATE {0} SET ", sTabelaNoTransacional))
                    sSQL.Append("	ATIVO = @ATIVO ")
                    sSQL.Append("	,CNPJ = @CNPJ ")
                    sSQL.Append("	,COD_BAIRRO = @COD_BAIRRO ")
                    sSQL.Append("	,ENDERECO = @ENDERECO ")
                    sSQL.Append("	,IE = @IE ")
                    sSQL.Append("	,LOGOTIPO = @LOGOTIPO ")
                    sSQL.Append("	,NOME = @NOME ")
                    sSQL.Append("	,NUMERAL = @NUMERAL ")
                    sSQL.Append("	,PADRAO = @PADRAO ")
                    sSQL.Append("	,RAZAO_SOCIAL = @RAZAO_SOCIAL ")
                    sSQL.Append("	,TELEFONE = @TELEFONE ")
                    sSQL.Append("	,CNES = @CNES ")
                    sSQL.Append("	,INFO_GPS = @INFO_GPS ")
                    sSQL.Append("WHERE	COD_CENTRAL = @COD_CENTRAL ")
                End If
                ParametrosSqlCommand(oCmd, obj)
                oCmd.CommandText = sSQL.ToString
                ' A history write that changes no rows, for example an update when no history row
                ' exists for this code, fails the whole save. Any transaction opened here is
                ' rolled back, so CENTRAIS is left unchanged too.
                If oCmd.ExecuteNonQuery = 0 Then
                    objException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabCENTRAISSingular")))
                    If Not bExternTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CENTRAIS WHERE COD_CENTRAL = @COD_CENTRAL"
                oCmd.Parameters.AddWithValue("@COD_CENTRAL", obj._CodCentral.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            ' Only a transaction opened here is committed. A caller's transaction is left for the
            ' caller to commit or roll back.
            If Not bExternTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The cache is cleared so the next Valor2Texto reloads names. With a caller's
            ' transaction, this happens before that transaction commits.
            Cache = Nothing

        Catch ex As SqlException
            ' Either duplicate-key error number is reported as a repeated entry, with the message
            ' naming the NOME column.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                objException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCENTRAISSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmCentraisColNOME"))), ex)
            Else
                objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCENTRAISSingular")), ex)
            End If
            If Not bExternTrans AndAlso Trans IsNot Nothing Then
                ' After the server has already rolled back, for example under XACT_ABORT, the
                ' SqlTransaction loses its Connection and calling Rollback would throw. The check
                ' skips Rollback in that case, but Dispose still runs.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Finally still runs after this Throw, resetting a failed insert's code and stamp and
            ' releasing the connection.
            Throw objException
        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCENTRAISSingular")), ex)
            If Not bExternTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw objException
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bInsert AndAlso objException IsNot Nothing Then obj._CodCentral = Nothing : obj._Tstamp = Nothing
            ' Only a connection opened by this method is released.
            If Not bExternTrans Then DBControl.ReleaseDBConnection(oConn)
        End Try
        ' Reached with an error only on the zero-rows paths, because both Catch blocks throw
        ' themselves.
        If Not objException Is Nothing Then Throw objException

    End Sub

#Region "ParametrosSqlCommand"
    ''' <summary>
    ''' Adds one parameter per column from obj's fields. Empty strings and missing values become
    ''' DBNull with an explicit SqlDbType. The command must not already hold parameters with these
    ''' names, which is why Salva clears them before its second call.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOCentral)
        With oCmd
            If obj._CodCentral.HasValue Then
                .Parameters.AddWithValue("@COD_CENTRAL", obj._CodCentral.Value)
            End If

            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                ' AddWithValue cannot infer a column type from DBNull, so null parameters are
                ' added with an explicit type and then given DBNull.
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters.Item("@ATIVO").Value = DBNull.Value
            End If

            If obj._CNPJ <> String.Empty Then
                .Parameters.AddWithValue("@CNPJ", obj._CNPJ)
            Else
                .Parameters.Add("@CNPJ", SqlDbType.VarChar)
                .Parameters.Item("@CNPJ").Value = DBNull.Value
            End If

            If obj._CodBairro.HasValue Then
                .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
            Else
                .Parameters.Add("@COD_BAIRRO", SqlDbType.Int)
                .Parameters.Item("@COD_BAIRRO").Value = DBNull.Value
            End If

            If obj._Endereco <> String.Empty Then
                .Parameters.AddWithValue("@ENDERECO", obj._Endereco)
            Else
                .Parameters.Add("@ENDERECO", SqlDbType.VarChar)
                .Parameters.Item("@ENDERECO").Value = DBNull.Value
            End If

            If obj._IE <> String.Empty Then
                .Parameters.AddWithValue("@IE", obj._IE)
            Else
                .Parameters.Add("@IE", SqlDbType.VarChar)
                .Parameters.Item("@IE").Value = DBNull.Value
            End If

            If Not obj._Logotipo Is Nothing Then
                .Parameters.AddWithValue("@LOGOTIPO", obj._Logotipo)
            Else
                ' A missing logo is sent as a typed Image NULL, matching the binary column that
                ' CarregaDR reads as a Byte array.
                .Parameters.Add("@LOGOTIPO", SqlDbType.Image)
                .Parameters.Item("@LOGOTIPO").Value = DBNull.Value
            End If

            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters.Item("@NOME").Value = DBNull.Value
            End If

            If obj._Numeral <> String.Empty Then
                .Parameters.AddWithValue("@NUMERAL", obj._Numeral)
            Else
                .Parameters.Add("@NUMERAL", SqlDbType.VarChar)
                .Parameters.Item("@NUMERAL").Value = DBNull.Value
            End If

            If obj._Padrao.HasValue Then
                .Parameters.AddWithValue("@PADRAO", obj._Padrao.Value)
            Else
                .Parameters.Add("@PADRAO", SqlDbType.Bit)
                .Parameters.Item("@PADRAO").Value = DBNull.Value
            End If

            If obj._RazaoSocial <> String.Empty Then
                .Parameters.AddWithValue("@RAZAO_SOCIAL", obj._RazaoSocial)
            Else
                .Parameters.Add("@RAZAO_SOCIAL", SqlDbType.VarChar)
                .Parameters.Item("@RAZAO_SOCIAL").Value = DBNull.Value
            End If

            If obj._Telefone <> String.Empty Then
                .Parameters.AddWithValue("@TELEFONE", obj._Telefone)
            Else
                .Parameters.Add("@TELEFONE", SqlDbType.VarChar)
                .Parameters.Item("@TELEFONE").Value = DBNull.Value
            End If

            If Not String.IsNullOrEmpty(obj._Cnes) Then
                .Parameters.AddWithValue("@CNES", obj._Cnes)
            Else
                .Parameters.Add("@CNES", SqlDbType.VarChar)
                .Parameters.Item("@CNES").Value = DBNull.Value
            End If

            If obj._InfoGPS IsNot Nothing Then
                ' The GPS object is stored as the text produced by BOInfoGPS.Serialize, which
                ' CarregaDR later passes to Deserialize.
                .Parameters.AddWithValue("@INFO_GPS", BOInfoGPS.Serialize(obj._InfoGPS))
            Else
                .Parameters.Add("@INFO_GPS", SqlDbType.VarChar)
                .Parameters.Item("@INFO_GPS").Value = DBNull.Value
            End If
        End With
    End Sub
#End Region

#End Region

#Region "Remove"
    ''' <summary>
    ''' Deletes the CENTRAIS row for obj's code, then the history row, in one transaction. A
    ''' transaction is opened here when the caller gives none. obj must have a code: a missing one
    ''' makes .Value throw inside the Try, and that is reported as a removal error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOCentral, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim bExternTrans As Boolean

        'Obtem objeto de conexao
        If Trans Is Nothing Then
            bExternTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCENTRAISSingular")), ex)
            End Try
        Else
            bExternTrans = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            ' The transaction ensures that if the history delete fails, the main delete is rolled
            ' back too.
            If Not bExternTrans Then Trans = oConn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)
                With oCmd
                    If DBControl.UtilizarLinkServer Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If

                    sSQL = New StringBuilder

                    sSQL.Append("DELETE FROM CENTRAIS ")
                    sSQL.Append("WHERE	COD_CENTRAL = @COD_CENTRAL ")
                    .Parameters.AddWithValue("@COD_CENTRAL", obj._CodCentral.Value)
                    .CommandText = sSQL.ToString
                    ' The affected-row count is not checked, so a code that no longer exists still
                    ' goes on to the history delete and commit.
                    .ExecuteNonQuery()

                    ' Deleta Historico se existir
                    'Monta DELETE SQL
                    sSQL = New StringBuilder

                    If DBControl.UtilizarLinkServer Then
                        ' The table name fills {1} and the code fills {0} as a numeric literal.
                        ' Table naming follows the same linked-server choice as Salva.
                        sSQL.Append(String.Format("DELETE FROM {1} WHERE COD_CENTRAL = {0} ", obj._CodCentral.Value, String.Format("SAPH_Historico.{0}.dbo.CENTRAIS", DBControl.UserDW)))
                    Else
                        sSQL.Append(String.Format("DELETE FROM {1} WHERE COD_CENTRAL = {0} ", obj._CodCentral.Value, String.Format("{0}.dbo.CENTRAIS", DBControl.UserDW)))
                    End If

                    .CommandText = sSQL.ToString
                    ' Zero rows is accepted here, since the history row may not exist.
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Clears the cache so a removed code is no longer returned by Valor2Texto once the
            ' names are reloaded.
            Cache = Nothing

        Catch FKExc As SqlException
            ' SQL_POSSUI_DEPENDENCIAS gets its own message, since a row still referenced by other
            ' tables cannot be deleted. Every other SQL error gets the generic removal message.
            If FKExc.Number = SQL_POSSUI_DEPENDENCIAS Then
                objException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCENTRAISSingular")), FKExc)
            Else
                objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCENTRAISSingular")), FKExc)
            End If
            If Not bExternTrans AndAlso Trans IsNot Nothing Then
                ' As in Salva, Rollback runs only while the transaction still has its connection.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch Exc As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCENTRAISSingular")), Exc)
            If Not bExternTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Unlike Salva, the Catch blocks here do not throw, so the connection is released first
        ' and the stored error is thrown afterwards.
        If Not bExternTrans Then DBControl.ReleaseDBConnection(oConn)
        If Not objException Is Nothing Then Throw objException
    End Sub
#End Region

End Class
