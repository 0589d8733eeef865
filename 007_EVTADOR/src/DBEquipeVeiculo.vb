Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

''' <summary>
''' Data access for EQUIPES_VEICULOS. Every public method takes an optional Trans. When it is
''' Nothing, the method opens its own connection and releases it before returning. When it is given,
''' its connection is used and never released here.
''' </summary>
Public Class DBEquipeVeiculo

    ''' <summary>
    ''' Loads the row with the given COD_EV into obj and returns True. When no row exists it returns
    ''' False and leaves obj unchanged. Load errors are held until the connection is released, then
    ''' thrown as ApplicationException; a failure to open the connection is thrown at once.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOEquipeVeiculo, _
                                    ByVal CodEv As Integer, _
                                    Optional ByVal Trans As Object = Nothing) As Boolean

        Dim cn As SqlClient.SqlConnection = Nothing
        'Para acesso ao banco
        Dim sqlTXT As StringBuilder
        'Para montagem da string
        Dim ex As ApplicationException = Nothing
        'Para tratamento de erro no comando
        Dim dr As SqlClient.SqlDataReader = Nothing
        'Para execução da query
        Dim bExiste As Boolean = False
        'Se o registro foi encontrado

        If Trans Is Nothing Then
            Try
                'Criar e abrir a conexão com o banco de dados
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex2 As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_VEICULOSSingular")), ex2)
            End Try
        Else
            'Atribuir a conexao recebida como parametro a conexão com o banco
            'Igual a conexao com o banco ao command via transacao
            cn = CType(Trans.Connection, SqlConnection)

        End If

        Try
            'Construir o string SQL com os parametros.
            sqlTXT = New StringBuilder
            sqlTXT.Append(SqlSelect())
            sqlTXT.Append("WHERE  COD_EV = @COD_EV ")

            Using cm As New SqlClient.SqlCommand(sqlTXT.ToString, cn)
                'preencher o command com os parametros(PK)
                cm.Parameters.AddWithValue("@COD_EV", CodEv)

                'Executar o command
                If Trans IsNot Nothing Then
                    ' SqlClient rejects a command on a connection with a pending transaction
                    ' unless the command is enlisted in it, so Transaction must be set whenever
                    ' Trans is given.
                    cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If

                dr = cm.ExecuteReader

                If dr.Read Then
                    bExiste = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch exp As Exception
            'Liberar o DR se necessário
            DBControl.FechaDataReader(dr)

            'Montar a mensagem de erro
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEQUIPES_VEICULOSSingular")), exp)
        End Try

        'Liberar a conexao com o banco SE necessário
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If


        'Se houve erro, dispara a excessão ApplicationException criada
        If Not ex Is Nothing Then
            Throw ex
        End If

        'retorna se o registro foi carregado
        Return bExiste
    End Function

    ''' <summary>
    ''' Loads the first row of a team, narrowed to an exact DATAHORA when one is given, and returns
    ''' True when found. CodEquipe must have a value; .Value on an empty one throws, and that
    ''' surfaces as a load error. With no DATAHORA and several rows, there is no ORDER BY to decide
    ''' which row is loaded.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOEquipeVeiculo,
                                      ByVal CodEquipe As Integer?,
                                      ByVal Datahora As Date?,
                                            Optional Trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        'Para acesso ao banco
        Dim sqlTXT As StringBuilder
        'Para montagem da string
        Dim ex As ApplicationException = Nothing
        'Para tratamento de erro no comando
        Dim dr As SqlClient.SqlDataReader = Nothing
        'Para execução da query
        Dim bExiste As Boolean = False
        'Se o registro foi encontrado

        If Trans Is Nothing Then
            Try
                'Criar e abrir a conexão com o banco de dados
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex2 As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_VEICULOSSingular")), ex2)
            End Try
        Else
            'Atribuir a conexao recebida como parametro a conexão com o banco
            'Igual a conexao com o banco ao command via transacao
            cn = CType(Trans.Connection, SqlConnection)

        End If

        Try
            Using cm As New SqlClient.SqlCommand
                'Construir o string SQL com os parametros.
                sqlTXT = New StringBuilder
                sqlTXT.Append(SqlSelect())

                sqlTXT.Append("WHERE  COD_EQUIPE = @COD_EQUIPE ")
                cm.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe.Value)
                If Datahora.HasValue Then
                    sqlTXT.Append("AND  DATAHORA = @DATAHORA ")
                    cm.Parameters.AddWithValue("@DATAHORA", Datahora.Value)
                End If

                'preencher o command com o SQL text a ser executado
                cm.CommandText = sqlTXT.ToString
                'preencher o command com a conexão a ser utilizada
                cm.Connection = cn
                'Executar o command
                If Trans IsNot Nothing Then
                    cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If

                dr = cm.ExecuteReader

                If dr.Read Then
                    bExiste = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' Clearing dr keeps the Catch from handling a reader that is already closed.
                dr = Nothing
            End Using

        Catch ex3 As Exception
            'Liberar o DR se necessário
            DBControl.FechaDataReader(dr)

            'Montar a mensagem de erro
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEQUIPES_VEICULOSSingular")), ex3)
        End Try

        'Liberar a conexao com o banco SE necessário
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If


        'Se houve erro, dispara a excessão ApplicationException criada
        If Not ex Is Nothing Then
            Throw ex
        End If

        'retorna se o registro foi carregado
        Return bExiste
    End Function


    ''' <summary>
    ''' Returns the rows matching Filtro as a DataTable; a Nothing filter returns all rows. nMaxReg
    ''' above zero limits the row count, and zero or less means no limit.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroEquipeVeiculo, _
                                     Optional ByVal nMaxReg As Integer = 0, _
                                     Optional ByVal Trans As Object = Nothing, _
                                     Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        'Transação
        Dim cn As SqlClient.SqlConnection = Nothing
        'Para acesso ao banco
        Dim sqlTXT As StringBuilder
        'Para montagem da string
        Dim ex As ApplicationException = Nothing
        'Para tratamento de erro no comando
        Dim bWhere As Boolean = False
        'Se o registro foi encontrado
        Dim dt As New DataTable
        'para armazenar os dados a serem carregados

        If Trans Is Nothing Then
            Try
                'Criar e abrir a conexão com o banco de dados
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex2 As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_VEICULOSSingular")), ex2)
            End Try
        Else
            'Atribuir a conexao recebida como parametro a conexão com o banco
            'Igual a conexao com o banco ao command via transacao
            cn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using cm As New SqlClient.SqlCommand
                'Construir o string SQL com os parametros.
                sqlTXT = New StringBuilder
                sqlTXT.Append(SqlSelect())

                'Verificar a necessidade de filtragem de primeiros registros
                If nMaxReg > 0 Then
                    ' Replace changes every "SELECT" in the text. SqlSelect holds exactly one, so
                    ' nMaxReg = 50 gives "SELECT TOP 50 COD_EQUIPE ...". Without an ORDER BY,
                    ' which rows TOP keeps is up to SQL Server.
                    sqlTXT.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                'Verificar a necessidade de montar filtragem
                MontaFiltros(Filtro, sqlTXT, cm, bWhere)

                'preencher o command com o SQL text a ser executado
                cm.CommandText = sqlTXT.ToString
                'preencher o command com a conexão a ser utilizada
                cm.Connection = cn
                'Executar o command
                If Trans IsNot Nothing Then
                    cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                'Command Preenchido e SELECT montado
                'Usar SqlDataAdapter para preencher o DataTable

                dt = New DataTable

                Using da As New SqlClient.SqlDataAdapter(cm)
                    da.Fill(dt)
                End Using
            End Using
        Catch ex3 As Exception
            'Montar a mensagem de erro
            ex = New ApplicationException(String.Format("{1} {0}", String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEQUIPES_VEICULOSSingular")), cn.Database), ex3)
        End Try

        'Liberar a conexao com o banco SE necessário
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If

        'Se houve erro o DT não foi carregado. Dispara a excessão ApplicationException criada
        If Not ex Is Nothing Then
            Throw ex
        End If

        'retorna o DataTable com registros
        Return dt
    End Function

    ''' <summary>
    ''' Runs the same query as CarregaDT and returns one BOEquipeVeiculo per row. No match gives an
    ''' empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEquipeVeiculo, _
                                        Optional ByVal nMaxReg As Integer = 0, _
                                        Optional ByVal Trans As Object = Nothing, _
                                        Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOEquipeVeiculo()
        'Transação
        Dim cn As SqlClient.SqlConnection = Nothing
        'Para acesso ao banco
        Dim sqlTXT As StringBuilder
        'Para montagem da string
        Dim ex As ApplicationException = Nothing
        'Para tratamento de erro no comando
        Dim dr As SqlClient.SqlDataReader = Nothing
        'Para execução da query
        Dim bWhere As Boolean = False
        'Se o registro foi encontrado
        Dim AL As New ArrayList
        'Para armazenar os objetos carregados
        Dim objCarregado As BOEquipeVeiculo

        If Trans Is Nothing Then
            Try
                'Criar e abrir a conexão com o banco de dados
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex2 As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_VEICULOSSingular")), ex2)
            End Try
        Else
            'Atribuir a conexao recebida como parametro a conexão com o banco
            'Igual a conexao com o banco ao command via transacao
            cn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using cm As New SqlClient.SqlCommand
                'Construir o string SQL com os parametros.
                sqlTXT = New StringBuilder
                sqlTXT.Append(SqlSelect())

                'Verificar a necessidade de filtragem de primeiros registros
                If nMaxReg > 0 Then
                    sqlTXT.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                'Verificar a necessidade de montar filtragem
                MontaFiltros(Filtro, sqlTXT, cm, bWhere)

                'preencher o command com o SQL text a ser executado
                cm.CommandText = sqlTXT.ToString
                'preencher o command com a conexão a ser utilizada
                cm.Connection = cn
                'Executar o command
                If Trans IsNot Nothing Then
                    cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                'Command Preenchido e SELECT montado
                'Usar DataReader para carregar os objetos

                dr = cm.ExecuteReader
                Do While dr.Read
                    objCarregado = New BOEquipeVeiculo
                    CarregaDR(dr, objCarregado)
                    AL.Add(objCarregado)
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex3 As Exception
            'Liberar o DR se necessário
            DBControl.FechaDataReader(dr)

            'Montar a mensagem de erro
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEQUIPES_VEICULOSSingular")), ex3)
        End Try

        'Liberar a conexao com o banco SE não é compartilhada
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If

        'Se houve erro o array não foi carregado. Dispara a excessão ApplicationException criada
        If Not ex Is Nothing Then
            Throw ex
        End If

        'Retorna o array com objetos carregados
        Return CType(AL.ToArray(GetType(BOEquipeVeiculo)), BOEquipeVeiculo())
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEquipeVeiculo, _
                                      ByRef sb As StringBuilder, _
                                      ByRef oCmd As SqlClient.SqlCommand, _
                                      ByRef bWhere As Boolean)

        If Filtro Is Nothing Then
            'Se não não existe não monta filtros
            Exit Sub
        End If

        'DATAHORAFIM IS NULL
        If Filtro.DatahoraFimNula.HasValue AndAlso Filtro.DatahoraFimNula.Value Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica sem parâmetro
            sb.Append("	P.DATAHORAFIM IS NULL ")
        End If

        'COD_EQUIPE = @CodEquipe
        If Filtro.CodEquipe.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@CodEquipe)
            sb.Append("	P.COD_EQUIPE = @CodEquipe ")
            'Para ação específica COD_EQUIPE
            oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
        End If

        'COD_EQUIPE >= @Cod_Equipe 
        If Filtro.CodEquipeI.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@CodEquipeI)
            sb.Append("	P.COD_EQUIPE >= @CodEquipeI ")
            'Para ação específica COD_EQUIPE
            oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
        End If
        'COD_EQUIPE <= @Cod_Equipe 
        If Filtro.CodEquipeF.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@CodEquipeF)
            sb.Append("	P.COD_EQUIPE <= @CodEquipeF ")
            'Para ação específica COD_EQUIPE
            oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
        End If

        'COD_EV = @CodEv
        If Filtro.CodEv.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@CodEv)
            sb.Append("	P.COD_EV = @CodEv ")
            'Para ação específica COD_EV
            oCmd.Parameters.AddWithValue("@CodEv", Filtro.CodEv.Value)
        End If

        'COD_EV >= @Cod_Ev 
        If Filtro.CodEvI.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@CodEvI)
            sb.Append("	P.COD_EV >= @CodEvI ")
            'Para ação específica COD_EV
            oCmd.Parameters.AddWithValue("@CodEvI", Filtro.CodEvI.Value)
        End If
        'COD_EV <= @Cod_Ev 
        If Filtro.CodEvF.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@CodEvF)
            sb.Append("	P.COD_EV <= @CodEvF ")
            'Para ação específica COD_EV
            oCmd.Parameters.AddWithValue("@CodEvF", Filtro.CodEvF.Value)
        End If

        'COD_USUARIO = @CodUsuario
        If Filtro.CodUsuario.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@CodUsuario)
            sb.Append("	P.COD_USUARIO = @CodUsuario ")
            'Para ação específica COD_USUARIO
            oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
        End If

        'COD_USUARIO >= @Cod_Usuario 
        If Filtro.CodUsuarioI.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@CodUsuarioI)
            sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
            'Para ação específica COD_USUARIO
            oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
        End If
        'COD_USUARIO <= @Cod_Usuario 
        If Filtro.CodUsuarioF.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@CodUsuarioF)
            sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
            'Para ação específica COD_USUARIO
            oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
        End If

        'COD_VEICULO = @CodVeiculo
        If Filtro.CodVeiculo.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@CodVeiculo)
            sb.Append("	P.COD_VEICULO = @CodVeiculo ")
            'Para ação específica COD_VEICULO
            oCmd.Parameters.AddWithValue("@CodVeiculo", Filtro.CodVeiculo.Value)
        End If

        'COD_VEICULO >= @Cod_Veiculo 
        If Filtro.CodVeiculoI.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@CodVeiculoI)
            sb.Append("	P.COD_VEICULO >= @CodVeiculoI ")
            'Para ação específica COD_VEICULO
            oCmd.Parameters.AddWithValue("@CodVeiculoI", Filtro.CodVeiculoI.Value)
        End If
        'COD_VEICULO <= @Cod_Veiculo 
        If Filtro.CodVeiculoF.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@CodVeiculoF)
            sb.Append("	P.COD_VEICULO <= @CodVeiculoF ")
            'Para ação específica COD_VEICULO
            oCmd.Parameters.AddWithValue("@CodVeiculoF", Filtro.CodVeiculoF.Value)
        End If

        'DATAHORA = @Datahora
        If Filtro.Datahora.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@Datahora)
            sb.Append("	P.DATAHORA = @Datahora ")
            'Para ação específica DATAHORA
            oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
        End If

        'DATAHORA >= @Datahora 
        If Filtro.DatahoraI.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@DatahoraI)
            sb.Append("	P.DATAHORA >= @DatahoraI ")
            'Para ação específica DATAHORA
            oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
        End If
        'DATAHORA <= @Datahora 
        If Filtro.DatahoraF.HasValue Then
            'Adicionar WHERE ou AND, dependendo da necessidade
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            'Para ação específica com parâmetro (@DatahoraF)
            sb.Append("	P.DATAHORA <= @DatahoraF ")
            'Para ação específica DATAHORA
            oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
        End If

    End Sub

    ''' <summary>
    ''' The column list must hold every column CarregaDR reads by name. It must also keep the alias
    ''' P used by MontaFiltros and the trailing space that lets WHERE be appended directly. "SELECT"
    ''' must appear only once for the TOP replacement to work.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        'Esta função deve conter todos os campos necessários para 
        'preencher TODAS as propriedades do objeto!
        Dim RetSQL As New StringBuilder

        RetSQL.Append("SELECT	COD_EQUIPE ")
        RetSQL.Append("	,COD_EV ")
        RetSQL.Append("	,COD_USUARIO ")
        RetSQL.Append("	,COD_VEICULO ")
        RetSQL.Append("	,DATAHORA ")
        RetSQL.Append("	,DATAHORAFIM ")
        RetSQL.Append("	,DATAHORA_REGISTRO ")
        RetSQL.Append("FROM	EQUIPES_VEICULOS P ")

        Return RetSQL.ToString
    End Function


    ''' <summary>
    ''' Copies the current reader row into obj, turning DBNull into Nothing. The reader must already
    ''' be positioned on a row.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, _
                                    ByRef obj As BOEquipeVeiculo)
        'Esta função não pode ter nenhum acesso a BD.
        'Apenas carrega os atributos do objeto com os dados contidos no DR

        If oDR("COD_EQUIPE") IsNot System.DBNull.Value Then
            obj._CodEquipe = CType(oDR("COD_EQUIPE"), Integer)
        Else
            obj._CodEquipe = Nothing
        End If

        If oDR("COD_EV") IsNot System.DBNull.Value Then
            obj._CodEv = CType(oDR("COD_EV"), Integer)
        Else
            obj._CodEv = Nothing
        End If

        If oDR("COD_USUARIO") IsNot System.DBNull.Value Then
            obj._CodUsuario = CType(oDR("COD_USUARIO"), Integer)
        Else
            obj._CodUsuario = Nothing
        End If

        If oDR("COD_VEICULO") IsNot System.DBNull.Value Then
            obj._CodVeiculo = CType(oDR("COD_VEICULO"), Integer)
        Else
            obj._CodVeiculo = Nothing
        End If

        If oDR("DATAHORA") IsNot System.DBNull.Value Then
            obj._Datahora = CType(oDR("DATAHORA"), Date)
        Else
            obj._Datahora = Nothing
        End If

        If oDR("DATAHORAFIM") IsNot System.DBNull.Value Then
            obj._Datahorafim = CType(oDR("DATAHORAFIM"), Date)
        Else
            obj._Datahorafim = Nothing
        End If

        If oDR("DATAHORA_REGISTRO") IsNot System.DBNull.Value Then
            obj._DatahoraRegistro = CType(oDR("DATAHORA_REGISTRO"), Date)
        Else
            obj._DatahoraRegistro = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Inserts or updates one EQUIPES_VEICULOS row from obj. After a plain insert, obj._CodEv holds
    ''' the new identity. Every failure ends as an ApplicationException.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEquipeVeiculo, _
                            Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        'Para acesso ao banco
        Dim sqlTXT As StringBuilder
        'Para montagem da string
        Dim ex As ApplicationException = Nothing
        'Para tratamento de erro no comando
        Dim IsInsert As Boolean
        Dim bTransExterna As Boolean


        ' bTransExterna is False when no transaction was passed in. This method then owns the
        ' transaction: it begins it, commits or rolls it back, and releases the connection. When
        ' True, the caller's transaction and connection are used and left open.
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                'Criar e abrir a conexão com o banco de dados
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex2 As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_VEICULOSSingular")), ex2)
            End Try
        Else
            bTransExterna = True
            'Atribuir a conexao recebida como parametro a conexão com o banco
            'Igual a conexao com o banco ao command via transacao
            cn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If bTransExterna = False Then
                'Se não existe transacao, cria uma transacao para a função ou procedimento
                Trans = cn.BeginTransaction
            End If

            Using cm As New SqlClient.SqlCommand
                'atribuir a conexão usada pelo command à transacao.
                cm.Connection = cn
                'preencher o command com a transacao ativa
                cm.Transaction = CType(Trans, SqlClient.SqlTransaction)
                'Construir o string SQL com os parametros para INSERT OU UPDATE.
                sqlTXT = New StringBuilder

                With cm
                    'definir se é INSERT OU UPDATE
                    If obj._CodEv Is Nothing Or obj.SaveAs Then
                        IsInsert = True
                        'É INSERT
                        'Construir o string SQL com os parametros para INSERT.
                        sqlTXT.Append("INSERT INTO EQUIPES_VEICULOS( ")
                        sqlTXT.Append("	COD_EQUIPE ")
                        sqlTXT.Append("	,COD_USUARIO ")
                        sqlTXT.Append("	,COD_VEICULO ")
                        sqlTXT.Append("	,DATAHORA ")
                        sqlTXT.Append("	,DATAHORA_REGISTRO ")
                        If obj.SaveAs AndAlso obj._CodEv IsNot Nothing Then
                            sqlTXT.Append("	,COD_EV ")
                        End If
                        sqlTXT.Append(") VALUES ( ")
                        sqlTXT.Append("	@COD_EQUIPE ")
                        sqlTXT.Append("	,@COD_USUARIO ")
                        sqlTXT.Append("	,@COD_VEICULO ")
                        ' On INSERT, DATAHORA and DATAHORA_REGISTRO always come from the server
                        ' clock. The object's values, sent below as @DATAHORA and
                        ' @DATAHORA_REGISTRO, are not referenced by this statement, and
                        ' DATAHORAFIM is not written.
                        sqlTXT.Append("	,GETDATE() ")
                        sqlTXT.Append("	,GETDATE() ")
                        ' COD_EV and its value are both appended last, so the column list and the
                        ' VALUES list stay aligned.
                        If obj.SaveAs AndAlso obj._CodEv IsNot Nothing Then
                            sqlTXT.Append("	, @COD_EV ")
                        End If
                        sqlTXT.Append(") ")

                    Else
                        IsInsert = False
                        'É UPDATE
                        sqlTXT.Append("UPDATE EQUIPES_VEICULOS SET ")
                        sqlTXT.Append("	COD_EQUIPE = @COD_EQUIPE ")
                        sqlTXT.Append("	,COD_USUARIO = @COD_USUARIO ")
                        sqlTXT.Append("	,COD_VEICULO = @COD_VEICULO ")
                        sqlTXT.Append("	,DATAHORA = @DATAHORA ")
                        sqlTXT.Append("	,DATAHORA_REGISTRO = @DATAHORA_REGISTRO ")
                        ' DATAHORAFIM is set only when the object has one, so an UPDATE never
                        ' clears an end time back to NULL.
                        If obj.Datahorafim.HasValue Then
                            sqlTXT.Append("	,DATAHORAFIM = @DATAHORAFIM ")
                        End If
                        sqlTXT.Append("WHERE	COD_EV = @COD_EV ")
                    End If
                    ' @COD_EV is bound for the UPDATE and for a SaveAs with a _CodEv, the only
                    ' INSERT that names it. A SaveAs with no _CodEv stays a plain insert.
                    If IsInsert = False Or (obj.SaveAs AndAlso obj._CodEv IsNot Nothing) Then
                        'COD_EV INT      
                        .Parameters.AddWithValue("@COD_EV", obj._CodEv.Value)
                    End If

                    'COD_EQUIPE INT    
                    If obj._CodEquipe.HasValue Then
                        .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
                    Else
                        .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                        .Parameters("@COD_EQUIPE").Value = DBNull.Value
                    End If

                    'COD_USUARIO INT    
                    If obj._CodUsuario.HasValue Then
                        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                        .Parameters("@COD_USUARIO").Value = DBNull.Value
                    End If

                    'COD_VEICULO INT    
                    If obj._CodVeiculo.HasValue Then
                        .Parameters.AddWithValue("@COD_VEICULO", obj._CodVeiculo.Value)
                    Else
                        .Parameters.Add("@COD_VEICULO", SqlDbType.Int)
                        .Parameters("@COD_VEICULO").Value = DBNull.Value
                    End If

                    'DATAHORA DATE    
                    If obj.Datahora.HasValue Then
                        .Parameters.AddWithValue("@DATAHORA", obj.Datahora.Value)
                    Else
                        ' A missing DATAHORA is sent as the current time plus 10 ms; only the
                        ' UPDATE statement uses it.
                        .Parameters.AddWithValue("@DATAHORA", BOMisc.DataHoraAtual(Nothing, Nothing).AddMilliseconds(10))
                    End If

                    'DATAHORAFIM DATE    
                    If obj._Datahorafim.HasValue Then
                        .Parameters.AddWithValue("@DATAHORAFIM", obj._Datahorafim.Value)
                    Else
                        .Parameters.Add("@DATAHORAFIM", SqlDbType.Date)
                        .Parameters("@DATAHORAFIM").Value = DBNull.Value
                    End If

                    'DATAHORA_REGISTRO DATE    
                    If obj._DatahoraRegistro.HasValue Then
                        .Parameters.AddWithValue("@DATAHORA_REGISTRO", obj._DatahoraRegistro.Value)
                    Else
                        .Parameters.Add("@DATAHORA_REGISTRO", SqlDbType.Date)
                        .Parameters("@DATAHORA_REGISTRO").Value = DBNull.Value
                    End If


                    'CONCLUIR.
                    'preencher o command com o SQL text a ser executado
                    .CommandText = sqlTXT.ToString
                    'Executar o SQL
                    If .ExecuteNonQuery = 0 Then
                        'Falha de concorrência. Alguem alterou o registro.

                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabEQUIPES_VEICULOSSingular")))
                        If bTransExterna = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        'Emitir o erro
                        Exit Try
                    End If
                End With
                'Salvou.
                If IsInsert = True And Not (obj.SaveAs AndAlso obj._CodEv IsNot Nothing) Then
                    'Se INSERT, carregar os CAMPOS IDENTY -----------------
                    cm.Parameters.Clear()
                    ' @@IDENTITY is the last identity value generated in this session, including
                    ' one produced by a trigger. It must run on the same connection and
                    ' transaction, right after the INSERT. SaveAs inserts with a COD_EV supply it
                    ' themselves and skip this.
                    cm.CommandText = "SELECT @@IDENTITY"
                    'Usar a sub que também carrega a PROPRIEDADE DO OBJETO
                    obj._CodEv = CInt(cm.ExecuteScalar)
                    'Fim Se INSERT, carregar os CAMPOS IDENTY ----------------######
                End If
            End Using

            If bTransExterna = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch e As SqlClient.SqlException
            'Tratamento de erro padrão em Visual Basic .NET
            If e.Number = SQL_CHAVE_DUPLICADA Or e.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabEQUIPES_VEICULOSSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmEquipesVeiculosColCOD_EQUIPE"), ML.Valor("frmEquipesVeiculosColDATAHORA"))), e)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabEQUIPES_VEICULOSSingular")), e)
            End If
            'Desfaz a transação local se houver
            If bTransExterna = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Throwing here still runs Finally, which releases the connection only when this
            ' method opened it.
            Throw ex

        Catch exp As Exception
            'Tratamento de erro padrão
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabEQUIPES_VEICULOSSingular")), exp)
            'Desfaz a transação local, se houver
            If bTransExterna = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex

        Finally
            'Libera conexao com o banco de dados
            If bTransExterna = False Then
                DBControl.ReleaseDBConnection(cn)
            End If
        End Try

        If Not ex Is Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row with obj._CodEv, which must have a value. The affected row count is not
    ''' checked, so a row that no longer exists gives no error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEquipeVeiculo, _
                             Optional ByVal Trans As Object = Nothing)

        Dim cn As SqlClient.SqlConnection = Nothing
        'Para acesso ao banco
        Dim sqlTXT As StringBuilder
        'Para montagem da string
        Dim ex As ApplicationException = Nothing
        'Para tratamento de erro no comando
        Dim bTransExterna As Boolean

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                'Criar e abrir a conexão com o banco de dados
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex2 As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_VEICULOSSingular")), ex2)
            End Try
        Else
            bTransExterna = True
            'Atribuir a conexao recebida como parametro a conexão com o banco
            'Igual a conexao com o banco ao command via transacao
            cn = CType(Trans.Connection, SqlConnection)

        End If

        Try
            If bTransExterna = False Then
                'Como é Remove e não tem Transacao, cria uma transacao para remover
                Trans = cn.BeginTransaction
            End If

            Using cm As New SqlClient.SqlCommand
                'atribuir a conexão usada pelo command à transacao.
                cm.Connection = cn
                'preencher o command com a transacao ativa
                cm.Transaction = CType(Trans, SqlClient.SqlTransaction)

                With cm
                    'Construir o string SQL com os parametros.
                    sqlTXT = New StringBuilder
                    sqlTXT.Append("DELETE FROM EQUIPES_VEICULOS ")
                    sqlTXT.Append("WHERE	COD_EV = @COD_EV ")
                    .Parameters.AddWithValue("@COD_EV", obj._CodEv.Value)


                    'preencher o command com o SQL text a ser executado
                    .CommandText = sqlTXT.ToString

                    'Executar o SQL
                    .ExecuteNonQuery()
                End With
            End Using

            If bTransExterna = False Then
                'Se não havia transacao, foi criada, então....
                'Comita a Transacao local
                Trans.Commit()
                'Libera a Transacao local
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch e As SqlClient.SqlException
            'Tratamento de erro padrão em Visual Basic .NET
            If e.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabEQUIPES_VEICULOSSingular")), e)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabEQUIPES_VEICULOSSingular")), e)
            End If
            'Desfaz a transação local, se houver
            If bTransExterna = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch exp As Exception
            'Tratamento de erro padrão
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabEQUIPES_VEICULOSSingular")), exp)
            'Desfaz a transação local, se houver
            If bTransExterna = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' The connection is released after the Try on success and failure alike; any error is
        ' thrown only afterwards.
        If bTransExterna = False Then
            'Libera conexao com o banco de dados
            DBControl.ReleaseDBConnection(cn)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Closes every open assignment of the team by setting DATAHORAFIM to the current time, when
    ''' its vehicle differs from obj's or when obj has no vehicle. An open assignment for the same
    ''' vehicle only gets DATAHORA_REGISTRO refreshed. Open assignments with no vehicle are left
    ''' untouched, and obj itself is never saved here. Returns True when the team has no open
    ''' assignment with a vehicle.
    ''' </summary>
    Public Shared Function EquipeVeiculoSalva(ByVal obj As BOEquipeVeiculo, ByVal Optional Trans As Object = Nothing) As Boolean
        'Retorna FALSE se já existe vínculo equipe-veículo em andamento com o mesmo veículo, TRUE caso contrário.
        Dim r As Boolean = True

        Try
            ' Sorting ascending by DATAHORA means the newest open assignment is handled last.
            ' obj._CodEquipe must have a value; .Value on an empty one throws, and that is
            ' rethrown as a save error.
            For Each ev As BOEquipeVeiculo In BOEquipeVeiculo.CarregaLista(New FiltroEquipeVeiculo With {.CodEquipe = obj._CodEquipe.Value, .DatahoraFimNula = True}, Integer.MaxValue, Trans, eDatabases.Producao).OrderBy(Function(x) x.Datahora)
                If ev.CodVeiculo.HasValue Then
                    'Se já há aluma equipevedículo em andamento com veículo diferente do indicado...
                    If (obj._CodVeiculo.HasValue AndAlso obj._CodVeiculo.Value <> ev.CodVeiculo.Value) Or (Not obj._CodVeiculo.HasValue) Then
                        ev._Datahorafim = BOMisc.DataHoraAtual(Trans, Nothing)
                        ev.Salva(Trans)
                        r = True
                    ElseIf obj._CodVeiculo.HasValue AndAlso obj._CodVeiculo.Value = ev.CodVeiculo.Value Then
                        'Se já existe vínculo equipe-veículo...
                        'Não cria outro vínculo
                        'Atualiza apenas a data-hora última atualização
                        ev._DatahoraRegistro = BOMisc.DataHoraAtual(Trans, Nothing)
                        ev.Salva(Trans)
                        ' r is overwritten on each row that has a vehicle, so only the last such
                        ' row decides the result. A same-vehicle match followed by a newer
                        ' different-vehicle row still returns True.
                        r = False
                    End If
                End If
            Next
        Catch exp As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabEQUIPES_VEICULOSSingular")), exp)
        End Try

        Return r
    End Function


End Class
