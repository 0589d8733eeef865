Imports RedeAssistencial.Utils.IDServerConfig

Namespace Torvilia
''' <summary>
''' Builds clients for the healthcare-network, postal and CNES APIs from stored parameters, and
''' exposes the feature switches that turn each part of the Torvilia integration on or off.
''' </summary>
Public Class TorviliaManager

    ''' <summary>
    ''' Nothing means the switch has not been loaded yet. Once loaded, the value lasts for the life
    ''' of the process, so a changed parameter is not seen until restart. There is no locking, so
    ''' concurrent first reads may each load the same value.
    ''' </summary>
    Private Shared _torviliaReferenciasUtilizar As Boolean?
    ''' <summary>
    ''' Cache behind UtilizarRestricoes, with the same Nothing-until-loaded rule as the field above.
    ''' </summary>
    Private Shared _torviliaRestricoesUtilizar As Boolean?
    ''' <summary>
    ''' Cache behind UtilizarEncaminhamentos; same lifecycle as the other switch fields.
    ''' </summary>
    Private Shared _torviliaEncaminhamentosUtilizar As Boolean?
    ''' <summary>
    ''' Cache behind UtilizarServicosApoio; same lifecycle as the other switch fields.
    ''' </summary>
    Private Shared _torviliaServicosApoioUtilizar As Boolean?

    ''' <summary>
    ''' Returns True only when the parameter loads and its bit is set. After a successful load,
    ''' every read is a field check with no parameter lookup.
    ''' </summary>
    Public Shared ReadOnly Property UtilizarReferencias As Boolean
        Get
            ' Only a successful load fills the cache. A missing parameter leaves the field as
            ' Nothing, so the lookup is tried again on the next read.
            If Not _torviliaReferenciasUtilizar.HasValue Then
                ' A fresh BOParametro is made for each load attempt and then dropped, so only the
                ' bit value outlives the getter.
                Dim par As New BOParametro
                ' The If tests what CarregaAK1 returns, so the cache is written only when the
                ' lookup reports success; a failed lookup leaves the field as Nothing.
                If par.CarregaAK1(eParametros.TorviliaReferenciasUtilizar, Nothing, Nothing) Then
                    ' A loaded False is cached just like True, because HasValue becomes True
                    ' either way. Example: with the parameter stored as off, the first read stores
                    ' False and later reads return False without touching the store.
                    _torviliaReferenciasUtilizar = par.ValorBit
                End If
            End If
            ' A missing parameter counts as disabled.
            Return _torviliaReferenciasUtilizar.GetValueOrDefault(False)
        End Get
    End Property

    ''' <summary>
    ''' Same load-once rules as UtilizarReferencias, but with its own field and key, so each switch
    ''' is cached on its own and one failing lookup does not affect the others.
    ''' </summary>
    Public Shared ReadOnly Property UtilizarRestricoes As Boolean
        Get
            If Not _torviliaRestricoesUtilizar.HasValue Then
                Dim par As New BOParametro
                ' Example: while this key is absent, every read of UtilizarRestricoes repeats the
                ' lookup and returns False, until the parameter is added.
                If par.CarregaAK1(eParametros.TorviliaRestricoesUtilizar, Nothing, Nothing) Then
                    _torviliaRestricoesUtilizar = par.ValorBit
                End If
            End If
            Return _torviliaRestricoesUtilizar.GetValueOrDefault(False)
        End Get
    End Property

    ''' <summary>
    ''' Third switch, same pattern, backed by _torviliaEncaminhamentosUtilizar.
    ''' </summary>
    Public Shared ReadOnly Property UtilizarEncaminhamentos As Boolean
        Get
            If Not _torviliaEncaminhamentosUtilizar.HasValue Then
                Dim par As New BOParametro
                If par.CarregaAK1(eParametros.TorviliaEncaminhamentosUtilizar, Nothing, Nothing) Then
                    _torviliaEncaminhamentosUtilizar = par.ValorBit
                End If
            End If
            Return _torviliaEncaminhamentosUtilizar.GetValueOrDefault(False)
        End Get
    End Property

    ''' <summary>
    ''' Fourth switch, backed by _torviliaServicosApoioUtilizar. CriaOperacoesServicoApoio never
    ''' reads it, so that client is built whatever this switch says.
    ''' </summary>
    Public Shared ReadOnly Property UtilizarServicosApoio As Boolean
        Get
            If Not _torviliaServicosApoioUtilizar.HasValue Then
                Dim par As New BOParametro
                If par.CarregaAK1(eParametros.TorviliaServicosApoioUtilizar, Nothing, Nothing) Then
                    _torviliaServicosApoioUtilizar = par.ValorBit
                End If
            End If
            Return _torviliaServicosApoioUtilizar.GetValueOrDefault(False)
        End Get
    End Property

    ''' <summary>
    ''' Connection settings are not cached: every Cria call reads all of them from the parameter
    ''' store again. A missing or empty value raises an ApplicationException that names the setting.
    ''' </summary>
    Private Shared ReadOnly Property RedeAssistencialIdentityServerURI As String
        Get
            Dim par As New BOParametro
            ' AndAlso short-circuits, so ValorString is examined only after a successful load.
            ' String.IsNullOrEmpty does not trim, so a value of only spaces passes and is returned
            ' as the URI.
            If par.CarregaAK1(eParametros.TorviliaRedeAssistencialIdServerURI, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Return par.ValorString
            Else
                ' A failed lookup and an empty value both end here, so the message cannot tell the
                ' two apart.
                Throw New ApplicationException("URI do Identity Server da RedeAssistencial não configurado.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Client identifier, the second credential argument; checked with the same missing-or-empty
    ''' rule.
    ''' </summary>
    Private Shared ReadOnly Property RedeAssistencialCliente As String
        Get
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaRedeAssistencialCliente, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Return par.ValorString
            Else
                Throw New ApplicationException("Cliente da Rede Assistencial não configurado.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' The secret is stored encrypted. A value that fails to decrypt gives a different message from
    ''' a missing one, and the decryption exception is not kept as the inner exception.
    ''' </summary>
    Private Shared ReadOnly Property RedeAssistencialSenhaCliente As String
        Get
            ' The missing-or-empty check runs before any decryption is tried, so an empty stored
            ' value reports "não configurada" rather than "mal configurada".
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaRedeAssistencialSenhaCliente, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Dim cripto As New Cryptography
                ' Must match the key used when the secret was encrypted, or every read ends in the
                ' "mal configurada" error.
                cripto.SetPassword = "<CHAVE_CRIPTOGRAFIA>"
                ' Any exception from DecryptString, whatever its type, becomes the "mal
                ' configurada" error. The plaintext is returned straight to the caller and is
                ' never stored in a field of this class.
                Try
                    Return cripto.DecryptString(par.ValorString)
                Catch ex As Exception
                    Throw New ApplicationException("Senha do cliente da Rede Assistencial mal configurada.")
                End Try
            Else
                ' Reached for a failed lookup or for an empty stored string.
                Throw New ApplicationException("Senha do cliente da Rede Assistencial não configurada.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Scope, the fourth credential argument; same missing-or-empty rule as the other settings.
    ''' </summary>
    Private Shared ReadOnly Property RedeAssistencialEscopo As String
        Get
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaRedeAssistencialEscopo, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Return par.ValorString
            Else
                Throw New ApplicationException("Escopo da Rede Assistencial não configurado.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Base URI of the API itself, separate from the identity server URI. It goes to the client
    ''' constructor, not into the credentials.
    ''' </summary>
    Private Shared ReadOnly Property RedeAssistencialURI As String
        Get
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaRedeAssistencialURI, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Return par.ValorString
            Else
                Throw New ApplicationException("URI da Rede Assistencial não configurado.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each call builds new credentials and a new client, and nothing is shared between calls. Any
    ''' setting error comes back wrapped, with the original as InnerException.
    ''' </summary>
    Public Shared Function CriaOperacoesHabilitacao() As RedeAssistencial.Operacoes.V1.OperacoesHabilitacao
        ' Everything inside is caught and rewrapped, including the getters' own
        ' ApplicationExceptions and any exception from either constructor. Example: with no client
        ' parameter, the caller gets "Erro ao configurar as operações de habilitações...", whose
        ' InnerException message is "Cliente da Rede Assistencial não configurado."
        Try
            ' Arguments are evaluated left to right, so the first missing setting is the one
            ' reported. The order is identity server URI, client, secret, scope, then the API base
            ' URI.
            Dim credenciaisCliente As New CredenciaisCliente(RedeAssistencialIdentityServerURI, RedeAssistencialCliente, RedeAssistencialSenhaCliente, RedeAssistencialEscopo)
            ' The base URI is read only after the credentials are built, so a missing URI shows up
            ' only once the four credential settings load and the secret decrypts. A successful
            ' call makes five parameter lookups and one decryption.
            Return New RedeAssistencial.Operacoes.V1.OperacoesHabilitacao(credenciaisCliente, RedeAssistencialURI)
        Catch ex As Exception
            ' The outer message names only the client type; to learn which setting failed, a
            ' caller must read InnerException.
            Throw New ApplicationException("Erro ao configurar as operações de habilitações da rede assistencial no Torvilia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as CriaOperacoesHabilitacao; only the client type and the message differ.
    ''' </summary>
    Public Shared Function CriaOperacoesParametro() As RedeAssistencial.Operacoes.V1.OperacoesParametro
        ' Reads the same five network settings as CriaOperacoesHabilitacao, so a fault in any of
        ' these shared settings makes every network factory fail alike.
        Try
            Dim credenciaisCliente As New CredenciaisCliente(RedeAssistencialIdentityServerURI, RedeAssistencialCliente, RedeAssistencialSenhaCliente, RedeAssistencialEscopo)
            Return New RedeAssistencial.Operacoes.V1.OperacoesParametro(credenciaisCliente, RedeAssistencialURI)
        Catch ex As Exception
            Throw New ApplicationException("Erro ao configurar as operações de parâmetro da rede assistencial no Torvilia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Same five settings and the same wrapping. None of the network factories consults the
    ''' Utilizar switches, so a client is built even when its feature is switched off.
    ''' </summary>
    Public Shared Function CriaOperacoesServicoApoio() As RedeAssistencial.Operacoes.V1.OperacoesServicoApoio
        Try
            Dim credenciaisCliente As New CredenciaisCliente(RedeAssistencialIdentityServerURI, RedeAssistencialCliente, RedeAssistencialSenhaCliente, RedeAssistencialEscopo)
            Return New RedeAssistencial.Operacoes.V1.OperacoesServicoApoio(credenciaisCliente, RedeAssistencialURI)
        Catch ex As Exception
            Throw New ApplicationException("Erro ao configurar as operações de serviços da rede assistencial no Torvilia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Another network factory with the same settings reads; only the returned type and the outer
    ''' message differ.
    ''' </summary>
    Public Shared Function CriaOperacoesEncaminhamento() As RedeAssistencial.Operacoes.V1.OperacoesEncaminhamento
        Try
            Dim credenciaisCliente As New CredenciaisCliente(RedeAssistencialIdentityServerURI, RedeAssistencialCliente, RedeAssistencialSenhaCliente, RedeAssistencialEscopo)
            Return New RedeAssistencial.Operacoes.V1.OperacoesEncaminhamento(credenciaisCliente, RedeAssistencialURI)
        Catch ex As Exception
            Throw New ApplicationException("Erro ao configurar as operações de Encaminhamento da rede assistencial no Torvilia.", ex)
        End Try
    End Function
    ''' <summary>
    ''' Same pattern, returning OperacoesEstabelecimentoSaude.
    ''' </summary>
    Public Shared Function CriaOperacoesEstabelecimentoSaude() As RedeAssistencial.Operacoes.V1.OperacoesEstabelecimentoSaude
        Try
            Dim credenciaisCliente As New CredenciaisCliente(RedeAssistencialIdentityServerURI, RedeAssistencialCliente, RedeAssistencialSenhaCliente, RedeAssistencialEscopo)
            Return New RedeAssistencial.Operacoes.V1.OperacoesEstabelecimentoSaude(credenciaisCliente, RedeAssistencialURI)
        Catch ex As Exception
            Throw New ApplicationException("Erro ao configurar as operações de Estabelecimentos de Saúde da rede assistencial no Torvilia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern, returning OperacoesFaixaEtaria.
    ''' </summary>
    Public Shared Function CriaOperacoesFaixaEtaria() As RedeAssistencial.Operacoes.V1.OperacoesFaixaEtaria
        Try
            Dim credenciaisCliente As New CredenciaisCliente(RedeAssistencialIdentityServerURI, RedeAssistencialCliente, RedeAssistencialSenhaCliente, RedeAssistencialEscopo)
            Return New RedeAssistencial.Operacoes.V1.OperacoesFaixaEtaria(credenciaisCliente, RedeAssistencialURI)
        Catch ex As Exception
            Throw New ApplicationException("Erro ao configurar as operações de Faixas Etárias da rede assistencial no Torvilia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern, returning OperacoesReferencia. UtilizarReferencias is not checked here, so
    ''' deciding whether this client should be used is left to the caller.
    ''' </summary>
    Public Shared Function CriaOperacoesReferencia() As RedeAssistencial.Operacoes.V1.OperacoesReferencia
        Try
            Dim credenciaisCliente As New CredenciaisCliente(RedeAssistencialIdentityServerURI, RedeAssistencialCliente, RedeAssistencialSenhaCliente, RedeAssistencialEscopo)
            Return New RedeAssistencial.Operacoes.V1.OperacoesReferencia(credenciaisCliente, RedeAssistencialURI)
        Catch ex As Exception
            Throw New ApplicationException("Erro ao configurar as operações de Referências da rede assistencial no Torvilia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Last network factory, returning OperacoesRestricao. Like the others, it creates a new
    ''' credentials object rather than reusing one.
    ''' </summary>
    Public Shared Function CriaOperacoesRestricao() As RedeAssistencial.Operacoes.V1.OperacoesRestricao
        Try
            Dim credenciaisCliente As New CredenciaisCliente(RedeAssistencialIdentityServerURI, RedeAssistencialCliente, RedeAssistencialSenhaCliente, RedeAssistencialEscopo)
            Return New RedeAssistencial.Operacoes.V1.OperacoesRestricao(credenciaisCliente, RedeAssistencialURI)
        Catch ex As Exception
            Throw New ApplicationException("Erro ao configurar as operações de Restrição da rede assistencial no Torvilia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' The postal API has its own parameter keys and identity server, separate from the network
    ''' settings.
    ''' </summary>
    Private Shared ReadOnly Property CorreiosAPIIdentityServerURI As String
        Get
            ' Postal identity server URI. Same missing-or-empty check, and no caching.
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaCorreiosAPIIdServerURI, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Return par.ValorString
            Else
                Throw New ApplicationException("URI do Identity Server da API dos Correios não configurado.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Postal client identifier, checked like its network counterpart.
    ''' </summary>
    Private Shared ReadOnly Property CorreiosAPICliente As String
        Get
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaCorreiosAPICliente, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Return par.ValorString
            Else
                Throw New ApplicationException("Cliente da API dos Correios não configurado.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Handled like the network secret: a missing or empty value gives "não configurada", and a
    ''' failed decryption gives "mal configurada" with no inner exception.
    ''' </summary>
    Private Shared ReadOnly Property CorreiosAPISenhaCliente As String
        Get
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaCorreiosAPISenhaCliente, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Dim cripto As New Cryptography
                ' The same key text is set here as for the network and CNES secrets, so all three
                ' stored secrets have to have been encrypted with it.
                cripto.SetPassword = "<CHAVE_CRIPTOGRAFIA>"
                Try
                    Return cripto.DecryptString(par.ValorString)
                Catch ex As Exception
                    Throw New ApplicationException("Senha do cliente da API dos Correios mal configurada.")
                End Try
            Else
                Throw New ApplicationException("Senha do cliente da API dos Correios não configurada.")
            End If
        End Get
    End Property

    Private Shared ReadOnly Property CorreiosAPIEscopo As String
        Get
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaCorreiosAPIEscopo, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Return par.ValorString
            Else
                Throw New ApplicationException("Escopo da API dos Correios não configurado.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Base URI of the postal API, passed to the Operacoes constructor rather than to the
    ''' credentials.
    ''' </summary>
    Private Shared ReadOnly Property CorreiosAPIURI As String
        Get
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaCorreiosAPIURI, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Return par.ValorString
            Else
                Throw New ApplicationException("URI da API dos Correios não configurado.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads only the five Correios keys, so it succeeds or fails independently of the network and
    ''' CNES settings.
    ''' </summary>
    Public Shared Function CriaOperacoesCorreios() As Correios.Operacoes.V1.Operacoes
        Try
            ' This is the postal library's own CredenciaisCliente, not the one imported from
            ' RedeAssistencial.Utils.IDServerConfig, so the full name is required.
            Dim credenciaisCliente As New Correios.Utils.IDServerConfig.CredenciaisCliente(CorreiosAPIIdentityServerURI, CorreiosAPICliente, CorreiosAPISenhaCliente, CorreiosAPIEscopo)
            ' As with the network clients, the base URI is read after the credentials, so it is
            ' the last setting checked.
            Return New Correios.Operacoes.V1.Operacoes(credenciaisCliente, CorreiosAPIURI)
        Catch ex As Exception
            ' Wraps any failure with the original kept as InnerException, in the same way as the
            ' network factories.
            Throw New ApplicationException("Erro ao configurar as operações da API dos Correios no Torvilia.", ex)
        End Try
    End Function

    ''' <summary>
    ''' The CNES API likewise has its own keys and identity server.
    ''' </summary>
    Private Shared ReadOnly Property CnesAPIIdentityServerURI As String
        Get
            ' CNES identity server URI, checked like the others and read again on each
            ' CriaOperacoesCnes call.
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaCnesAPIIdServerURI, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Return par.ValorString
            Else
                Throw New ApplicationException("URI do Identity Server da API do Cnes não configurado.")
            End If
        End Get
    End Property

    Private Shared ReadOnly Property CnesAPICliente As String
        Get
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaCnesAPICliente, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Return par.ValorString
            Else
                Throw New ApplicationException("Cliente da API do Cnes não configurado.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same decryption handling and key as the postal and network secrets.
    ''' </summary>
    Private Shared ReadOnly Property CnesAPISenhaCliente As String
        Get
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaCnesAPISenhaCliente, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Dim cripto As New Cryptography
                cripto.SetPassword = "<CHAVE_CRIPTOGRAFIA>"
                Try
                    Return cripto.DecryptString(par.ValorString)
                Catch ex As Exception
                    Throw New ApplicationException("Senha do cliente da API do Cnes mal configurada.")
                End Try
            Else
                Throw New ApplicationException("Senha do cliente da API do Cnes não configurada.")
            End If
        End Get
    End Property

    Private Shared ReadOnly Property CnesAPIEscopo As String
        Get
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaCnesAPIEscopo, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Return par.ValorString
            Else
                Throw New ApplicationException("Escopo da API do Cnes não configurado.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' CNES API base URI, the last setting CriaOperacoesCnes reads.
    ''' </summary>
    Private Shared ReadOnly Property CnesAPIURI As String
        Get
            Dim par As New BOParametro
            If par.CarregaAK1(eParametros.TorviliaCnesAPIURI, Nothing, Nothing) AndAlso Not String.IsNullOrEmpty(par.ValorString) Then
                Return par.ValorString
            Else
                Throw New ApplicationException("URI da API do Cnes não configurado.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Built from the five Cnes keys only. Like every factory here, it returns a new client per
    ''' call, so how long to keep it is up to the caller.
    ''' </summary>
    Public Shared Function CriaOperacoesCnes() As Cnes.Operacoes.V1.Operacoes
        Try
            ' Fully qualified for the same reason as the postal client.
            Dim credenciaisCliente As New Cnes.Utils.IDServerConfig.CredenciaisCliente(CnesAPIIdentityServerURI, CnesAPICliente, CnesAPISenhaCliente, CnesAPIEscopo)
            Return New Cnes.Operacoes.V1.Operacoes(credenciaisCliente, CnesAPIURI)
        Catch ex As Exception
            ' The outer message names only the CNES client; the setting that failed is in
            ' InnerException.
            Throw New ApplicationException("Erro ao configurar as operações da API do Cnes no Torvilia.", ex)
        End Try
    End Function

End Class
End Namespace
