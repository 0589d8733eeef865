Imports System.Text
Imports SAPHPBO
Imports SAPHPBO.DBControl
Imports EVTADOR.eDatabases
Imports System.Data.SqlClient
Imports TeldeRex

Namespace APP192
''' <summary>
''' Shared data-access methods for the table APP_LIGACOES. Every method takes an optional,
''' late-bound Trans. When one is given, its connection is used and is never opened, closed,
''' committed or rolled back here.
''' </summary>
Public Class DBAPPLigacao

#Region " CAMPOS GERADOS AUTOMATICAMENTE PELO SQLSMITH "
'COD_APP_LIGACAO,NOME,SEXO,DATA_NASCIMENTO,CIDADE,BAIRRO,LOGRADOURO,NUMERO,COMPLEMENTO,REFERENCIA,LATITUDE,LONGITUDE,QUEIXA,DATAHORA_INSERCAO,CHAVE1,CHAVE2,FCM_REGISTRATION,IDENTIFICADOR,LATITUDE_APP,LONGITUDE_APP,OUTRA_PESSOA,SISTEMA,TELEFONE1,TELEFONE2
#End Region 'CAMPOS GERADOS AUTOMATICAMENTE PELO SQLSMITH

    ''' <summary>
    ''' Loads the row whose COD_APP_LIGACAO equals CodAPPLigacao into obj. It returns False and
    ''' leaves obj untouched when no row exists. obj must not be Nothing, because its CurrentDB
    ''' picks the database when no Trans is given. With Trans, that transaction's connection is used
    ''' and left open.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOAPPLigacao, ByVal CodAPPLigacao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oAEx As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        'Verifica de está sendo usada uma transação
        If Trans Is Nothing Then
            '[Nao] Existe transação
            'Logo, devemos abrir a conexão com o banco de dados
            Try
                'Abre objeto de conexão
                oCn = GetDBConnection(obj.CurrentDB)
            Catch odbex As Exception
                'Lançamos a exception para a camada superior
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAPPLigacoesSingular")), odbex)
            End Try
        Else
            '[Sim] Já existe transação aberta
            'Logo, não devemos abrir/fechar a conexão com o banco de dados, e sim utilizar o já aberto
            oCn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        ' Errors are stored in oAEx instead of thrown, so that a connection opened above is
        ' released before the exception leaves the method.
        Try
            'Cria string de comando
            sb = New StringBuilder
            sb.Append(SqlSelect)
            sb.Append("WHERE  P.COD_APP_LIGACAO = @COD_APP_LIGACAO ")

            'Cria comando
            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oCn)
                oCmd.Parameters.AddWithValue("@COD_APP_LIGACAO", CodAPPLigacao)

                'Verifica de há transação aberta
                If Not Trans Is Nothing Then
                    'Atribui a transação ativa com este comando
                    oCmd.Transaction = Trans
                End If

                'Executa comando e joga resultado em um dr
                oDR = oCmd.ExecuteReader
                ' Only the first row is read. The filter is on COD_APP_LIGACAO alone.
                If oDR.Read Then
                    bAchou = True
                    'Carrega o dr no objeto da interface
                    CarregaDR(oDR, obj)
                End If
                ' Without MARS, a connection runs no other command while a reader is open on it.
                ' This matters when the connection belongs to a caller's transaction.
                oDR.Close()
            End Using
        Catch ex As Exception
            'Em qualquer erro fecha o DataReader se ele estiver aberto
            FechaDataReader(oDR)

            'Preserva a excessão
            oAEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabAPPLigacoesSingular")), ex)
        End Try

        'Verifica se não há transação aberta
        If Trans Is Nothing Then
            '[Nao] Não existe transação aberta
            'Logo, a conexão foi aberta nesta camada, e deve ser fechada nessa camada
            ReleaseDBConnection(oCn)
        End If

        'Verifica se tivemos alguma exception na carga
        If Not oAEx Is Nothing Then
            '[Sim] Houve exceptio durante a carga
            Throw oAEx
        End If

        ' True only when a row was read and loaded into obj.
        Return bAchou
    End Function


    ''' <summary>
    ''' Loads into obj the most recent call from Telefone, matched exactly against P.TELEFONE,
    ''' inserted within the last 30 minutes. It returns False and leaves obj untouched when there is
    ''' none. Connection handling is the same as in Carrega.
    ''' </summary>
    Public Shared Function CarregaLigacaoMaisRecente(ByRef obj As BOAPPLigacao, ByVal Telefone As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oAEx As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim bAchou As Boolean = False

        'Verifica de está sendo usada uma transação
        If Trans Is Nothing Then
            '[Nao] Existe transação
            'Logo, devemos abrir a conexão com o banco de dados
            Try
                'Abre objeto de conexão
                oCn = GetDBConnection(obj.CurrentDB)
            Catch odbex As Exception
                'Lançamos a exception para a camada superior
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAPPLigacoesSingular")), odbex)
            End Try
        Else
            '[Sim] Já existe transação aberta
            'Logo, não devemos abrir/fechar a conexão com o banco de dados, e sim utilizar o já aberto
            oCn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        ' Errors are stored in oAEx instead of thrown, so that a connection opened above is
        ' released before the exception leaves the method.
        Try
            'Cria comando
            oCmd = New SqlClient.SqlCommand

            ' Below, "TOP 1" is inserted at IndexOf("SELECT") + 7. SqlSelect starts with "SELECT",
            ' a tab and a space, so position 7 falls between the tab and the space and the text
            ' reads "SELECT<tab>TOP 1 COD_APP_LIGACAO ...", with whitespace on both sides of the
            ' insertion.
            Try

                'Cria string de comando
                sb = New StringBuilder(SqlSelect)
                'Quando for mais recente, traz somente 1 e order by data hora
                sb.Insert(sb.ToString.IndexOf("SELECT") + 7, "TOP 1")
                ' 30/1440.0 is 30 minutes as a fraction of a day (1440 minutes per day), about
                ' 0.0208, so getdate() minus it is the moment 30 minutes ago by the database
                ' server clock. The ".0" keeps the division decimal. In integer arithmetic 30/1440
                ' would be 0 and the window would shrink to nothing.
                sb.AppendFormat("WHERE  P.TELEFONE = @TELEFONE and DATAHORA_INSERCAO >= getdate()-{0}/1440.0 ", 30)
                oCmd.Parameters.AddWithValue("@TELEFONE", Telefone)
                ' TOP 1 together with this descending order returns the row with the highest
                ' COD_APP_LIGACAO inside the window. Only that row is loaded.
                sb.Append("order by P.COD_APP_LIGACAO desc ")

                'atribui o comando
                oCmd.CommandText = sb.ToString
                ' With Trans, this is the transaction's own connection. Without it, this is the
                ' connection opened above, which is released at the end of the method.
                oCmd.Connection = oCn

                'Verifica de há transação aberta
                If Not Trans Is Nothing Then
                    'Atribui a transação ativa com este comando
                    oCmd.Transaction = Trans
                End If

                'Executa comando e joga resultado em um dr
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bAchou = True
                    'Carrega o dr no objeto da interface
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR after Close keeps the Catch block from acting on a reader that is
                ' already closed if the command's Dispose throws.
                oDR = Nothing

            Finally
                If Not oCmd Is Nothing Then
                    oCmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            'Em qualquer erro fecha o DataReader se ele estiver aberto
            FechaDataReader(oDR)

            'Preserva a excessão
            oAEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabAPPLigacoesSingular")), ex)
        End Try

        'Verifica se não há transação aberta
        If Trans Is Nothing Then
            '[Nao] Não existe transação aberta
            'Logo, a conexão foi aberta nesta camada, e deve ser fechada nessa camada
            ReleaseDBConnection(oCn)
        End If

        'Verifica se tivemos alguma exception na carga
        If Not oAEx Is Nothing Then
            '[Sim] Houve exceptio durante a carga
            Throw oAEx
        End If

        Return bAchou
    End Function

    ''' <summary>
    ''' Appends one condition for each filter field that is set, joined with AND. bWhere says
    ''' whether the statement already has a WHERE. It becomes True once one is written, so a caller
    ''' can append further conditions. A Nothing Filtro, or one with no field set, adds nothing.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroAppLigacao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        'Verifica se o filtro não é nulo
        If Not Filtro Is Nothing Then

            If Filtro.CodAppLigacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Every condition is written against alias P, so the statement being built must
                ' name the table as APP_LIGACOES P.
                sb.Append("	P.COD_APP_LIGACAO = @CodAppLigacao ")
                oCmd.Parameters.AddWithValue("@CodAppLigacao", Filtro.CodAppLigacao.Value)
            End If

            If Filtro.DataHoraInsercaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_INSERCAO >= @DataHoraInsercaoI ")
                oCmd.Parameters.AddWithValue("@DataHoraInsercaoI", Filtro.DataHoraInsercaoI.Value)
            End If

            If Filtro.DataHoraInsercaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_INSERCAO < @DataHoraInsercaoF ")
                oCmd.Parameters.AddWithValue("@DataHoraInsercaoF", Filtro.DataHoraInsercaoF.Value)
            End If

            ' In Visual Basic a Nothing string compares equal to String.Empty, so a Nothing Chave
            ' also adds no condition.
            If Filtro.Chave <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' One key value matches rows where it appears in either CHAVE1 or CHAVE2.
                sb.Append("	( P.CHAVE1 = @Chave OR P.CHAVE2 = @Chave)  ")
                oCmd.Parameters.AddWithValue("@Chave", Filtro.Chave)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Lists the rows matching Filtro from UseDB, capped at nMaxReg rows when nMaxReg is positive.
    ''' When nothing matches, the result is an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAppLigacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOAPPLigacao()
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oAEx As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oArray As New ArrayList                                                                    'Para a criacao de um Array Dinâmico
        Dim NewObj As BOAPPLigacao                                                         'Objeto a ser criado para ser adiconado ao array

        'Verifica de está sendo usada uma transação
        If Trans Is Nothing Then
            '[Nao] Existe transação
            'Logo, devemos abrir a conexão com o banco de dados
            Try
                'Abre objeto de conexão
                oCn = GetDBConnection(UseDB)
            Catch odbex As Exception
                'Lançamos a exception para a camada superior
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAPPLigacoesSingular")), odbex)
            End Try
        Else
            '[Sim] Já existe transação aberta
            'Logo, não devemos abrir/fechar a conexão com o banco de dados, e sim utilizar o já aberto
            oCn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        ' Errors are stored in oAEx instead of thrown, so that a connection opened above is
        ' released before the exception leaves the method.
        Try
            'Cria comando
            Dim oCmd As New SqlClient.SqlCommand
            Try
                'Cria string de comando
                sb = New StringBuilder
                sb.Append(SqlSelect)
                ' Zero or a negative value means no limit. For example, nMaxReg = 50 turns
                ' "SELECT" into "SELECT TOP 50". Replace acts on every "SELECT" in the text, and
                ' SqlSelect contains exactly one.
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' This must run after the TOP rewrite and before CommandText is set, because it
                ' both appends to sb and adds parameters to oCmd.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                'atribui o comando
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oCn

                'Verifica de há transação aberta
                If Not Trans Is Nothing Then
                    'Atribui a transação ativa com este comando
                    oCmd.Transaction = Trans
                End If

                'Executa comando e joga resultado em um dr
                oDR = oCmd.ExecuteReader
                While oDR.Read
                    NewObj = New BOAPPLigacao
                    'Carrega o dr no objeto da interface
                    CarregaDR(oDR, NewObj)
                    oArray.Add(NewObj)
                End While
                oDR.Close()
                ' Clearing oDR after Close keeps the Catch block from acting on a reader that is
                ' already closed if the command's Dispose throws.
                oDR = Nothing

            Finally
                If Not oCmd Is Nothing Then
                    oCmd.Dispose()
                End If
            End Try

        Catch ex As Exception
            ' The close is wrapped so that a failure while closing cannot replace the original
            ' exception, which is kept in oAEx.
            Try
                'Em qualquer erro fecha o DataReader se ele estiver aberto
                If Not oDR Is Nothing Then
                    oDR.Close()
                    oDR = Nothing
                End If
            Catch
            End Try
            'Preserva a excessão
            oAEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabAPPLigacoesPlural")), ex)
        End Try

        'Verifica se não há transação aberta
        If Trans Is Nothing Then
            '[Nao] Não existe transação aberta
            'Logo, a conexão foi aberta nesta camada, e deve ser fechada nessa camada
            ReleaseDBConnection(oCn)
        End If

        'Verifica se tivemos alguma exception na carga
        If Not oAEx Is Nothing Then
            '[Sim] Houve exceptio durante a carga
            Throw oAEx
        End If

        'Resolve o array
        Return CType(oArray.ToArray(GetType(BOAPPLigacao)), BOAPPLigacao())
    End Function
    'Monta o select de consulta
    Protected Shared Function SqlSelect() As String
        ' Each fragment carries its own surrounding whitespace, and the text ends with "FROM
        ' APP_LIGACOES P " followed by a space, so a WHERE or ORDER BY can be appended directly.
        ' CarregaDR reads columns by name, so every column it reads must be listed here.
        Dim sb As New StringBuilder

        sb.Append("SELECT	 ")
        sb.Append("  	COD_APP_LIGACAO	 ")
        sb.Append(" , 	NOME	 ")
        sb.Append(" , 	SEXO	 ")
        sb.Append(" , 	DATA_NASCIMENTO	 ")
        sb.Append(" , 	CIDADE	 ")
        sb.Append(" , 	BAIRRO	 ")
        sb.Append(" , 	LOGRADOURO	 ")
        sb.Append(" , 	NUMERO	 ")
        sb.Append(" , 	COMPLEMENTO	 ")
        sb.Append(" , 	REFERENCIA	 ")
        sb.Append(" , 	LATITUDE	 ")
        sb.Append(" , 	LONGITUDE	 ")
        sb.Append(" , 	QUEIXA	 ")
        sb.Append(" , 	DATAHORA_INSERCAO	 ")
        sb.Append(" ,	CHAVE1 ")
        sb.Append(" ,	CHAVE2 ")
        sb.Append(" ,	FCM_REGISTRATION ")
        sb.Append(" ,	IDENTIFICADOR ")
        sb.Append(" ,	LATITUDE_APP ")
        sb.Append(" ,	LONGITUDE_APP ")
        sb.Append(" ,	OUTRA_PESSOA ")
        sb.Append(" ,	SISTEMA ")
        sb.Append(" ,	TELEFONE1 ")
        sb.Append(" ,	TELEFONE2 ")
        sb.Append(" ,	ENDERECO_IP ")
        sb.Append(" ,	UF ")
        ' Callers and MontaFiltros refer to columns through the alias P.
        sb.Append("FROM	APP_LIGACOES P ")
        Return sb.ToString

    End Function
    'Carrega o objeto através de um DataReader
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOAPPLigacao)
        ' COD_APP_LIGACAO and DATAHORA_INSERCAO are read without a DBNull check. The code relies
        ' on these two columns always holding a value.
        obj._CodAPPLigacao = oDR("COD_APP_LIGACAO")
        ' Text columns map NULL to String.Empty. Date, numeric and flag columns map NULL to
        ' Nothing. Salva writes both back as NULL.
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = oDR("NOME")
        Else
            obj._Nome = String.Empty
        End If
        If oDR("SEXO") IsNot DBNull.Value Then
            obj._Sexo = oDR("SEXO")
        Else
            obj._Sexo = String.Empty
        End If
        If oDR("DATA_NASCIMENTO") IsNot DBNull.Value Then
            obj._DataNascimento = oDR("DATA_NASCIMENTO")
        Else
            obj._DataNascimento = Nothing
        End If
        If oDR("CIDADE") IsNot DBNull.Value Then
            obj._Cidade = oDR("CIDADE")
        Else
            obj._Cidade = String.Empty
        End If
        If oDR("BAIRRO") IsNot DBNull.Value Then
            obj._Bairro = oDR("BAIRRO")
        Else
            obj._Bairro = String.Empty
        End If
        If oDR("LOGRADOURO") IsNot DBNull.Value Then
            obj._Logradouro = oDR("LOGRADOURO")
        Else
            obj._Logradouro = String.Empty
        End If
        If oDR("NUMERO") IsNot DBNull.Value Then
            obj._Numero = oDR("NUMERO")
        Else
            obj._Numero = String.Empty
        End If
        If oDR("COMPLEMENTO") IsNot DBNull.Value Then
            obj._Complemento = oDR("COMPLEMENTO")
        Else
            obj._Complemento = String.Empty
        End If
        If oDR("REFERENCIA") IsNot DBNull.Value Then
            obj._Referencia = oDR("REFERENCIA")
        Else
            obj._Referencia = String.Empty
        End If
        If oDR("LATITUDE") IsNot DBNull.Value Then
            obj._Latitude = oDR("LATITUDE")
        Else
            obj._Latitude = Nothing
        End If
        If oDR("LONGITUDE") IsNot DBNull.Value Then
            obj._Longitude = oDR("LONGITUDE")
        Else
            obj._Longitude = Nothing
        End If
        If oDR("QUEIXA") IsNot DBNull.Value Then
            obj._Queixa = oDR("QUEIXA")
        Else
            obj._Queixa = String.Empty
        End If
        obj._DataHoraInsercao = oDR("DATAHORA_INSERCAO")
        If oDR("CHAVE1") IsNot DBNull.Value Then
            obj._Chave1 = oDR("CHAVE1")
        Else
            obj._Chave1 = String.Empty
        End If
        If oDR("CHAVE2") IsNot DBNull.Value Then
            obj._Chave2 = oDR("CHAVE2")
        Else
            obj._Chave2 = String.Empty
        End If
        If oDR("FCM_REGISTRATION") IsNot DBNull.Value Then
            obj._FcmRegistration = oDR("FCM_REGISTRATION")
        Else
            obj._FcmRegistration = String.Empty
        End If
        If oDR("IDENTIFICADOR") IsNot DBNull.Value Then
            obj._Identificador = oDR("IDENTIFICADOR")
        Else
            obj._Identificador = String.Empty
        End If
        If oDR("LATITUDE_APP") IsNot DBNull.Value Then
            obj._LatitudeApp = oDR("LATITUDE_APP")
        Else
            obj._LatitudeApp = Nothing
        End If
        If oDR("LONGITUDE_APP") IsNot DBNull.Value Then
            obj._LongitudeApp = oDR("LONGITUDE_APP")
        Else
            obj._LongitudeApp = Nothing
        End If
        If oDR("OUTRA_PESSOA") IsNot DBNull.Value Then
            obj._OutraPessoa = oDR("OUTRA_PESSOA")
        Else
            obj._OutraPessoa = Nothing
        End If
        If oDR("SISTEMA") IsNot DBNull.Value Then
            obj._Sistema = oDR("SISTEMA")
        Else
            obj._Sistema = Nothing
        End If
        If oDR("TELEFONE1") IsNot DBNull.Value Then
            obj._Telefone1 = oDR("TELEFONE1")
        Else
            obj._Telefone1 = String.Empty
        End If
        If oDR("TELEFONE2") IsNot DBNull.Value Then
            obj._Telefone2 = oDR("TELEFONE2")
        Else
            obj._Telefone2 = String.Empty
        End If
        If oDR("ENDERECO_IP") IsNot DBNull.Value Then
            obj._EnderecoIP = oDR("ENDERECO_IP")
        Else
            obj._EnderecoIP = String.Empty
        End If
        If oDR("UF") IsNot DBNull.Value Then
            obj._UF = oDR("UF")
        Else
            obj._UF = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Inserts obj as a new row in the database chosen by obj.CurrentDB. With no Trans it opens its
    ''' own connection and transaction and commits or rolls back itself. With Trans it only enlists,
    ''' leaving commit, rollback and the connection to the caller. Because Trans is ByVal, a
    ''' transaction begun here never reaches the caller.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOAPPLigacao, Optional ByVal Trans As Object = Nothing)
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oAEx As ApplicationException = Nothing
        Dim bUsouTransacaoExterna As Boolean

        'Verifica de está sendo usada uma transação
        If Trans Is Nothing Then
            'Não existe transação
            'Logo, devemos abrir/fechar a conexão com o banco de dados
            bUsouTransacaoExterna = False
            'Nesse caso deve ser aberto uma nova conexão com o banco
            'Abre objeto de conexão
            Try
                oCn = GetDBConnection(obj.CurrentDB)
            Catch odbex As Exception
                'Lançamos a exception para a camada superior
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAPPLigacoesSingular")), odbex)
            End Try
        Else
            'Já existe transação aberta
            'Logo, não devemos abrir/fechar a conexão com o banco de dados, e sim utilizar o já aberto
            bUsouTransacaoExterna = True
            'Utiliza a conexão da transação externa recebida
            oCn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        'Controle de transação
        Try
            'Verifica se não há transação aberta
            If Not bUsouTransacaoExterna Then
                '[Nao] Não existe transação aberta
                'Logo, a transação foi aberta nesta camada, e deve ser fechada nessa camada
                'Abre a transação
                Trans = oCn.BeginTransaction
            End If

            'Cria comando
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oCn
                ' Trans is declared as Object, and SqlCommand.Transaction takes a SqlTransaction,
                ' so an external Trans must be a SqlTransaction. Its connection is the one used
                ' above.
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                'Cria string do comando
                sb = New StringBuilder
                With oCmd
                    sb.Append("INSERT INTO APP_LIGACOES( ")


                    sb.Append("		NOME	")
                    sb.Append("	,	SEXO	")
                    sb.Append("	,	DATA_NASCIMENTO	")
                    sb.Append("	,	CIDADE	")
                    sb.Append("	,	BAIRRO	")
                    sb.Append("	,	LOGRADOURO	")
                    sb.Append("	,	NUMERO	")
                    sb.Append("	,	COMPLEMENTO	")
                    sb.Append("	,	REFERENCIA	")
                    sb.Append("	,	LATITUDE	")
                    sb.Append("	,	LONGITUDE	")
                    sb.Append("	,	QUEIXA	")
                    sb.Append(" ,	CHAVE1 ")
                    sb.Append(" ,	CHAVE2 ")
                    sb.Append(" ,	FCM_REGISTRATION ")
                    sb.Append(" ,	IDENTIFICADOR ")
                    sb.Append(" ,	LATITUDE_APP ")
                    sb.Append(" ,	LONGITUDE_APP ")
                    sb.Append(" ,	OUTRA_PESSOA ")
                    sb.Append(" ,	SISTEMA ")
                    sb.Append(" ,	TELEFONE1 ")
                    sb.Append(" ,	TELEFONE2 ")
                    sb.Append(" ,	ENDERECO_IP ")
                    sb.Append(" ,	UF ")
                    sb.Append("	,	DATAHORA_INSERCAO	")
                    ' For the DataWarehouse archive copy, the key and the insertion time are
                    ' copied from the source row. In any other database COD_APP_LIGACAO is left
                    ' out and the time comes from the server's getdate().
                    If obj.CurrentDB = DataWarehouse Then
                        sb.Append("	,	COD_APP_LIGACAO	")
                    End If
                    sb.Append(") VALUES ( ")
                    sb.Append("		@NOME	")
                    sb.Append("	,	@SEXO	")
                    sb.Append("	,	@DATA_NASCIMENTO	")
                    sb.Append("	,	@CIDADE	")
                    sb.Append("	,	@BAIRRO	")
                    sb.Append("	,	@LOGRADOURO	")
                    sb.Append("	,	@NUMERO	")
                    sb.Append("	,	@COMPLEMENTO	")
                    sb.Append("	,	@REFERENCIA	")
                    sb.Append("	,	@LATITUDE	")
                    sb.Append("	,	@LONGITUDE	")
                    sb.Append("	,	@QUEIXA	")
                    sb.Append(" ,	@CHAVE1 ")
                    sb.Append(" ,	@CHAVE2 ")
                    sb.Append(" ,	@FCM_REGISTRATION ")
                    sb.Append(" ,	@IDENTIFICADOR ")
                    sb.Append(" ,	@LATITUDE_APP ")
                    sb.Append(" ,	@LONGITUDE_APP ")
                    sb.Append(" ,	@OUTRA_PESSOA ")
                    sb.Append(" ,	@SISTEMA ")
                    sb.Append(" ,	@TELEFONE1 ")
                    sb.Append(" ,	@TELEFONE2 ")
                    sb.Append(" ,	@ENDERECO_IP ")
                    sb.Append(" ,	@UF ")

                    ' The column list and the VALUES list are matched by position, so
                    ' DATAHORA_INSERCAO followed by COD_APP_LIGACAO must keep the same order in
                    ' both lists.
                    If obj.CurrentDB = DataWarehouse Then
                        sb.Append("	,	@DATAHORA_INSERCAO	")
                        sb.Append("	,	@COD_APP_LIGACAO	")
                    Else
                        sb.Append("	,	getdate()	")
                    End If
                    sb.Append(") ")

                    ' An empty string and Nothing are both stored as NULL. CarregaDR turns NULL
                    ' back into String.Empty, so a round trip does not tell them apart.
                    If Not String.IsNullOrEmpty(obj._Nome) Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        ' For an absent value the SqlDbType is declared explicitly, so the
                        ' parameter has a type even though its value is DBNull.
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Sexo) Then
                        .Parameters.AddWithValue("@SEXO", obj._Sexo)
                    Else
                        .Parameters.Add("@SEXO", SqlDbType.VarChar)
                        .Parameters("@SEXO").Value = DBNull.Value
                    End If
                    If obj._DataNascimento.HasValue Then
                        .Parameters.AddWithValue("@DATA_NASCIMENTO", obj._DataNascimento)
                    Else
                        .Parameters.Add("@DATA_NASCIMENTO", SqlDbType.Date)
                        .Parameters("@DATA_NASCIMENTO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Cidade) Then
                        .Parameters.AddWithValue("@CIDADE", obj._Cidade)
                    Else
                        .Parameters.Add("@CIDADE", SqlDbType.VarChar)
                        .Parameters("@CIDADE").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Bairro) Then
                        .Parameters.AddWithValue("@BAIRRO", obj._Bairro)
                    Else
                        .Parameters.Add("@BAIRRO", SqlDbType.VarChar)
                        .Parameters("@BAIRRO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Logradouro) Then
                        .Parameters.AddWithValue("@LOGRADOURO", obj._Logradouro)
                    Else
                        .Parameters.Add("@LOGRADOURO", SqlDbType.VarChar)
                        .Parameters("@LOGRADOURO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Numero) Then
                        .Parameters.AddWithValue("@NUMERO", obj._Numero)
                    Else
                        .Parameters.Add("@NUMERO", SqlDbType.VarChar)
                        .Parameters("@NUMERO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Complemento) Then
                        .Parameters.AddWithValue("@COMPLEMENTO", obj._Complemento)
                    Else
                        .Parameters.Add("@COMPLEMENTO", SqlDbType.VarChar)
                        .Parameters("@COMPLEMENTO").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Referencia) Then
                        .Parameters.AddWithValue("@REFERENCIA", obj._Referencia)
                    Else
                        .Parameters.Add("@REFERENCIA", SqlDbType.VarChar)
                        .Parameters("@REFERENCIA").Value = DBNull.Value
                    End If
                    If obj._Latitude.HasValue Then
                        .Parameters.AddWithValue("@LATITUDE", obj._Latitude)
                    Else
                        .Parameters.Add("@LATITUDE", SqlDbType.Float)
                        .Parameters("@LATITUDE").Value = DBNull.Value
                    End If
                    If obj._Longitude.HasValue Then
                        .Parameters.AddWithValue("@LONGITUDE", obj._Longitude)
                    Else
                        .Parameters.Add("@LONGITUDE", SqlDbType.Float)
                        .Parameters("@LONGITUDE").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Queixa) Then
                        .Parameters.AddWithValue("@QUEIXA", obj._Queixa)
                    Else
                        .Parameters.Add("@QUEIXA", SqlDbType.VarChar)
                        .Parameters("@QUEIXA").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Chave1) Then
                        .Parameters.AddWithValue("@CHAVE1", obj._Chave1)
                    Else
                        .Parameters.Add("@CHAVE1", SqlDbType.VarChar)
                        .Parameters("@CHAVE1").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Chave2) Then
                        .Parameters.AddWithValue("@CHAVE2", obj._Chave2)
                    Else
                        .Parameters.Add("@CHAVE2", SqlDbType.VarChar)
                        .Parameters("@CHAVE2").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._FcmRegistration) Then
                        .Parameters.AddWithValue("@FCM_REGISTRATION", obj._FcmRegistration)
                    Else
                        .Parameters.Add("@FCM_REGISTRATION", SqlDbType.VarChar)
                        .Parameters("@FCM_REGISTRATION").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Identificador) Then
                        .Parameters.AddWithValue("@IDENTIFICADOR", obj._Identificador)
                    Else
                        .Parameters.Add("@IDENTIFICADOR", SqlDbType.VarChar)
                        .Parameters("@IDENTIFICADOR").Value = DBNull.Value
                    End If
                    If obj._LatitudeApp.HasValue Then
                        .Parameters.AddWithValue("@LATITUDE_APP", obj._LatitudeApp)
                    Else
                        .Parameters.Add("@LATITUDE_APP", SqlDbType.Float)
                        .Parameters("@LATITUDE_APP").Value = DBNull.Value
                    End If
                    If obj._LongitudeApp.HasValue Then
                        .Parameters.AddWithValue("@LONGITUDE_APP", obj._LongitudeApp)
                    Else
                        .Parameters.Add("@LONGITUDE_APP", SqlDbType.Float)
                        .Parameters("@LONGITUDE_APP").Value = DBNull.Value
                    End If
                    If obj._OutraPessoa.HasValue Then
                        .Parameters.AddWithValue("@OUTRA_PESSOA", obj._OutraPessoa)
                    Else
                        .Parameters.Add("@OUTRA_PESSOA", SqlDbType.Bit)
                        .Parameters("@OUTRA_PESSOA").Value = DBNull.Value
                    End If
                    If obj._Sistema.HasValue Then
                        .Parameters.AddWithValue("@SISTEMA", obj._Sistema)
                    Else
                        .Parameters.Add("@SISTEMA", SqlDbType.Int)
                        .Parameters("@SISTEMA").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Telefone1) Then
                        .Parameters.AddWithValue("@TELEFONE1", obj._Telefone1)
                    Else
                        .Parameters.Add("@TELEFONE1", SqlDbType.VarChar)
                        .Parameters("@TELEFONE1").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._Telefone2) Then
                        .Parameters.AddWithValue("@TELEFONE2", obj._Telefone2)
                    Else
                        .Parameters.Add("@TELEFONE2", SqlDbType.VarChar)
                        .Parameters("@TELEFONE2").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._EnderecoIP) Then
                        .Parameters.AddWithValue("@ENDERECO_IP", obj._EnderecoIP)
                    Else
                        .Parameters.Add("@ENDERECO_IP", SqlDbType.VarChar)
                        .Parameters("@ENDERECO_IP").Value = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(obj._UF) Then
                        .Parameters.AddWithValue("@UF", obj._UF)
                    Else
                        .Parameters.Add("@UF", SqlDbType.VarChar)
                        .Parameters("@UF").Value = DBNull.Value
                    End If
                    ' Both values are required only for the archive copy. The exceptions thrown
                    ' here are caught by the generic handler below, which rolls back a local
                    ' transaction and wraps them.
                    If obj.CurrentDB = DataWarehouse Then
                        If obj._DataHoraInsercao.HasValue Then
                            .Parameters.AddWithValue("@DATAHORA_INSERCAO", obj._DataHoraInsercao)
                        Else
                            Throw New ApplicationException("O campo DATAHORA_INSERCAO é obrigatório para arquivamento no database DW.")
                        End If
                        If obj._CodAPPLigacao.HasValue Then
                            .Parameters.AddWithValue("@COD_APP_LIGACAO", obj._CodAPPLigacao)
                        Else
                            Throw New ApplicationException("O campo COD_APP_LIGACAO é obrigatório para arquivamento no database DW.")
                        End If
                    End If

                    .CommandText = sb.ToString

                    'Executa comando
                    If .ExecuteNonQuery = 0 Then
                        ' A zero row count is only recorded here. Exit Try skips the commit, the
                        ' Finally still releases a local connection, and oAEx is thrown at the end
                        ' of the method.
                        oAEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabAPPLigacoesSingular")))
                        'Verifica se não há transação aberta
                        If Not bUsouTransacaoExterna Then
                            '[Nao] Não existe transação aberta
                            'Logo, a transação foi aberta nesta camada, e deve ser fechada nessa camada
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try leaves the outer Try, so the Using disposes the command and the
                        ' commit below never runs for this insert.
                        Exit Try
                    End If
                End With
            End Using

            'Verifica se não há transação aberta
            If Not bUsouTransacaoExterna Then
                '[Nao] Não existe transação aberta
                'Logo, a transação foi aberta nesta camada, e deve ser fechada nessa camada
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sq As SqlClient.SqlException
            'Em qualquer erro aborta a transação em andamento
            oAEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabAPPLigacoesSingular")), sq)
            'Verifica se não há transação aberta
            If Not bUsouTransacaoExterna AndAlso Trans IsNot Nothing Then
                '[Nao] Não existe transação aberta
                'Logo, a transação foi aberta nesta camada, e deve ser fechada nessa camada
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The Finally below still releases a local connection even though the exception leaves
            ' from here.
            Throw oAEx

        Catch ex As Exception
            'Em qualquer erro aborta a transação em andamento
            oAEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabAPPLigacoesSingular")), ex)
            'Verifica se não há transação aberta
            If Not bUsouTransacaoExterna AndAlso Trans IsNot Nothing Then
                '[Nao] Não existe transação aberta
                'Logo, a transação foi aberta nesta camada, e deve ser fechada nessa camada
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oAEx

        Finally
            'Verifica se não usou transação externa
            If Not bUsouTransacaoExterna Then
                '[Nao] Não existe transação aberta
                'Logo, a conexão foi aberta nesta camada, e deve ser fechada nessa camada
                ReleaseDBConnection(oCn)
            End If
        End Try


        'Verifica se tivemos alguma exception de negócio
        If Not oAEx Is Nothing Then
            '[Sim] Houve exceptio durante a carga
            Throw oAEx
        End If

    End Sub

    ''' <summary>
    ''' Does nothing when obj or its CodAPPLigacao is Nothing. Otherwise it deletes by that single
    ''' COD_APP_LIGACAO.
    ''' </summary>
    Public Shared Sub Remove(ByVal obj As BOAPPLigacao, Optional ByVal Trans As Object = Nothing)
        If obj IsNot Nothing AndAlso obj.CodAPPLigacao IsNot Nothing Then
            Remove(New FiltroAppLigacao With {.CodAppLigacao = obj.CodAPPLigacao}, Trans)
        End If
    End Sub
    ''' <summary>
    ''' Deletes every row matching filtro. Transaction ownership follows Salva. Errors are collected
    ''' in oAEx and thrown only after a local connection is released.
    ''' </summary>
    Public Shared Sub Remove(ByVal filtro As FiltroAppLigacao, Optional ByVal Trans As Object = Nothing)
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oAEx As ApplicationException = Nothing
        Dim bUsouTransacaoExterna As Boolean

        'Verifica de está sendo usada uma transação
        If Trans Is Nothing Then
            'Não existe transação
            'Logo, devemos abrir/fechar a conexão com o banco de dados
            bUsouTransacaoExterna = False
            'Nesse caso deve ser aberto uma nova conexão com o banco
            'Abre objeto de conexão
            Try
                ' Without Trans, the delete always runs against Producao.
                oCn = GetDBConnection(Producao)
            Catch odbex As Exception
                'Lançamos a exception para a camada superior
                Throw New ApplicationException("APPLigação: Erro durante a conexão com o banco de dados. ", odbex)
            End Try
        Else
            'Já existe transação aberta
            'Logo, não devemos abrir/fechar a conexão com o banco de dados, e sim utilizar o já aberto
            bUsouTransacaoExterna = True
            'Utiliza a conexão da transação externa recebida
            oCn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        'Controle de transação
        Try
            'Verifica se não há transação aberta
            If Not bUsouTransacaoExterna Then
                '[Nao] Não existe transação aberta
                'Logo, a transação foi aberta nesta camada, e deve ser fechada nessa camada
                'Abre a transação
                Trans = oCn.BeginTransaction
            End If

            'Cria comando
            Dim oCmd As New SqlClient.SqlCommand
            Try
                oCmd.Connection = oCn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                With oCmd
                    'Cria STRING de comando
                    sb = New StringBuilder()
                    ' The alias P is required because MontaFiltros writes every condition as
                    ' P.<column>.
                    sb.Append("DELETE P FROM APP_LIGACOES P ")
                    ' The literal False is accepted for the ByRef parameter because Visual Basic
                    ' passes it through a temporary. The DELETE has no WHERE yet, so the first
                    ' filter set adds it.
                    MontaFiltros(filtro, sb, oCmd, False)

                    .CommandText = sb.ToString

                    'Executa comando
                    .ExecuteNonQuery()
                End With
            Finally
                If Not oCmd Is Nothing Then
                    oCmd.Dispose()
                End If
            End Try

            'Verifica se não há transação aberta
            If Not bUsouTransacaoExterna Then
                '[Nao] Não existe transação aberta
                'Logo, a transação foi aberta nesta camada, e deve ser fechada nessa camada
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sq As SqlClient.SqlException
            ' 547 is the SQL Server error raised when a statement conflicts with a constraint,
            ' such as a row that is still referenced through a foreign key.
            If sq.Number = SQL_POSSUI_DEPENDENCIAS Then
                'Tenta entender melhor o erro
                oAEx = New ApplicationException("Este registro de ligação do app não pode ser removido porque outros objetos dependem dele.", sq)
            Else
                'Há outros erros que podem ocorrer, e tratamos de forma genérica.
                oAEx = New ApplicationException("Erro durante a remoção de registro de ligações do aplicativo. ", sq)
            End If
            'Em qualquer erro aborta a transação em andamento
            'Verifica se não há transação aberta
            If Not bUsouTransacaoExterna AndAlso Trans IsNot Nothing Then
                '[Nao] Não existe transação aberta
                'Logo, a transação foi aberta nesta camada, e deve ser fechada nessa camada
                Try
                    Trans.Rollback()
                Catch
                End Try
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oAEx = New ApplicationException("Erro durante a remoção de registro de ligação do aplicativo. ", ex)
            'Em qualquer erro aborta a transação em andamento
            'Verifica se não há transação aberta
            If Not bUsouTransacaoExterna AndAlso Trans IsNot Nothing Then
                '[Nao] Não existe transação aberta
                'Logo, a transação foi aberta nesta camada, e deve ser fechada nessa camada
                Try
                    Trans.Rollback()
                Catch
                End Try
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        'Verifica se não usou transação externa
        If Not bUsouTransacaoExterna Then
            '[Nao] Não existe transação aberta
            'Logo, a conexão foi aberta nesta camada, e deve ser fechada nessa camada
            ReleaseDBConnection(oCn)
        End If

        'Verifica se tivemos alguma exception de negócio
        If Not oAEx Is Nothing Then
            '[Sim] Houve exceptio durante a carga
            Throw oAEx
        End If
    End Sub
End Class
End Namespace
