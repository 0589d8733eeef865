Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text
Imports EVTADOR.DBControl
Imports TeldeRex

#Region "Classe DBQuestoesRecepcaoFatosCausadores para o Banco de Dados"

''' <summary>
''' Data access for QUESTOES_RECEPCAO_FATOS_CAUSADORES, exposed only as shared methods. Every method
''' takes an optional Trans, which is used late-bound: it must expose Connection and be accepted as
''' SqlCommand.Transaction. When Trans is given, the connection and the transaction belong to the
''' caller and are never closed, committed or rolled back here. When Trans is Nothing, each method
''' opens its own connection and releases it before returning. Writes also begin, commit or roll
''' back their own transaction.
''' </summary>
Public Class DBQuestoesRecepcaoFatosCausadores

    Friend BOQuestoesRecepcaoFatosCausadores As Object

    #Region "Leitura"

    #Region "Array"

    ''' <summary>
    ''' Carrega um array de objetos de QuestoesRecepcaoFatosCausadores a partir do banco.
    ''' </summary>
    ''' <param name="Filtro">objeto de filtro. Informar Nothing para trazer todo o conjunto.</param>
    ''' <param name="nMaxReg">Número máximo de registros a serem retornados.</param>
    ''' <param name="Trans">objeto de transação. opcional.</param>
    ''' <returns>Um array de objetos de QuestoesRecepcaoFatosCausadores</returns>
    ''' <remarks>
    ''' Lança ApplicationException em caso de erro.
    ''' </remarks>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestoesRecepcaoFatosCausadores,  _
            Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOQuestoesRecepcaoFatosCausadores()
        ' A Nothing filter loads every row. No matching row gives an empty array, not Nothing.
        ' Errors are kept in ex so the connection is released before the exception is thrown.
        Dim cnProducao As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' Declara um ArrayList para criação dos objetos.
        Dim colLista As New ArrayList

        ' Estabelece a conexão com o banco de dados
        If Trans Is Nothing Then
            Try
                cnProducao = GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException("TurnoHorario: Erro durante a conexão com o banco de dados. ", e)
            End Try
        Else
            ' usa a conexão da transação
            cnProducao = Trans.Connection
        End If

        Try
            Using cmd As New SqlCommand

                ' Carregando todo o conjunto
                sb = New StringBuilder(SqlSelect)

                ' Se foi especificado um número máximo de registros
                ' para serem retornados, limita a listagem.
                If nMaxReg > 0 Then
                    ' Runs before MontaFiltros adds text, since Replace touches every "SELECT".
                    ' For example, nMaxReg = 50 gives "SELECT TOP 50" followed by the column list.
                    ' Zero or a negative value means no limit.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' aplica os filtros
                MontaFiltros(Filtro, sb, cmd, bWhere)

                cmd.CommandText = sb.ToString
                cmd.Connection = cnProducao

                ' Coloca o DataReader no objeto de transação
                ' Para otimizar o acesso ao banco, usa o comando
                ' Sequencial para leitura
                If Not Trans Is Nothing Then cmd.Transaction = Trans

                dr = cmd.ExecuteReader

                Dim obj As BOQuestoesRecepcaoFatosCausadores

                ' Carrega os objetos
                Do While dr.Read
                    obj = New BOQuestoesRecepcaoFatosCausadores

                    ' carrega o objeto com o DataReader
                    CarregaDR(dr, obj)

                    ' Coloca o objeto lido no array
                    colLista.Add(obj)

                Loop
                ' Fecha o DataReader
                dr.Close()
                ' Cleared once closed so the Catch never gets an already closed reader.
                dr = Nothing
            End Using
        Catch e As Exception
            FechaDataReader(dr)
            ' captura exceção
            ex = New ApplicationException("Erro durante a carga do array de TurnoHorario. ", e)
        End Try

        ' fecha a conexão
        If Trans Is Nothing Then ReleaseDBConnection(cnProducao)

        ' se cougrou uma exceção durante a carga, lança uma
        If Not ex Is Nothing Then Throw ex

        ' retorna o array
        Return DirectCast(colLista.ToArray(GetType(BOQuestoesRecepcaoFatosCausadores)), BOQuestoesRecepcaoFatosCausadores())
    End Function

    #End Region

    #Region "Linha (Objeto)"

    ''' <summary>
    '''  Carrega o objeto de QuestoesRecepcaoFatosCausadores com a chave primária informada.
    ''' </summary>
    ''' <param name="obj">Objeto de QuestoesRecepcaoFatosCausadores a ser carregado.</param>
    ''' <param name="CodQuestaoRecepcaoFatosCausadores">Valor com a chave primária.</param>
    ''' <param name="Trans">Objeto de transação. Opcional.</param>
    ''' <returns>
    ''' Retorna True se o registro existe, e False se o registro não existe. 
    ''' </returns>
    ''' <remarks>
    ''' Lança ApplicationException em caso de erro.
    ''' </remarks>
    Public Shared Function Carrega(ByRef obj As BOQuestoesRecepcaoFatosCausadores, ByVal CodQuestaoRecepcaoFatosCausadores As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Loads by primary key, so at most one row can match. On a miss it returns False and
        ' leaves obj untouched. Without Trans, obj must not be Nothing because its CurrentDB picks
        ' the database.
        Dim cnProducao As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bResult As Boolean = False

        ' Estabelece a conexão com o banco de dados
        If Trans Is Nothing Then
            Try
                cnProducao = GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), e)
            End Try
        Else
            ' usa a transação informada
            cnProducao = Trans.Connection
        End If

        Try
            ' Carrega o select, que é utilizado para os comandos Select, Insert.
            ' Na verdade, pode-se carregar os parenteses do insert aqui, e apenas 
            ' o valores, no final.
            sb = New StringBuilder(SqlSelect)

            ' Coloca a cláusula where para carga da linha
            sb.Append("WHERE  COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES = @COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES ")

            Using cmd As New SqlCommand(sb.ToString, cnProducao)
                ' Adiciona os parâmetros
                cmd.Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES", CodQuestaoRecepcaoFatosCausadores)

                ' Coloca o DataReader no objeto de transação
                If Not Trans Is Nothing Then cmd.Transaction = Trans

                ' Para otimizar o acesso ao banco, usa o comando
                ' Sequencial para leitura
                dr = cmd.ExecuteReader

                ' Faz a leitura
                If dr.Read Then
                    bResult = True
                    ' carrega o objeto com o DataReader
                    CarregaDR(dr, obj)
                End If

                ' Fecha o DataReader
                dr.Close()
            End Using
        Catch e As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(Valor("WErroDuranteCargaDa"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), e)
        End Try

        ' fecha a conexão
        If Trans Is Nothing Then ReleaseDBConnection(cnProducao)

        ' se cougrou uma exceção durante a carga, lança uma
        If Not ex Is Nothing Then Throw ex

        ' retorna o resultado da pesquisa
        Return bResult
    End Function

    ''' <summary>
    '''  Carrega o objeto de QuestoesRecepcaoFatosCausadores com a chave primária informada.
    ''' </summary>
    ''' <param name="obj">Objeto de QuestoesRecepcaoFatosCausadores a ser carregado.</param>
    ''' <param name="CodQuestaoRecepcao">Valor com a chave primária.</param>
    ''' <param name="CodFato">Valor com a chave primária.</param>
    ''' <param name="Trans">Objeto de transação. Opcional.</param>
    ''' <returns>
    ''' Retorna True se o registro existe, e False se o registro não existe. 
    ''' </returns>
    ''' <remarks>
    ''' Lança ApplicationException em caso de erro.
    ''' </remarks>
    Public Shared Function CarregaAK1(ByRef obj As BOQuestoesRecepcaoFatosCausadores, ByVal CodQuestaoRecepcao As Integer, ByVal CodFato As Integer, Optional ByVal Trans As Object = Nothing)
        ' Loads by the pair of question and fact, and fills obj from the first matching row only.
        ' Declared without As, so under Option Strict Off the result is an Object holding the
        ' Boolean.
        Dim cnProducao As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bResult As Boolean = False

        ' Estabelece a conexão com o banco de dados
        If Trans Is Nothing Then
            Try
                cnProducao = GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), e)
            End Try
        Else
            ' usa a transação informada
            cnProducao = Trans.Connection
        End If

        Try
            Using cmd As New SqlCommand
                ' Carrega o select, que é utilizado para os comandos Select, Insert.
                ' Na verdade, pode-se carregar os parenteses do insert aqui, e apenas 
                ' o valores, no final.
                sb = New StringBuilder(SqlSelect)

                ' Coloca a cláusula where para carga da linha
                sb.Append("WHERE  COD_QUESTAO_RECEPCAO = @COD_QUESTAO_RECEPCAO and COD_FATO = @COD_FATO")

                ' Adiciona os parâmetros
                cmd.Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO", CodQuestaoRecepcao)
                ' Both parts of the pair must be given; there is no partial match here.
                cmd.Parameters.AddWithValue("@COD_FATO", CodFato)

                cmd.CommandText = sb.ToString
                cmd.Connection = cnProducao

                ' Coloca o DataReader no objeto de transação
                If Not Trans Is Nothing Then cmd.Transaction = Trans

                ' Para otimizar o acesso ao banco, usa o comando
                ' Sequencial para leitura
                dr = cmd.ExecuteReader

                ' Faz a leitura
                If dr.Read Then
                    bResult = True
                    ' carrega o objeto com o DataReader
                    CarregaDR(dr, obj)
                End If

                ' Fecha o DataReader
                dr.Close()
                dr = Nothing
            End Using
        Catch e As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(Valor("WErroDuranteCargaDa"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), e)
        End Try

        ' fecha a conexão
        If Trans Is Nothing Then ReleaseDBConnection(cnProducao)

        ' se cougrou uma exceção durante a carga, lança uma
        If Not ex Is Nothing Then Throw ex

        ' retorna o resultado da pesquisa
        Return bResult
    End Function

    #End Region

    #Region "Lista (dropdown)"

    ''' <summary>
    ''' Carrega uma coleção de itens de dropdown com as QuestoesRecepcaoFatosCausadores do sistema, obedecendo
    ''' aos critérios informados pelo filtro.
    ''' </summary>
    ''' <param name="oList">Objeto DropDownList</param>
    ''' <param name="Filtro">Filtro a ser usado.</param>
    ''' <param name="nMaxReg">Número máximo de registros a serem retornados.</param>
    ''' <param name="Trans">Objeto de transação. Opcional.</param>
    ''' <remarks>
    ''' Lança ApplicationException em caso de erro.
    ''' </remarks>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestoesRecepcaoFatosCausadores, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' Fills oList with one item per row: the text is COD_QUESTAO_RECEPCAO and the value is the
        ' row key. Rows whose key is one of the values in oExceptionList are left out. Both lists
        ' are late-bound and must expose Items. A Nothing or empty exception list excludes
        ' nothing.
        Dim cnProducao As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' Estabelece a conexão com o banco de dados
        If Trans Is Nothing Then
            Try
                cnProducao = GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), e)
            End Try
        Else
            ' usa a transação informada do objeto TrueTransaction
            cnProducao = Trans.Connection
        End If

        Try
            Using cmd As New SqlCommand
                ' carrega o select
                sb = New StringBuilder
                sb.Append("SELECT	")

                ' Se foi especificado um número máximo de registros
                ' para serem retornados, limita a listagem.
                If nMaxReg > 0 Then
                    ' Placed between SELECT and the column list, e.g. "SELECT TOP 20
                    ' COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES, ...".
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If

                ' coloca os campos no Select. Neste caso, apenas o necessário
                sb.Append(" COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES, COD_QUESTAO_RECEPCAO, COD_FATO ")
                sb.Append("FROM	QUESTOES_RECEPCAO_FATOS_CAUSADORES AS P ")

                ' aplica os filtros
                MontaFiltros(Filtro, sb, cmd, bWhere)

                ' acrescentando exceções dos itens, se existirem 
                If Not oExceptionList Is Nothing Then

                    ' Each excluded value goes in as its own parameter. Three items give "NOT IN (
                    ' @Excecao0,@Excecao1,@Excecao2 )". The values are compared with the row key,
                    ' so they must be key values, as in the Value of the items built below.
                    If oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            sb.Append(" WHERE ")
                            bWhere = True
                        Else
                            sb.Append(" AND ")
                        End If

                        sb.Append(" COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES NOT IN ( ")

                        ' Gera um stringBuilder para colocar a lista de parâmetros no comando SQL
                        Dim sLista As New StringBuilder
                        Dim nExcecao As Integer = 0
                        For Each oItem As SyleNia.ListItem In oExceptionList.Items
                            ' Coloca separador de coluna
                            If sLista.Length > 0 Then sLista.Append(",")

                            ' Cada valor da lista é passado como parâmetro
                            sLista.AppendFormat("@Excecao{0}", nExcecao)
                            cmd.Parameters.AddWithValue(String.Format("@Excecao{0}", nExcecao), oItem.Value)
                            nExcecao += 1
                        Next

                        sb.Append(sLista.ToString)

                        sb.Append(" ) ")
                    End If
                End If
                ' ordena pela segunda coluna
                sb.Append("ORDER BY 2 ")

                ' ORDER BY 2 sorts by the second select-list column, COD_QUESTAO_RECEPCAO, so that
                ' column must stay second.
                cmd.CommandText = sb.ToString
                cmd.Connection = cnProducao

                ' Coloca o DataReader no objeto de transação
                If Not Trans Is Nothing Then cmd.Transaction = Trans

                ' Para otimizar o acesso ao banco, usa o comando
                ' Sequencial para leitura
                dr = cmd.ExecuteReader

                ' limpando a lista 
                oList.Items.Clear()

                ' Carrega os dados no DropDownList
                Do While dr.Read
                    ' The list is cleared only after ExecuteReader returns, so a query that fails
                    ' at execution leaves the previous items in place.
                    oList.Items.Add(New SyleNia.ListItem(CType(dr.Item(1), String), CType(dr.Item(0), String)))
                Loop
                ' Fecha o DataReader
                dr.Close()
                dr = Nothing
            End Using
        Catch e As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(Valor("WErroDuranteCargaListaF"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESPlural")), e)
        End Try

        ' fecha a conexão
        If Trans Is Nothing Then ReleaseDBConnection(cnProducao)

        ' se cougrou uma exceção durante a carga, lança uma
        If Not ex Is Nothing Then Throw ex
    End Sub

    #End Region

    #Region "Helper Functions"

    ''' <summary>
    ''' Appends one condition per filter field that has a value, with WHERE before the first and AND
    ''' before the rest. bWhere is ByRef so the caller learns whether a WHERE now exists.
    ''' CarregaListaAK1Excecao needs that to chain its exclusion list, and Remove needs it to refuse
    ''' a delete with no condition. Conditions use the alias P, so the statement must name the table
    ''' as P. A Nothing filter adds nothing.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroQuestoesRecepcaoFatosCausadores, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then

            If Filtro.CodQuestaoRecepcaoFatosCausadores.HasValue Then

                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES = @CodQuestaoRecepcaoFatosCausadores ")

                ' adiciona o parâmetro
                oCmd.Parameters.AddWithValue("@CodQuestaoRecepcaoFatosCausadores", Filtro.CodQuestaoRecepcaoFatosCausadores.Value)

            End If

            If Filtro.CodQuestaoRecepcao.HasValue Then

                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_QUESTAO_RECEPCAO = @CodQuestaoRecepcao ")

                ' adiciona o parâmetro
                oCmd.Parameters.AddWithValue("@CodQuestaoRecepcao", Filtro.CodQuestaoRecepcao.Value)

            End If

            If Filtro.CodFato.HasValue Then

                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_FATO = @CodFato ")

                ' adiciona o parâmetro
                oCmd.Parameters.AddWithValue("@CodFato", Filtro.CodFato.Value)

            End If

            If Filtro.Exibir.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Integer.MaxValue is a marker meaning any positive EXIBIR; every other value is
                ' matched exactly.
                If Filtro.Exibir.Value = Integer.MaxValue Then
                    sb.Append("	P.EXIBIR > 0 ")
                Else
                    sb.Append("	P.EXIBIR = @Exibir ")
                End If

                ' adiciona o parâmetro
                oCmd.Parameters.AddWithValue("@Exibir", Filtro.Exibir)
            End If

            If Filtro.Timestamp.HasValue Then

                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Keeps only rows whose stamp is greater than the given one. It uses the same INT
                ' cast as SqlSelect, so a Tstamp read through CarregaDR can be passed straight
                ' back in.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Base select shared by the array, single-row and table loads. It has exactly one "SELECT"
    ''' word because the TOP insertion replaces every occurrence. It ends with the alias P and a
    ''' trailing space so WHERE and ORDER BY can be appended directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        sb.Append("SELECT	P.COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES ")
        sb.Append("	,P.COD_QUESTAO_RECEPCAO ")
        sb.Append("	,P.COD_FATO ")
        sb.Append("	,P.EXIBIR ")
        ' The alias keeps the column name TSTAMP after the cast, which CarregaDR looks up by name.
        sb.Append("	,CAST(P.TSTAMP AS INT) AS [TSTAMP] ")
        sb.Append("FROM	QUESTOES_RECEPCAO_FATOS_CAUSADORES P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Reads columns by name, so any select passed in must return all five names shown here. A
    ''' DBNull column becomes Nothing on the object instead of failing the cast.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOQuestoesRecepcaoFatosCausadores)
        If oDR.Item("COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES") IsNot System.DBNull.Value Then
            obj._CodQuestaoRecepcaoFatosCausadores = CType(oDR.Item("COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES"), Integer?)
        Else
            obj._CodQuestaoRecepcaoFatosCausadores = Nothing
        End If
        If oDR.Item("COD_QUESTAO_RECEPCAO") IsNot System.DBNull.Value Then
            obj._CodQuestaoRecepcao = CType(oDR.Item("COD_QUESTAO_RECEPCAO"), Integer?)
        Else
            obj._CodQuestaoRecepcao = Nothing
        End If
        If oDR.Item("COD_FATO") IsNot System.DBNull.Value Then
            obj._CodFato = CType(oDR.Item("COD_FATO"), Integer?)
        Else
            obj._CodFato = Nothing
        End If
        If oDR.Item("EXIBIR") IsNot System.DBNull.Value Then
            obj._Exibir = CType(oDR.Item("EXIBIR"), Integer?)
        Else
            obj._Exibir = Nothing
        End If
        If oDR.Item("TSTAMP") IsNot System.DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Same select and filters as CarregaArray, returned as a DataTable whose columns carry the
    ''' SqlSelect names. The result is ordered by question and then fact, so with nMaxReg the TOP
    ''' rows follow that order.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroQuestoesRecepcaoFatosCausadores,  _
            Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
        Dim cnProducao As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New System.Data.DataTable

        ' Estabelece a conexão com o banco de dados
        If Trans Is Nothing Then
            Try
                cnProducao = GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), e)
            End Try
        Else
            cnProducao = Trans.Connection
        End If

        Try

            Using cmd As New SqlCommand
                ' carrega o select
                sb = New StringBuilder(SqlSelect)

                ' Se foi especificado um número máximo de registros
                ' para serem retornados, limita a listagem.
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' aplica os filtros
                MontaFiltros(Filtro, sb, cmd, bWhere)

                sb.Append(" ORDER BY P.COD_QUESTAO_RECEPCAO, P.COD_FATO ")

                cmd.CommandText = sb.ToString
                cmd.Connection = cnProducao

                ' Coloca o DataReader no objeto de transação
                If Not Trans Is Nothing Then cmd.Transaction = Trans

                ' faz o carregamento do dataTable via DataAdapter
                dt = New System.Data.DataTable
                ' Fill opens and closes the connection itself only if it was closed. Here it is
                ' already open, and it stays open until released below.
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(dt)
                da.Dispose()

            End Using
        Catch e As Exception
            ex = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabACESSOSSingular")), e)
        End Try

        ' fecha a conexão
        If Trans Is Nothing Then ReleaseDBConnection(cnProducao)

        ' se cougrou uma exceção durante a carga, lança uma
        If Not ex Is Nothing Then Throw ex

        ' retorna o datatable
        Return dt
    End Function

    #End Region

    #End Region

    #Region "Gravação"

    ''' <summary>
    ''' Salva o estado atual do objeto QuestoesRecepcaoFatosCausadores.
    ''' </summary>
    ''' <param name="obj">Objeto BOQuestoesRecepcaoFatosCausadores a ser salvo.</param>
    ''' <param name="Trans">Objeto de transação. Opcional.</param>
    ''' <remarks>
    ''' Lança ApplicationException em caso de erro.
    ''' </remarks>
    Public Shared Sub Salva(ByRef obj As BOQuestoesRecepcaoFatosCausadores, Optional ByVal Trans As Object = Nothing)
        ' Inserts when the object has no key, or when SaveAs is set. Otherwise it updates by key
        ' and stamp. After an insert the generated key is written back to obj. Salva never
        ' refreshes obj._Tstamp, so saving the same object a second time without reloading it
        ' affects no rows and raises the changed-data error.
        Dim cnProducao As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bTrans As Boolean   ' Indica o uso de transação externa
        Dim bInsert As Boolean

        ' Estabelece a conexão com o banco de dados
        If Trans Is Nothing Then
            bTrans = False
            Try
                cnProducao = GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), e)
            End Try
        Else
            ' usa a transação informada
            bTrans = True
            cnProducao = Trans.Connection
        End If

        Try
            ' caso a transação não foi criada externamente,
            ' cria uma transação
            If Not bTrans Then
                ' Own transaction, so the write and the identity read commit together, or are
                ' rolled back together on any failure.
                Trans = cnProducao.BeginTransaction()
            End If

            Using cmd As New SqlCommand

                cmd.Connection = cnProducao
                cmd.Transaction = Trans

                sb = New StringBuilder

                With cmd
                    ' Indica comando insert
                    If Not obj._CodQuestaoRecepcaoFatosCausadores.HasValue Or (obj.SaveAs And obj._CodQuestaoRecepcaoFatosCausadores.HasValue) Then
                        bInsert = True
                        sb.Append("INSERT INTO QUESTOES_RECEPCAO_FATOS_CAUSADORES( ")
                        sb.Append("	COD_QUESTAO_RECEPCAO ")
                        sb.Append("	,COD_FATO ")
                        sb.Append("	,EXIBIR ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_QUESTAO_RECEPCAO ")
                        sb.Append("	,@COD_FATO ")
                        sb.Append("	,@EXIBIR ")
                        sb.Append(") ")

                        ' With SaveAs and a key, bInsert is turned off so the identity read below is
                        ' skipped and the key already on obj is kept. With no key SaveAs stays a plain
                        ' insert.
                        If obj.SaveAs AndAlso obj._CodQuestaoRecepcaoFatosCausadores.HasValue Then
                            ' o SaveAs é utilizado quando é necessário gravar
                            ' um novo registro, com uma chave já informada,
                            ' e um registro com a mesma chave já existe.
                            ' Neste caso, o objeto deve ter um valor diferente
                            ' de zero na chave primária (situação de Update)
                            ' porém, a gravação acontece em um novo registro
                            '
                            ' No Save As, o novo objeto ganha do objeto origina, a chave primária,
                            ' e não o inverso. O objeto original permanece integro.
                            bInsert = False
                            sb.Replace(vbTab & "COD_QUESTAO_RECEPCAO ", vbTab & "COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES , COD_QUESTAO_RECEPCAO ")
                            sb.Replace(vbTab & "@COD_QUESTAO_RECEPCAO ", vbTab & "@COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES , @COD_QUESTAO_RECEPCAO ")
                        End If
                    Else
                        ' comando Update

                        sb.Append("UPDATE QUESTOES_RECEPCAO_FATOS_CAUSADORES SET ")
                        sb.Append("	COD_QUESTAO_RECEPCAO = @COD_QUESTAO_RECEPCAO ")
                        sb.Append("	,COD_FATO = @COD_FATO ")
                        sb.Append("	,EXIBIR = @EXIBIR ")
                        sb.Append("WHERE	COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES = @COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES ")
                        ' Optimistic concurrency: the row is updated only if its rowversion still
                        ' equals the one read by CarregaDR. SqlSelect reads it cast to INT and
                        ' this line compares it in that form. If the row was changed or deleted
                        ' since it was read, no row matches.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")

                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

                    End If

                    ' The key parameter is added only when the object has a key. A plain insert
                    ' never references it, while the update needs it in its WHERE.
                    ParametrosSqlCommand(cmd, obj)

                    ' Define o comando
                    .CommandText = sb.ToString

                    ' Se a gravação não afetou linhas, é pq. o objeto foi alterado entre a
                    ' área de leitura e gravação
                    If .ExecuteNonQuery = 0 Then
                        ex = New ApplicationException(String.Format(Valor("WDadoAlteradoF"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")))
                        If Not bTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End With

                ' se foi um insert, uma chave foi gerada durante a gravação
                ' e deve ser atualizada no objeto.
                If bInsert Then
                    ' Limpa os parâmetros para o próximo comando
                    cmd.Parameters.Clear()
                    ' Read on the same connection and transaction right after the insert, before
                    ' anything else runs on it. The parameters were cleared because this statement
                    ' takes none.
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodQuestaoRecepcaoFatosCausadores = CType(cmd.ExecuteScalar, Integer)
                End If

                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM QUESTOES_RECEPCAO_FATOS_CAUSADORES WHERE COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES = @COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES"
                    cmd.Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES", obj._CodQuestaoRecepcaoFatosCausadores.Value)
                    obj._Tstamp = CType(cmd.ExecuteScalar, Integer)
                End If

            End Using

            ' Se a transação não é externa, commita
            If Not bTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch oErroSql As SqlException
            ' 2601 and 2627 are the SQL Server numbers for a duplicate key on a unique index or on
            ' a unique or primary key constraint. Both are reported as a repeated record instead
            ' of a generic save error.
            If oErroSql.Number = SQL_CHAVE_DUPLICADA Or oErroSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then 'Registro Duplicado
                ex = New ApplicationException(String.Format(Valor("WErroJaCadastradoF"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular"), String.Format("{0} {1}.", Valor("WNaoPodeHaverRepeticaoEntre"), Valor("frmRespostasRecepcaoColNOME"))), oErroSql)
            Else
                ex = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDa"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), oErroSql)
            End If
            ' caso a transação seja criada internamente, executa RollBack
            If Not bTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Rethrown from inside Catch; Finally still runs first and releases the connection
            ' when it is not an outside one.
            Throw ex
        Catch e As Exception
            ex = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDa"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), e)
            ' caso a transação seja criada internamente, executa RollBack
            If Not bTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex
        Finally
            If bInsert AndAlso ex IsNot Nothing Then obj._CodQuestaoRecepcaoFatosCausadores = Nothing
            ' fecha a conexão
            If Not bTrans Then ReleaseDBConnection(cnProducao)
        End Try

        ' se cougrou uma exceção durante a carga, lança uma
        If Not ex Is Nothing Then Throw ex
    End Sub

    #End Region

    #Region "Remoção"

    ''' <summary>
    ''' Remove do banco um QuestoesRecepcaoFatosCausadores.
    ''' </summary>
    ''' <param name="obj">Objeto BOCore.BOQuestoesRecepcaoFatosCausadores a ser removido.</param>
    ''' <param name="Trans">Objeto de transação TrueTransaction. Opcional.</param>
    ''' <remarks>
    ''' Lança ApplicationException caso algum erro ocorra durante o processo.
    ''' Lança SqlException caso registro seja referenciado em outra tabela.
    ''' </remarks>
    Public Shared Sub Remove(ByRef obj As BOQuestoesRecepcaoFatosCausadores, Optional ByVal Trans As Object = Nothing)
        ' Deletes a single row by primary key. obj must have a key: Value on an empty key throws,
        ' which becomes a removal error, and any transaction opened here is rolled back.
        Dim cnProducao As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bTrans As Boolean   ' Indica o uso de transação externa

        ' Estabelece a conexão com o banco de dados
        If Trans Is Nothing Then
            bTrans = False
            Try
                cnProducao = GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), e)
            End Try
        Else
            ' usa a transação informada
            bTrans = True
            cnProducao = Trans.Connection
        End If

        Try
            ' caso a transação não foi criada externamente,
            ' cria uma transação
            If Not bTrans Then
                ' Own transaction, so a failed delete leaves nothing half-done.
                Trans = cnProducao.BeginTransaction()
            End If

            Using cmd As New SqlCommand

                ' preenche o schema e a transação do comando
                cmd.Connection = cnProducao
                cmd.Transaction = Trans

                ' adiciona parâmetros de pesquisa ao comando
                With cmd
                    ' gera o comando
                    sb = New StringBuilder
                    sb.Append("DELETE FROM QUESTOES_RECEPCAO_FATOS_CAUSADORES ")
                    sb.Append("WHERE	COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES = @COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES ")

                    .Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES", obj._CodQuestaoRecepcaoFatosCausadores.Value)

                    ' deleta o registro
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()

                    .CommandText = sb.ToString
                    .ExecuteNonQuery()

                End With
            End Using

            ' Se a transação não é externa, comita.
            If Not bTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch oErroSql As SqlException
            ' 547 is the SQL Server constraint-conflict error, raised here when another table
            ' still references this row.
            If oErroSql.Number = SQL_POSSUI_DEPENDENCIAS Then 'Erro de ação conflitante em chave estrangeira
                ex = New ApplicationException(String.Format(Valor("WErroDependenciaF"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), oErroSql)
            Else
                ex = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDa"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), oErroSql)
            End If
            ' caso a transação seja criada internamente, executa RollBack
            If Not bTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch e As Exception
            ' caso a transação seja criada internamente, executa RollBack
            ex = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDa"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), e)
            If Not bTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' fecha a conexão
        If Not bTrans Then ReleaseDBConnection(cnProducao)

        ' se cougrou uma exceção durante a carga, lança uma
        If Not ex Is Nothing Then Throw ex
    End Sub
    ''' <summary>
    ''' Remove um conjunto de QuestoesRecepcaoFatosCausadores do banco de acordo com o filtro especificado. O filtro
    ''' não pode ficar em branco, e todos os campos que são informádos são juntados em um AND.
    ''' </summary>
    ''' <param name="Filtro">Filtro com parâmetros de remoção.</param>
    ''' <param name="Trans">Objeto de transação. Opcional.</param>
    ''' <remarks>
    ''' Lança ApplicationException caso algum erro ocorra durante o processo.
    ''' Lança SqlException caso registro seja referenciado em outra tabela.
    ''' </remarks>
    Public Shared Sub Remove(ByVal Filtro As FiltroQuestoesRecepcaoFatosCausadores, Optional ByVal Trans As Object = Nothing)
        ' Two guards stop a delete of the whole table. One catches a Nothing filter; the other
        ' catches a filter with no field set, which would add no WHERE. Every field that is set is
        ' joined with AND.
        Dim cnProducao As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bTrans As Boolean   ' Indica o uso de transação externa

        ' Impede remoção de todas as QuestoesRecepcaoFatosCausadores
        If Filtro Is Nothing Then
            Throw New ApplicationException("Remoção sem filtro não permitida.")
        End If

        ' Estabelece a conexão com o banco de dados
        If Trans Is Nothing Then
            bTrans = False
            Try
                cnProducao = GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), e)
            End Try
        Else
            ' usa a transação informada
            bTrans = True
            cnProducao = Trans.Connection
        End If

        Try
            ' caso a transação não foi criada externamente,
            ' cria uma transação
            If Not bTrans Then
                Trans = cnProducao.BeginTransaction()
            End If

            Using cmd As New SqlCommand

                ' preenche o schema e a transação do comando
                cmd.Connection = cnProducao
                cmd.Transaction = Trans

                ' adiciona parâmetros de pesquisa ao comando
                With cmd
                    ' gera o comando
                    Dim bFiltro As Boolean = False
                    sb = New StringBuilder
                    sb.Append("DELETE FROM QUESTOES_RECEPCAO_FATOS_CAUSADORES ")
                    ' The table is named again as P because the conditions from MontaFiltros use
                    ' that alias.
                    sb.Append(" FROM QUESTOES_RECEPCAO_FATOS_CAUSADORES P ")
                    ' aplica os filtros
                    MontaFiltros(Filtro, sb, cmd, bFiltro)
                    If Not bFiltro Then
                        ' Thrown inside the Try, so it is caught below, wrapped in the removal
                        ' message, and the internal transaction is rolled back.
                        Throw New ApplicationException("Remoção sem filtro não permitida.")
                    End If

                    ' deleta os registros
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()

                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            ' Se a transação não é externa, comita.
            If Not bTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch oErroSql As SqlException
            ' 547 is the SQL Server constraint-conflict error; any matching row that is still
            ' referenced elsewhere makes the whole delete fail and roll back.
            If oErroSql.Number = SQL_POSSUI_DEPENDENCIAS Then 'Erro de ação conflitante em chave estrangeira
                ex = New ApplicationException(String.Format(Valor("WErroDependenciaF"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), oErroSql)
            Else
                ex = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDa"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), oErroSql)
            End If
            ' caso a transação seja criada internamente, executa RollBack
            If Not bTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch e As Exception
            ' caso a transação seja criada internamente, executa RollBack
            ex = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDa"), Valor("TabQUESTOES_RECEPCAO_FATOS_CAUSADORESSingular")), e)
            If Not bTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' fecha a conexão
        If Not bTrans Then ReleaseDBConnection(cnProducao)

        ' se cougrou uma exceção durante a carga, lança uma
        If Not ex Is Nothing Then Throw ex

    End Sub

    #End Region

    #Region "Parâmetros Command"

    ''' <summary>
    ''' Only fields that have a value are passed through with their value; a field left as Nothing
    ''' is sent as DBNull, so the column is written as NULL.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOQuestoesRecepcaoFatosCausadores)
        With oCmd

            If obj._CodQuestaoRecepcaoFatosCausadores.HasValue Then
                .Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO_FATOS_CAUSADORES", obj._CodQuestaoRecepcaoFatosCausadores.Value)
            End If

            If (obj._CodQuestaoRecepcao Is Nothing) Then
                .Parameters.Add("@COD_QUESTAO_RECEPCAO", SqlDbType.VarChar)
                .Parameters("@COD_QUESTAO_RECEPCAO").Value = DBNull.Value
            Else
                .Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO", obj._CodQuestaoRecepcao)
            End If

            If (obj._CodFato Is Nothing) Then
                .Parameters.Add("@COD_FATO", SqlDbType.VarChar)
                .Parameters("@COD_FATO").Value = DBNull.Value
            Else
                .Parameters.AddWithValue("@COD_FATO", obj._CodFato)
            End If

            If (obj._Exibir Is Nothing) Then
                .Parameters.Add("@EXIBIR", SqlDbType.Int)
                .Parameters("@EXIBIR").Value = DBNull.Value
            Else
                .Parameters.AddWithValue("@EXIBIR", obj._Exibir.Value)
            End If

        End With
    End Sub

    #End Region

End Class

#End Region
