' Wraps the GeoAPI client for forward and reverse geocoding. It turns address parts or coordinates
' into request objects tagged with the entry assembly's name and version, and maps the replies
' into GeocoderResposta or GeocoderRespostaReversa. The connection settings (identity server URI,
' client, encrypted client password, scope and API URI) are read from BOParametro each time a
' property is evaluated, and an ApplicationException is thrown when one is absent or empty.
' Operacoes builds one shared OperacoesGeo from these settings on first use and keeps it in
' _operacoes. Both entry points catch every exception, clear that cached client, log the error and
' return a response carrying only Erro.
Imports System.Reflection
Imports GeoAPIClient.VO.V1
Imports GeoAPIClient.Operacoes.V1
Imports GeoAPIClient.Utils.IDServerConfig
Imports SAPHPBO

Public Class GeocoderGeoAPI

  ''' <summary>
  ''' Lazily created client shared by all callers. Nothing means Operacoes must build it again,
  ''' which happens on first use and after any failed call.
  ''' </summary>
  Private Shared _operacoes As OperacoesGeo

  ''' <summary>
  ''' Each parameter property loads its value fresh from BOParametro on every read. A missing record
  ''' and an empty value both raise the same ApplicationException.
  ''' </summary>
  Private Shared ReadOnly Property GeoAPIIdentityServerURI As String
    Get
      Dim oParametro As New BOParametro
      If oParametro.CarregaAK1(eParametros.GeoAPIIdServerURI) AndAlso
          Not String.IsNullOrEmpty(oParametro.ValorString) Then
        Return oParametro.ValorString
      Else
        Throw New ApplicationException("URI do Identity Server da GeoAPI não configurado.")
      End If
    End Get
  End Property

  Private Shared ReadOnly Property GeoAPICliente As String
    Get
      Dim oParametro As New BOParametro
      If oParametro.CarregaAK1(eParametros.GeoAPICliente) AndAlso
          Not String.IsNullOrEmpty(oParametro.ValorString) Then
        Return oParametro.ValorString
      Else
        Throw New ApplicationException("Cliente da GeoAPI não configurado.")
      End If
    End Get
  End Property

  Private Shared ReadOnly Property GeoAPISenhaCliente As String
    Get
      Dim oParametro As New BOParametro
      If oParametro.CarregaAK1(eParametros.GeoAPISenhaCliente) AndAlso
          Not String.IsNullOrEmpty(oParametro.ValorString) Then
        ' The stored value is ciphertext. A decryption failure is reported as a misconfigured
        ' password, while an absent value is reported as an unconfigured one.
        Dim crypto As New Cryptography
        crypto.SetPassword = "CHAVE_CRIPTOGRAFIA_AQUI"
        Try
          Return crypto.DecryptString(oParametro.ValorString)
        Catch ex As Exception
          Throw New ApplicationException("Senha do cliente da GeoAPI mal configurada.")
        End Try
      Else
        Throw New ApplicationException("Senha do cliente da GeoAPI não configurada.")
      End If
    End Get
  End Property

  Private Shared ReadOnly Property GeoAPIEscopo As String
    Get
      Dim oParametro As New BOParametro
      If oParametro.CarregaAK1(eParametros.GeoAPIEscopo) AndAlso
          Not String.IsNullOrEmpty(oParametro.ValorString) Then
        Return oParametro.ValorString
      Else
        Throw New ApplicationException("Escopo da GeoAPI não configurado.")
      End If
    End Get
  End Property

  Private Shared ReadOnly Property GeoAPIURI As String
    Get
      Dim oParametro As New BOParametro
      If oParametro.CarregaAK1(eParametros.GeoAPIURI) AndAlso
          Not String.IsNullOrEmpty(oParametro.ValorString) Then
        Return oParametro.ValorString
      Else
        Throw New ApplicationException("URI da GeoAPI não configurado.")
      End If
    End Get
  End Property

  ''' <summary>
  ''' Retorna a posição do endereço de acordo com a GeoAPI
  ''' </summary>
  ''' <param name="logradouro"></param>
  ''' <param name="numeral"></param>
  ''' <param name="bairro"></param>
  ''' <param name="cidade"></param>
  ''' <param name="estado"></param>
  ''' <param name="pais"></param>
  ''' <param name="dW">Indica se é do data warehouse</param>
  ''' <returns></returns>
  Friend Shared Function Georreferencia(logradouro As String, numeral As String, bairro As String, cidade As String,
                                        estado As String, pais As String, dW As Boolean) As GeocoderResposta
    ' Building the request, the remote call and mapping the reply all run inside one Try. A
    ' configuration error, a call failure or an unexpected reply therefore each end as an Erro
    ' response instead of an exception.
    Try
      Return CriaResposta(Operacoes.Georreferencia(
                              CriaEndereco(logradouro, numeral, bairro, cidade, estado, pais)
                          )
                         )
    Catch ex As Exception
      ' Dropping the cached client makes the next call build a new one from freshly read
      ' parameters, so corrected configuration takes effect without a restart.
      _operacoes = Nothing
      BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.Geocoding_RespostaDesconhecida)
      Return New GeocoderResposta With {.Erro = "Resposta da GeocAPI inválida ou desconhecida!"}
    End Try
  End Function

  Friend Shared Function PesquisaReversa(latitude As Double, longitude As Double) As GeocoderRespostaReversa
    Try
      ' Same flow as Georreferencia but for coordinates, and a failure here also clears the cached
      ' client.
      Return CriaRespostaReversa(Operacoes.GeorreferenciaReversa(CriaEnderecoReverso(latitude, longitude)))
    Catch ex As Exception
      _operacoes = Nothing
      BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.Geocoding_RespostaDesconhecida)
      Return New GeocoderRespostaReversa With {.Erro = "Resposta da GeoAPI reversa inválida ou desconhecida!"}
    End Try
  End Function

  Private Shared Function CriaResposta(resp As GeoRespostaVO) As GeocoderResposta
    Dim ret As New GeocoderResposta With {
          .Latitude = resp.Latitude,
          .Longitude = resp.Longitude
      }
    Dim qualidade = resp.Qualidade
    ' The reply's numeric quality is cast directly to eGPSQualidade, so the number carries over
    ' unchanged. A missing quality stays Nothing rather than becoming Desconhecido.
    ret.Qualidade = If(qualidade.HasValue, New eGPSQualidade?(CType(qualidade.Value, eGPSQualidade)), Nothing)
    Return ret
  End Function

  Private Shared Function CriaRespostaReversa(resp As GeoRevRespostaVO) As GeocoderRespostaReversa
    Return New GeocoderRespostaReversa With {
          .Logradouro = resp.Logradouro,
          .Numeral = resp.Numeral,
          .Bairro = resp.Bairro,
          .Cidade = resp.Cidade,
          .Estado = resp.Estado,
          .Pais = resp.Pais,
          .Latitude = resp.Latitude,
          .Longitude = resp.Longitude
      }
  End Function

  Private Shared Function infoSolicitante() As String
    ' Static local kept across calls and shared by both request builders. It holds the entry
    ' assembly's name and version separated by a space, and is rebuilt only while it is blank.
    Static nome As String = String.Empty
    If String.IsNullOrWhiteSpace(nome) Then
      Dim asmName As AssemblyName = System.Reflection.Assembly.GetEntryAssembly.GetName()
      nome = String.Format("{0} {1}", asmName.Name, asmName.Version)
    End If
    Return nome
  End Function

  Private Shared Function CriaEndereco(logradouro As String, numeral As String, bairro As String, cidade As String, estado As String, pais As String) As GeoEntradaVO
    Return New GeoEntradaVO With {
            .Bairro = bairro,
            .Cidade = cidade,
            .Estado = estado,
            .InfoSolicitante = infoSolicitante(),
            .Logradouro = logradouro,
            .Numeral = numeral,
            .Pais = pais
        }
  End Function

  Private Shared Function CriaEnderecoReverso(latitude As Double, longitude As Double) As GeoRevEntradaVO
    Return New GeoRevEntradaVO With {
      .Latitude = latitude,
      .Longitude = longitude,
      .InfoSolicitante = infoSolicitante()
    }
  End Function

  Private Shared Function Operacoes() As OperacoesGeo
    Try
      ' Parameters are read only when no client is cached, in the order identity server URI,
      ' client, password, scope, then API URI. The first failure stops construction and becomes
      ' the inner exception of a generic ApplicationException.
      If _operacoes Is Nothing Then
        Dim cred = New CredenciaisCliente(GeoAPIIdentityServerURI, GeoAPICliente, GeoAPISenhaCliente, GeoAPIEscopo)
        _operacoes = New OperacoesGeo(cred, GeoAPIURI)
      End If
      Return _operacoes
    Catch ex As Exception
      Throw New ApplicationException("Erro ao configurar as operações de parâmetro da GeoAPI no .", ex)
    End Try
  End Function


End Class
