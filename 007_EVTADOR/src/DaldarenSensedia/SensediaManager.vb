Imports DaldarenSensedia.Operacoes.V1
Imports DaldarenSensedia.Utils.IDServerConfig

Namespace DaldarenSensedia
Public Class SensediaManager
    ''' <summary>
    ''' Recupera a URI da API Sensedia a partir da tabela AK1 (parâmetros)
    ''' </summary>
    ''' <returns>String com a URI da API</returns>
    ''' <exception cref="ApplicationException">Lançada quando o parâmetro não está configurado</exception>
    Private Shared ReadOnly Property SensediaAPIURI() As String
        Get
            ' Each read loads the parameter again, with no caching, so edits to the parameters
            ' take effect on the next call.
            Dim boParam As New BOParametro
            ' AndAlso reads ValorString only after the load succeeds. An empty value is rejected
            ' the same way as a missing parameter.
            If boParam.CarregaAK1(eParametros.UnimedSensediaAPIURI) AndAlso Not String.IsNullOrEmpty(boParam.ValorString) Then
                Return boParam.ValorString
            Else
                Throw New ApplicationException("URI da API Sensedia não configurada.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Recupera o cliente da API Sensedia a partir da tabela AK1 (parâmetros)
    ''' </summary>
    ''' <returns>String com o cliente da API</returns>
    ''' <exception cref="ApplicationException">Lançada quando o parâmetro não está configurado</exception>
    Private Shared ReadOnly Property SensediaAPICliente() As String
        Get
            Dim boParam As New BOParametro
            If boParam.CarregaAK1(eParametros.UnimedSensediaAPICliente) AndAlso Not String.IsNullOrEmpty(boParam.ValorString) Then
                Return boParam.ValorString
            Else
                Throw New ApplicationException("Cliente da API Sensedia não configurado.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Recupera a senha do cliente da API Sensedia a partir da tabela AK1 (parâmetros).
    ''' A senha é armazenada criptografada e é descriptografada automaticamente ao ler.
    ''' </summary>
    ''' <returns>String com a senha do cliente descriptografada</returns>
    ''' <exception cref="ApplicationException">Lançada quando o parâmetro não está configurado ou há erro na descriptografia</exception>
    Private Shared ReadOnly Property SensediaAPISenhaCliente() As String
        Get
            Dim boParam As New BOParametro
            If boParam.CarregaAK1(eParametros.UnimedSensediaAPISenhaCliente) AndAlso Not String.IsNullOrEmpty(boParam.ValorString) Then
                Dim crypt As Cryptography = New Cryptography()
                crypt.SetPassword = "<CRYPTO_PASSWORD>"
                Try
                    ' Any decryption failure is reported as misconfigured rather than missing, so
                    ' the status report can tell a stored but unreadable secret from an absent
                    ' one.
                    Return crypt.DecryptString(boParam.ValorString)
                Catch ex As Exception
                    Throw New ApplicationException("Senha do cliente da API Sensedia mal configurada.")
                End Try
            Else
                Throw New ApplicationException("Senha do cliente da API Sensedia não configurada.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Cria uma instância configurada das operações da API Sensedia V1.
    ''' As configurações são recuperadas da tabela AK1 (parâmetros do sistema).
    ''' </summary>
    ''' <returns>Instância de DaldarenSensedia.Operacoes.V1.Operacoes</returns>
    ''' <exception cref="ApplicationException">Lançada quando há erro nas configurações da API</exception>
    Public Shared Function CriaOperacoesSensedia() As Global.DaldarenSensedia.Operacoes.V1.Operacoes
        Try
            ' The settings are read in this order, and the first missing one throws, so later
            ' settings are not read or reported here.
            Dim APIURI As String = SensediaAPIURI
            Dim APICliente As String = SensediaAPICliente
            Dim APISenhaCliente As String = SensediaAPISenhaCliente
            Dim C As CredenciaisCliente = New CredenciaisCliente(APIURI, APICliente, APISenhaCliente)
            ' The same URI goes to both the credentials and the operations client.
            Return New Global.DaldarenSensedia.Operacoes.V1.Operacoes(C, APIURI)
        Catch ex As Exception
            ' The specific setting error is kept as the inner exception.
            Throw New ApplicationException("Erro ao configurar as operações da API Sensedia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Verifica se todas as configurações necessárias da API estão corretas
    ''' </summary>
    ''' <returns>String com o status de cada configuração</returns>
    Public Shared Function VerificarConfiguracao() As String
        Try
            Dim sb As New Text.StringBuilder()

            ' Verifica URI
            Try
                Dim uri = SensediaAPIURI
                sb.AppendLine($"URI: OK ({uri})")
            Catch ex As Exception
                sb.AppendLine($"URI: ERRO - {ex.Message}")
            End Try

            ' Verifica Cliente
            Try
                Dim cliente = SensediaAPICliente
                sb.AppendLine($"Cliente: OK ({cliente})")
            Catch ex As Exception
                sb.AppendLine($"Cliente: ERRO - {ex.Message}")
            End Try

            ' Verifica Senha
            Try
                Dim senha = SensediaAPISenhaCliente
                ' Only the fact that the secret decrypted is reported, never its value.
                sb.AppendLine($"Senha: OK (configurada)")
            Catch ex As Exception
                sb.AppendLine($"Senha: ERRO - {ex.Message}")
            End Try

            Return sb.ToString()

        Catch ex As Exception
            ' Individual check failures never reach here because each one is caught inside its own
            ' Try.
            Return $"Erro ao verificar configuração: {ex.Message}"
        End Try
    End Function
End Class
End Namespace
