' Reads and writes rows of the QUESTOES_GRUPOS_SERVICOS_APOIO table, each holding a
' COD_QUESTAO_GRUPO and COD_SERVICO pair under its own identity key, and maps them onto
' BOQuestaoGrupoServicoApoio objects. Every public method takes an optional Trans. When it is
' Nothing, the method gets its own connection from DBControl and hands it back at the end;
' otherwise it runs on Trans.Connection and leaves the transaction to the caller. The read methods
' share the column list from SqlSelect, add conditions through MontaFiltros and fill objects
' through CarregaDR. Salva and Remove begin their own transaction when none is given, and Salva
' uses TSTAMP as a concurrency check, so an object is loaded or saved before it is updated.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex
Imports SyleNia

''' <summary>
''' Holds only Shared members and no state, so calls are independent of each other; a shared
''' connection or transaction reaches them only through the Trans argument.
''' </summary>
Public Class DBQuestaoGrupoServicoApoio

#Region "Métodos de Carga de Objeto"
    ''' <summary>
    ''' Este método é responsável por carregar o objeto BOQuestaoGrupoServicoApoio
    ''' </summary>
    ''' <param name="CodQuestaoGrupoServicoApoio">Passar parâmetro da PK</param>
    ''' <param name="Trans">Objeto de transação</param>
    ''' <returns>Retorna uma instância de BOQuestaoGrupoServicoApoio </returns>
    Public Shared Function Carrega(ByRef obj As BOQuestaoGrupoServicoApoio, ByVal CodQuestaoGrupoServicoApoio As Integer, ByVal Optional Trans As Object = Nothing) As Boolean
        ' Looks up one row by the identity key and copies it into the caller's obj, which must
        ' already be an instance because CarregaDR writes its fields. Returns True when a row was
        ' found, and False with obj untouched when none was.
        Dim oDB As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim Carregou As Boolean = False

        ' With no Trans, the connection is obtained here and belongs to this call; with a Trans,
        ' its Connection is borrowed and not released here. A connection failure is rethrown at
        ' once, before any query runs.
        If Trans Is Nothing Then
            'Conectar ao banco
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            ' Trans is late bound, so it must expose Connection; an error here falls outside the
            ' Try below and is not wrapped.
            oDB = Trans.Connection
        End If

        Try
            sb = New StringBuilder()
            sb.Append(SqlSelect)
            sb.Append("WHERE  COD_QUESTAO_GRUPO_SERVICO_APOIO = @COD_QUESTAO_GRUPO_SERVICO_APOIO ")

            Using oCmd As New SqlCommand(sb.ToString, oDB)
                oCmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO_SERVICO_APOIO", CodQuestaoGrupoServicoApoio)
                ' A command on a connection with a pending local transaction must be enlisted in
                ' it, so Trans must be a SqlTransaction; any other type fails this cast inside the
                ' Try and comes back as the wrapped load error.
                If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader()

                ' Only the first row returned is copied into obj.
                If oDR.Read() Then
                    Carregou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' The reader may still be open or Nothing at this point. The error is held in oAppEx
            ' instead of thrown, so an owned connection is released first.
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_GRUPOSSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)

        ' Thrown only after the release above, so a failed load does not keep the owned
        ' connection.
        If Not oAppEx Is Nothing Then Throw oAppEx

        Return Carregou
    End Function

    ''' <summary>
    ''' Loads by the pair of group code and service code instead of the identity key, copying the
    ''' first matching row into obj and returning True if one was found. Both arguments must have
    ''' values: .Value on an empty one throws inside the Try and reaches the caller as the wrapped
    ''' load error. No As clause is given, so the Boolean comes back typed as Object.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOQuestaoGrupoServicoApoio, ByVal CodQuestaoGrupo As Integer?, ByVal CodServico As Integer?, ByVal Optional Trans As Object = Nothing)
        Dim oDB As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim Carregou As Boolean = False

        If Trans Is Nothing Then
            'Conectar ao banco
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sb = New StringBuilder()
                sb.Append(SqlSelect)
                ' Both conditions are joined by AND, so a row must match group and service
                ' together.
                sb.Append("WHERE  COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
                oCmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO", CodQuestaoGrupo.Value)
                sb.Append("AND  COD_SERVICO = @COD_SERVICO ")
                oCmd.Parameters.AddWithValue("@COD_SERVICO", CodServico.Value)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oDB
                If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader()

                If oDR.Read() Then
                    Carregou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Set to Nothing after closing, so the Catch does not pass an already closed
                ' reader to FechaDataReader.
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)

        If Not oAppEx Is Nothing Then Throw oAppEx

        Return Carregou

    End Function

    ''' <summary>
    ''' Este método é responsável em carregar o obeto Lista de valores
    ''' </summary>
    ''' <param name="oList">Objeto Lista de valores</param>
    ''' <param name="Filtro">Objeto de filtros</param>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestaoGrupoServicoApoio, ByVal oExceptionList As Object, ByVal Optional nMaxReg As Integer = 0, ByVal Optional Trans As Object = Nothing)
        ' Fills a late-bound list (anything with an Items collection of ListItem) with one entry
        ' per row, shown as the two codes and valued by the identity key, leaving out keys held in
        ' oExceptionList. nMaxReg above zero caps the count with TOP; zero or less returns all
        ' matching rows.
        Dim oDB As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            'Conectar ao banco
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand()
                sb = New StringBuilder()
                sb.Append("SELECT	")
                ' TOP goes between SELECT and the column list; nMaxReg 20 gives "SELECT TOP 20
                ' COD_QUESTAO_GRUPO_SERVICO_APOIO, ...".
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                ' The second column is the display text built from both codes; group 12 and
                ' service 7 give "12 - 7".
                sb.Append("COD_QUESTAO_GRUPO_SERVICO_APOIO, CAST(COD_QUESTAO_GRUPO AS VARCHAR(10)) + ' - ' + CAST(COD_SERVICO AS VARCHAR(10)) ")
                ' Aliased as P because every condition written by MontaFiltros uses P.column.
                sb.Append("FROM	QUESTOES_GRUPOS_SERVICOS_APOIO AS P ")
                ' bWhere comes back True if any filter wrote WHERE, which decides whether the
                ' exception clause below opens with WHERE or AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' Monta o filtro de exceção
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_QUESTAO_GRUPO_SERVICO_APOIO NOT IN ( ")
                    Dim sIN As New StringBuilder
                    Dim nExc As Integer = 0
                    For Each li As ListItem In oExceptionList.Items
                        If sIN.Length > 0 Then sIN.Append(",")
                        sIN.Append("@EXC" & nExc.ToString)
                        ' li.Value is a string, so SQL Server converts it to compare with the
                        ' integer key; a value that is not a whole number fails that conversion
                        ' when the query runs.
                        oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, li.Value)
                        nExc += 1
                    Next
                    sb.Append(sIN.ToString)
                    sb.Append(" ) ")
                End If

                ' Sorts by the display text, which is a string, so the order goes character by
                ' character: "10 - 1" comes before "9 - 3".
                sb.Append("ORDER BY 2 ")

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oDB
                If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader()

                ' Cleared only after the query has executed, so a query that fails to run leaves
                ' the list as it was.
                oList.Items.Clear()

                Do While oDR.Read
                    ' Text from column 1 and value from column 0, matching the ListItem(text,
                    ' value) argument order.
                    oList.Items.Add(New ListItem(oDR(1), oDR(0)))
                Loop

                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)

        If Not oAppEx Is Nothing Then Throw oAppEx
    End Sub

    ''' <summary>
    ''' Este método é responsável por carregar um array de objetes BOQuestaoGrupoServicoApoio
    ''' </summary>
    ''' <param name="Filtro">Objeto de filtros</param>
    ''' <param name="Trans">Objeto de transação</param>
    ''' <returns>Retorna um array de BOQuestaoGrupoServicoApoio </returns>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestaoGrupoServicoApoio, ByVal Optional nMaxReg As Integer = 0, ByVal Optional Trans As Object = Nothing) As BOQuestaoGrupoServicoApoio()
        ' Returns a new object for each row matching Filtro, in whatever order the server returns
        ' them, since no ORDER BY is added. No match gives an empty array, not Nothing.
        Dim oDB As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim al As New ArrayList
        Dim obj As BOQuestaoGrupoServicoApoio

        If Trans Is Nothing Then
            'Conectar ao banco
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try

            Using oCmd As New SqlCommand()
                sb = New StringBuilder()
                sb.Append(SqlSelect)
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oDB
                If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, SqlTransaction)

                oDR = oCmd.ExecuteReader()

                Do While oDR.Read
                    ' A fresh object per row, because CarregaDR overwrites fields in place and
                    ' reusing one instance would fill the list with the same reference.
                    obj = New BOQuestaoGrupoServicoApoio
                    CarregaDR(oDR, obj)
                    al.Add(obj)
                Loop

                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)

        If Not oAppEx Is Nothing Then Throw oAppEx

        ' ToArray with the element type builds a typed array; the DirectCast only changes the
        ' static type from Array.
        Return DirectCast(al.ToArray(GetType(BOQuestaoGrupoServicoApoio)), BOQuestaoGrupoServicoApoio())
    End Function

    ''' <summary>
    ''' Este método é responsável em carregar um objeto datatable
    ''' </summary>
    ''' <param name="Filtro">Objeto de filtros</param>
    ''' <returns>Retorna um objeto datatable</returns>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroQuestaoGrupoServicoApoio, ByVal Optional nMaxReg As Integer = 0, ByVal Optional Trans As Object = Nothing) As DataTable
        ' Runs the same query as CarregaArray but returns the rows in a DataTable whose columns
        ' are named as in SqlSelect, with TSTAMP already cast to INT. No match gives an empty
        ' table.
        Dim oDB As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDT As New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            'Conectar ao banco
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            oDB = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sb = New StringBuilder()
                sb.Append(SqlSelect)
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oDB
                If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, SqlTransaction)

                Dim oDA As New SqlDataAdapter(oCmd)
                ' Fill opens the connection itself if it is closed and leaves it as it found it,
                ' so no reader is managed here and the Catch has none to close.
                oDA.Fill(oDT)

                oDA.Dispose()
            End Using
        Catch ex As Exception
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oDB)

        If Not oAppEx Is Nothing Then Throw oAppEx

        Return oDT
    End Function

#End Region

#Region "Métodos Auxiliares a Carga"

    ''' <summary>
    ''' Este método é responsável em montar as cláusulas WHERE para pesquisa
    ''' </summary>
    ''' <param name="Filtro">Objeto de filtros</param>
    ''' <param name="sb">StringBuilder para SQL ser gerado</param>
    ''' <param name="oCmd">SqlCommand para ser usado</param>
    ''' <param name="bWhere">Controle de inclusão de cláusula where necessária nos filtros</param>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroQuestaoGrupoServicoApoio, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Filtro.CodQuestaoGrupo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO = @CodQuestaoGrupo ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupo", Filtro.CodQuestaoGrupo.Value)
            End If
            If Filtro.CodQuestaoGrupoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO >= @CodQuestaoGrupoI ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoI", Filtro.CodQuestaoGrupoI.Value)
            End If
            If Filtro.CodQuestaoGrupoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO <= @CodQuestaoGrupoF ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoF", Filtro.CodQuestaoGrupoF.Value)
            End If
            If Filtro.CodQuestaoGrupoServicoApoio.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO_SERVICO_APOIO = @CodQuestaoGrupoServicoApoio ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoServicoApoio", Filtro.CodQuestaoGrupoServicoApoio.Value)
            End If
            If Filtro.CodQuestaoGrupoServicoApoioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO_SERVICO_APOIO >= @CodQuestaoGrupoServicoApoioI ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoServicoApoioI", Filtro.CodQuestaoGrupoServicoApoioI.Value)
            End If
            If Filtro.CodQuestaoGrupoServicoApoioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_QUESTAO_GRUPO_SERVICO_APOIO <= @CodQuestaoGrupoServicoApoioF ")
                oCmd.Parameters.AddWithValue("@CodQuestaoGrupoServicoApoioF", Filtro.CodQuestaoGrupoServicoApoioF.Value)
            End If
            If Filtro.CodServico.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SERVICO = @CodServico ")
                oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico.Value)
            End If
            If Filtro.CodServicoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SERVICO >= @CodServicoI ")
                oCmd.Parameters.AddWithValue("@CodServicoI", Filtro.CodServicoI.Value)
            End If
            If Filtro.CodServicoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SERVICO <= @CodServicoF ")
                oCmd.Parameters.AddWithValue("@CodServicoF", Filtro.CodServicoF.Value)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Retorna a string com o comando SELECT básico, com todas as colunas necessárias e as cláusulas FROM e JOIN(s).
    ''' </summary>
    ''' <returns>Texto do comando SQL</returns>
    Protected Shared Function SqlSelect() As String
        ' Ends with the FROM clause and no WHERE, so callers append MontaFiltros output or their
        ' own WHERE directly after it.
        Dim sb As New StringBuilder

        sb.Append("SELECT	COD_QUESTAO_GRUPO ")
        sb.Append("	,COD_QUESTAO_GRUPO_SERVICO_APOIO ")
        sb.Append("	,COD_SERVICO ")
        ' The rowversion is cast to INT so it reads into the Integer? _Tstamp. Salva compares it
        ' in that form for the concurrency check, so the two casts must stay matched.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' Alias P is the one every MontaFiltros condition refers to.
        sb.Append("FROM	QUESTOES_GRUPOS_SERVICOS_APOIO P ")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Este método é responsável em carregar o objeto do datareader
    ''' </summary>
    ''' <param name="oDR">Datareader para carga do objeto</param>
    ''' <param name="obj">Objeto a sero ser carregado</param>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOQuestaoGrupoServicoApoio)
        ' Each column is read by name and must be an SQL int: DirectCast unboxes the boxed Integer
        ' into Integer?, and any other stored type throws InvalidCastException. DBNull becomes an
        ' empty Nullable instead of reaching the cast.
        If oDR("COD_QUESTAO_GRUPO") IsNot DBNull.Value Then
            obj._CodQuestaoGrupo = DirectCast(oDR("COD_QUESTAO_GRUPO"), Integer?)
        Else
            obj._CodQuestaoGrupo = Nothing
        End If
        If oDR("COD_QUESTAO_GRUPO_SERVICO_APOIO") IsNot DBNull.Value Then
            obj._CodQuestaoGrupoServicoApoio = DirectCast(oDR("COD_QUESTAO_GRUPO_SERVICO_APOIO"), Integer?)
        Else
            obj._CodQuestaoGrupoServicoApoio = Nothing
        End If
        If oDR("COD_SERVICO") IsNot DBNull.Value Then
            obj._CodServico = DirectCast(oDR("COD_SERVICO"), Integer?)
        Else
            obj._CodServico = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

#End Region

#Region "Métodos de Gravação"

    ''' <summary>
    ''' Este método é responsável em gravar o objeto
    ''' </summary>
    ''' <param name="obj">Objeto a ser salvo</param>
    ''' <param name="Trans">Objeto de transação</param>
    Public Shared Sub Salva(ByRef obj As BOQuestaoGrupoServicoApoio, ByVal Optional Trans As Object = Nothing)
        ' Inserts when obj has no key and updates otherwise, then writes back the new key (after
        ' an insert) and the current TSTAMP, so the same instance can be saved again. With no
        ' Trans it runs in its own transaction and commits it; with a Trans it only enlists and
        ' neither commits nor rolls back the caller's transaction.
        Dim oDB As SqlConnection = Nothing
        Dim bNovo As Boolean
        Dim sb As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            'Conectar ao banco
            bExternalTrans = False
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oDB = Trans.Connection
        End If

        Try

            ' Começa uma transação
            If bExternalTrans = False Then Trans = oDB.BeginTransaction()

            ' Inicaliza o comando de inserção (Update ou Insert)
            Using oCmd As New SqlCommand()
                ' Enlisted either in the caller's transaction or in the one just begun, so the
                ' write, the key read and the TSTAMP read commit or roll back together.
                oCmd.Connection = oDB
                oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                sb = New StringBuilder()
                With oCmd
                    ' An empty key means the row has not been stored. The INSERT lists only the
                    ' two codes; the key comes from the identity and TSTAMP is set by the server.
                    If Not obj._CodQuestaoGrupoServicoApoio.HasValue Then
                        bNovo = True
                        sb.Append("INSERT INTO QUESTOES_GRUPOS_SERVICOS_APOIO( ")
                        sb.Append("	COD_QUESTAO_GRUPO ")
                        sb.Append("	,COD_SERVICO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_QUESTAO_GRUPO ")
                        sb.Append("	,@COD_SERVICO ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE QUESTOES_GRUPOS_SERVICOS_APOIO SET ")
                        sb.Append("	COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
                        sb.Append("	,COD_SERVICO = @COD_SERVICO ")
                        sb.Append("WHERE	COD_QUESTAO_GRUPO_SERVICO_APOIO = @COD_QUESTAO_GRUPO_SERVICO_APOIO ")
                        .Parameters.AddWithValue("@COD_QUESTAO_GRUPO_SERVICO_APOIO", obj._CodQuestaoGrupoServicoApoio.Value)
                        ' The row is updated only if its TSTAMP still equals the value read when
                        ' obj was loaded or last saved. If another save has changed the row since,
                        ' or the row is gone, zero rows match.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' A missing code is sent as a typed Int NULL instead of being left out, so an
                    ' update can clear the column; whether NULL is accepted depends on the table.
                    If obj._CodQuestaoGrupo.HasValue Then
                        .Parameters.AddWithValue("@COD_QUESTAO_GRUPO", obj._CodQuestaoGrupo.Value)
                    Else
                        .Parameters.Add("@COD_QUESTAO_GRUPO", SqlDbType.Int)
                        .Parameters("@COD_QUESTAO_GRUPO").Value = DBNull.Value
                    End If
                    If obj._CodServico.HasValue Then
                        .Parameters.AddWithValue("@COD_SERVICO", obj._CodServico.Value)
                    Else
                        .Parameters.Add("@COD_SERVICO", SqlDbType.Int)
                        .Parameters("@COD_SERVICO").Value = DBNull.Value
                    End If
                    .CommandText = sb.ToString
                    ' Zero rows affected is reported as changed data. An owned transaction is
                    ' rolled back here and Exit Try skips the commit; the Finally then releases
                    ' the connection and the error is thrown at the end. With a caller's
                    ' transaction nothing is rolled back here.
                    If .ExecuteNonQuery = 0 Then
                        oAppEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' @@IDENTITY is read on the same connection and transaction right after the
                ' INSERT, returning the last identity value generated there.
                If bNovo Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' The key is written back, then the stored TSTAMP is read into _Tstamp.
                    obj._CodQuestaoGrupoServicoApoio = CInt(oCmd.ExecuteScalar)
                End If
                ' Read after an update too, so a later Salva on this instance sends the current
                ' value.
                oCmd.Parameters.Clear()
                ' Uses the same INT cast as SqlSelect, so the value kept in _Tstamp is in the form
                ' the next UPDATE compares.
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM QUESTOES_GRUPOS_SERVICOS_APOIO WHERE COD_QUESTAO_GRUPO_SERVICO_APOIO = @COD_QUESTAO_GRUPO_SERVICO_APOIO"
                oCmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO_SERVICO_APOIO", obj._CodQuestaoGrupoServicoApoio.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar)
            End Using

            ' Committed only when the transaction was begun in this call.
            If bExternalTrans = False Then
                ' Conclui a transação
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch sqlex As SqlException
            ' Duplicate key and duplicate index errors get a message naming the columns that must
            ' not repeat; any other SQL error gets the general save message. Both are thrown from
            ' inside the Catch after the owned transaction is rolled back, and the Finally still
            ' runs.
            If sqlex.Number = SQL_CHAVE_DUPLICADA Or _
               sqlex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular"), String.Format("{0} {1},{2},{3}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmQuestoesGruposTiposSocorrosColCOD_QUESTAO"), ML.Valor("frmQuestoesGruposTiposSocorrosColCOD_SERVICO"), ML.Valor("frmQuestoesGruposTiposSocorrosColDecisao"))), sqlex)
            Else
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), sqlex)
            End If
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction's Connection is Nothing once it is no longer usable, for
                ' example after the server has already rolled it back, and calling Rollback then
                ' would throw and hide the original error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oAppEx
        Catch ex As Exception
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oAppEx
        Finally
            ' A failed insert puts the key back to empty, so the object still counts as new and a
            ' retry inserts again instead of updating a row that was never committed. After a
            ' failed update the key is kept.
            If bNovo AndAlso oAppEx IsNot Nothing Then obj._CodQuestaoGrupoServicoApoio = Nothing
            ' Runs on every exit path, including the throws above and Exit Try, so an owned
            ' connection is handed back in each case.
            If bExternalTrans = False Then DBControl.ReleaseDBConnection(oDB)
        End Try

        ' Reached with an error only from the Exit Try path, which sets oAppEx without throwing
        ' it.
        If Not oAppEx Is Nothing Then Throw oAppEx
    End Sub

    ''' <summary>
    ''' Este método é responsável em remover o objeto
    ''' </summary>
    ''' <param name="obj">Objeto a ser removido</param>
    ''' <param name="Trans">Objeto de transação</param>
    Public Shared Sub Remove(ByRef obj As BOQuestaoGrupoServicoApoio, ByVal Optional Trans As Object = Nothing)
        ' Deletes the row with obj's key, in its own transaction unless a Trans is given. No
        ' TSTAMP check is made and the affected count is not read, so a key with no row deletes
        ' nothing and raises no error; obj itself is left unchanged. An empty key throws on .Value
        ' inside the Try and surfaces as the removal error.
        Dim oDB As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            'Conectar ao banco
            bExternalTrans = False
            Try
                oDB = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oDB = Trans.Connection
        End If

        Try

            ' Começa uma transação
            If bExternalTrans = False Then Trans = oDB.BeginTransaction()

            ' Inicaliza o comando de remoção
            Using oCmd As New SqlCommand()
                oCmd.Connection = oDB
                oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                With oCmd
                    sb = New StringBuilder()
                    sb.Append("DELETE FROM QUESTOES_GRUPOS_SERVICOS_APOIO ")
                    sb.Append("WHERE	COD_QUESTAO_GRUPO_SERVICO_APOIO = @COD_QUESTAO_GRUPO_SERVICO_APOIO ")
                    .Parameters.AddWithValue("@COD_QUESTAO_GRUPO_SERVICO_APOIO", obj._CodQuestaoGrupoServicoApoio.Value)

                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If bExternalTrans = False Then
                ' Conclui a transação
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch sqlex As SqlException
            ' A row still referenced elsewhere gets the dependency message; other SQL errors get
            ' the general removal message. Unlike Salva, the error is held and thrown only after
            ' the connection is released below.
            If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), sqlex)
            Else
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), sqlex)
            End If
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOES_GRUPOS_SERVICOS_APOIOSingular")), ex)
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Released before the throw below, so an owned connection is returned on failure too.
        If bExternalTrans = False Then DBControl.ReleaseDBConnection(oDB)

        If Not oAppEx Is Nothing Then Throw oAppEx
    End Sub

#End Region

End Class
