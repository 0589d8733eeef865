' Talks to the Geocodefarm forward geocoding service: URL builds the request from address parts
' and an API key, and Processa interprets the JSON reply the caller obtained. A reply with a VALID
' key updates the shared usage figures UtilizadoHoje and LimiteDeUso. A SUCCESS status also
' persists the daily limit and records the search through AtualizaContadores before the
' coordinates are read. DefineQualidade then grades the match by comparing the returned city,
' district, street words and house number against the requested address, in that order, stopping
' at the first mismatch. Parsing problems are logged and returned as a response with Erro set
' rather than thrown.
Imports Newtonsoft.Json.Linq

Public Class GeocoderGeocodefarmV4

  ''' <summary>
  ''' Shared across all callers and overwritten by each VALID reply; it is Nothing until the first
  ''' such reply arrives.
  ''' </summary>
  Public Shared ReadOnly Property UtilizadoHoje As Integer?
  Public Shared ReadOnly Property LimiteDeUso As Integer?

  ''' <summary>
  ''' The address as the caller submitted it, read by both URL and DefineQualidade. Pais is carried
  ''' here, but URL never sends it and DefineQualidade never compares it.
  ''' </summary>
  Public Class Endereco
    Public Property Logradouro As String
    Public Property Numeral As String
    Public Property Bairro As String
    Public Property Cidade As String
    Public Property Estado As String
    Public Property Pais As String
  End Class

  Public Shared Function URL(endereco As Endereco, key As String) As String
    ' Non-blank parts are escaped and appended comma-separated, and Pais is never sent. Example: Rua A, 10,
    ' blank district, Recife, PE gives addr=Rua%20A,10,Recife,PE.
    Dim sbUrl As New Text.StringBuilder(String.Format("https://api.geocode.farm/forward/?key={0}&addr=", key))
    ' Logradouro always goes first without a leading comma, even when blank, so the address never
    ' starts with a separator.
    sbUrl.Append(Uri.EscapeDataString(If(endereco.Logradouro, String.Empty)))
    If Not String.IsNullOrWhiteSpace(endereco.Numeral) Then
      sbUrl.Append(",")
      sbUrl.Append(Uri.EscapeDataString(endereco.Numeral))
    End If
    If Not String.IsNullOrWhiteSpace(endereco.Bairro) Then
      sbUrl.Append(",")
      sbUrl.Append(Uri.EscapeDataString(endereco.Bairro))
    End If
    If Not String.IsNullOrWhiteSpace(endereco.Cidade) Then
      sbUrl.Append(",")
      sbUrl.Append(Uri.EscapeDataString(endereco.Cidade))
    End If
    If Not String.IsNullOrWhiteSpace(endereco.Estado) Then
      sbUrl.Append(",")
      sbUrl.Append(Uri.EscapeDataString(endereco.Estado))
    End If
    Return sbUrl.ToString
  End Function

  Public Shared Function Processa(json As String, endereco As Endereco, DW As Boolean) As GeocoderResposta
    Try
      ' A JSON parse error or a missing nested field anywhere below throws into the outer Catch,
      ' which logs the raw reply.
      Dim resposta As JObject = JObject.Parse(json)
      Dim status As JToken = resposta.Item("STATUS")
      If status Is Nothing Then
        BOUtil.EventMsg(
          New ApplicationException(
            String.Format("Resposta desconhecida do Geocodefarm!{0}{0}{1}", vbCrLf, json)
          ),
          EventLogEntryType.Error, BOUtil.eEventID.Geocoding_RespostaDesconhecida
        )
        Return New GeocoderResposta() With {.Erro = "Resposta desconhecida do Geocodefarm"}
      End If
      ' Credit figures are read on every VALID reply, before the status is checked, so usage is
      ' refreshed even when nothing was found. For example, paid_credit 0 and free_credit 250 give
      ' LimiteDeUso 250.
      If CStr(status.Item("key")) = "VALID" Then
        _LimiteDeUso = Integer.Parse(resposta("USER").Item("paid_credit").ToString.Replace(".", ",")) +
                       Integer.Parse(resposta("USER").Item("free_credit").ToString.Replace(".", ","))
        _UtilizadoHoje = Integer.Parse(resposta("USER").Item("used_today").ToString.Replace(".", ","))
        Select Case CStr(status.Item("status"))
          Case "SUCCESS"
            ' Counters are updated only on SUCCESS, and before the results are parsed, so a search
            ' is recorded even if its coordinates later prove malformed.
            AtualizaContadores(DW)
            Return ProcessaResultados(resposta("RESULTS"), endereco)
          Case Else
            ' A valid key with any other status is not treated as an error. It yields unknown
            ' quality and no coordinates.
            Return New GeocoderResposta With {.Qualidade = eGPSQualidade.Desconhecido}
        End Select
      Else
        ' An invalid key puts the whole STATUS token into Erro.
        Return New GeocoderResposta With {.Erro = String.Format("Resposta do Geocodefarm: {0}", status)}
      End If
    Catch ex As Exception
      BOUtil.EventMsg(
        New ApplicationException(
          String.Format("Resposta do Geocodefarm com formatação inválida ou desconhecida!{0}{0}{1}", vbCrLf, json),
          ex
          ),
        EventLogEntryType.Error, BOUtil.eEventID.Geocoding_RespostaDesconhecida
      )
      Return New GeocoderResposta With {.Erro = "Resposta do Geocodefarm com formatação inválida ou desconhecida!"}
    End Try
  End Function

  ''' <summary>
  ''' Writes the daily limit parameter only when it changed, then records the search with the DW
  ''' flag and the reported usage for today. Failures are logged and swallowed, so the geocoding
  ''' result is still returned.
  ''' </summary>
  Private Shared Sub AtualizaContadores(DW As Boolean)
    Try
      Dim oParametro As New BOParametro
      If oParametro.CarregaAK1(eParametros.GeocoderLimiteDeUsoPorDia) Then
        If LimiteDeUso.HasValue AndAlso
           BOMisc.Mudou(LimiteDeUso, oParametro.ValorInt) Then
          oParametro.ValorInt = LimiteDeUso
          oParametro.Salva()
        End If
      End If
      BOGeocoderContador.RegistraPesquisa(DW, UtilizadoHoje)
    Catch ex As Exception
      BOUtil.EventMsg(
        String.Format("Não foi possível atualizar os contadores de limite de georreferenciamento. {0}{1}", vbCrLf, ex.ToString),
        EventLogEntryType.Error, BOUtil.eEventID.Indefinido
      )
    End Try
  End Sub

  Private Shared Function ProcessaResultados(results As JToken, endereco As Endereco) As GeocoderResposta
    ' A reply without coordinates falls through to an unknown-quality response. A missing result
    ' object throws instead, and Processa handles that.
    If results.Item("result").Item("coordinates") IsNot Nothing Then
      Dim lat As Double, lng As Double
      ' The invariant culture reads the dot as the decimal separator. For example, "-8.05".
      If Not Double.TryParse(results.Item("result").Item("coordinates").Item("lat").ToString, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, lat) Then
        BOUtil.EventMsg(String.Format("Resposta do Geocodefarm mal formatada! Latitude {0}", results.Item("result").Item("coordinates").Item("lat")), EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
        Return New GeocoderResposta With {.Erro = "Resposta do Geocodefarm com formatação inválida ou desconhecida!"}
      ElseIf Not Double.TryParse(results.Item("result").Item("coordinates").Item("lon").ToString, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, lng) Then
        BOUtil.EventMsg(String.Format("Resposta do Geocodefarm mal formatada! Longitude {0}", results.Item("result").Item("coordinates").Item("lon")), EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
        Return New GeocoderResposta With {.Erro = "Resposta do Geocodefarm com formatação inválida ou desconhecida!"}
      Else
        Return New GeocoderResposta With {
          .Qualidade = DefineQualidade(results.Item("result").Item("address"), endereco),
          .Latitude = lat,
          .Longitude = lng
        }
      End If
    End If
    Return New GeocoderResposta With {.Qualidade = eGPSQualidade.Desconhecido}
  End Function

  Private Shared Function DefineQualidade(
                                          resultado As JToken,
                                          endereco As Endereco
                                         ) As eGPSQualidade

    ' Missing fields become empty strings, so the comparisons below never meet Nothing.
    Dim sEnderecoGeocodeFarm As String = If(resultado("full_address"), String.Empty),
        numero As String = If(resultado("house_number"), String.Empty),
        rua As String = If(resultado("street_name"), String.Empty),
        cidade As String = If(resultado("locality"), String.Empty),
        uf As String = If(resultado("admin_1"), String.Empty),
        bairroRetornado As String = String.Empty,
        saEnderecoRetornado As String() = sEnderecoGeocodeFarm.Split(","c).Select(Function(s) s.Trim).ToArray

    ' (Deve conter pelo menos após a cidade: Bairro - e Macrorregião - Este bairro não foi previsto nos testes, então deve ser conferido caso existam dúvidas
    If saEnderecoRetornado.Length > 3 AndAlso
       saEnderecoRetornado(3) = String.Format("{0} - {1}", cidade, uf) Then
      ' Example: full_address "Rua A, 10, Boa Viagem, Recife - PE, Brasil" splits into five
      ' trimmed parts. Part 3 equals "Recife - PE", so part 2, Boa Viagem, is taken as the
      ' district; otherwise the district stays empty.
      bairroRetornado = saEnderecoRetornado(2)
    End If

    ' City is compared ignoring accents and case. A mismatch means the point cannot be relied on
    ' at all, so Desconhecido is returned before any finer check.
    If BOMisc.RemoveAcentos(endereco.Cidade).ToLower <> BOMisc.RemoveAcentos(cidade).ToLower Then
      Return eGPSQualidade.Desconhecido
    End If

    ' A blank input district skips this check. A supplied one is compared with the extracted
    ' district, which is empty when full_address lacked the expected shape, so Impreciso results.
    If Not String.IsNullOrWhiteSpace(endereco.Bairro) Then
      If BOMisc.RemoveAcentos(endereco.Bairro).ToLower <> BOMisc.RemoveAcentos(bairroRetornado).ToLower Then
        Return eGPSQualidade.Impreciso
      End If
    End If

    ' Comparamos cada palavra dos endereços.
    ' Todas individualmente devem estar setadas para ser um endereço impreciso/próximo
    Dim saEnderecoInserido As String() = endereco.Logradouro.Split(" "c).
        Select(Function(s) BOMisc.RemoveAcentos(s.Trim).ToLower).ToArray,
        saEnderecoGeocode As String() = rua.Split(" "c).
        Select(Function(s) BOMisc.RemoveAcentos(s.Trim).ToLower).ToArray,
        iInicio As Integer = If(UtilizarPrimeiraPalavra(saEnderecoInserido), 0, 1)

    ' Example: "Rua das Flores" gives rua, das, flores. Rua is a street type, so iInicio is 1 and
    ' only das and flores must appear among the returned street words, in any order.
    For i As Integer = iInicio To saEnderecoInserido.Length - 1
      If Not saEnderecoGeocode.Contains(saEnderecoInserido(i)) Then
        Return eGPSQualidade.Impreciso
      End If
    Next

    ' Se não conseguiu impreciso, é no mínimo próximo.
    ' Se o número coincide, consideramos exato, senão, próximo.
    If numero.ToLower = If(endereco.Numeral, String.Empty).ToLower Then
      Return eGPSQualidade.Exato
    Else
      Return eGPSQualidade.Proximo
    End If

  End Function

  ''' <summary>
  ''' Returns True when the first word must be compared, which is always the case for a one-word
  ''' street. It returns False when that word has two characters or fewer or ends with a dot, such
  ''' as "Av." or "R", and also when it is one of the listed street types.
  ''' </summary>
  Private Shared Function UtilizarPrimeiraPalavra(
    saLogradouro As String()
   ) As Boolean

    If saLogradouro.Length = 1 Then
      Return True
    Else
      Dim sPrimeiraPalavra As String = BOMisc.RemoveAcentos(saLogradouro(0)).ToLower
      If sPrimeiraPalavra.Length <= 2 OrElse sPrimeiraPalavra.EndsWith(".") Then
        Return False
      Else

        ' Se o primeiro “vocabulo” for um tipo de logradouro, 
        ' não temos que comparar com o vocabulo correspondente
        ' do retorno do Geocodefarm, pois depende da base de dados.
        Return Not New String() {
          "alameda",
          "avenida",
          "campo",
          "largo",
          "parque",
          "passarela",
          "praca",
          "quadra",
          "rodovia",
          "rua",
          "setor",
          "travessa",
          "trecho",
          "trevo",
          "via",
          "viaduto",
          "viela"
          }.Contains(sPrimeiraPalavra)
      End If
    End If

  End Function

End Class
