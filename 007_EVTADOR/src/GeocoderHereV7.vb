Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class GeocoderHereV7

    Public Shared Function URL(Logradouro As String, Numeral As String, Bairro As String, Cidade As String, Estado As String, Pais As String, apiKey As String) As String
        ' Parts are URL-encoded and appended only when non-blank. Logradouro is always included,
        ' even if empty.
        Dim str As New System.Text.StringBuilder(String.Format("https://geocode.search.hereapi.com/v1/geocode?qq=street={0}", Uri.EscapeDataString(If(Logradouro, String.Empty))))

        If Not String.IsNullOrWhiteSpace(Numeral) Then
            str.Append(String.Format(";houseNumber={0}", Uri.EscapeDataString(Numeral)))
        End If

        If Not String.IsNullOrWhiteSpace(Bairro) Then
            str.Append(String.Format(";district={0}", Uri.EscapeDataString(Bairro)))
        End If

        If Not String.IsNullOrWhiteSpace(Cidade) Then
            str.Append(String.Format(";city={0}", Uri.EscapeDataString(Cidade)))
        End If

        If Not String.IsNullOrWhiteSpace(Estado) Then
            str.Append(String.Format(";state={0}", Uri.EscapeDataString(Estado)))
        End If

        'Obriga o pais para otimizar o serviço, só estamos interessados no Brasil mesmo....
        str.Append(String.Format(";country=Brazil&apiKey={0}", apiKey))
        ' The country is always fixed to Brazil, so ProcessaResultados can require countryCode
        ' "BRA".
        Return str.ToString
    End Function

   

    ''' <summary>
    ''' O enum eGPSQualidade tem os valores como potencia de 2 para torna-lo compativel com enumerator flags
    ''' </summary>
    ''' <param name="json"></param>
    ''' <param name="estado"></param>
    ''' <returns></returns>
    Public Shared Function Processa(json As String, estado As String, DW As Boolean) As GeocoderResposta
        Try
            Dim JsonConvertido = JObject.Parse(json)
            Dim ResultadoJson = JsonConvertido("items")

            ' A body without "items" counts as an unknown format. It is logged and rethrown by the
            ' Catch below.
            If ResultadoJson Is Nothing Then
                Throw New ApplicationException("Resposta de exceção em GeocoderHereV7.vb")
            End If

            ' A query with no match is still counted, and it returns Desconhecido with zero
            ' coordinates.
            If Not ResultadoJson.HasValues Then
                BOGeocoderContador.RegistraPesquisa(DW)
                Return New GeocoderResposta With {.Qualidade = eGPSQualidade.Desconhecido}
            End If

            ' The search is counted before the result is read, so it stays counted even if
            ' ProcessaResultados throws.
            BOGeocoderContador.RegistraPesquisa(DW)
            Return ProcessaResultados(ResultadoJson(0), estado)
        Catch ex As Exception
            BOUtil.EventMsg(New ApplicationException(String.Format("Resposta da HERE com formatação inválida ou desconhecida!{0}{0}{1}", vbNewLine, json), ex), EventLogEntryType.Error, BOUtil.eEventID.Geocoding_RespostaDesconhecida)
            Throw
        End Try
    End Function

    Private Shared Function ProcessaResultados(result As JToken, estado As String) As GeocoderResposta
        ' Only the first item is used. It must be in Brazil and in the requested state, otherwise
        ' Desconhecido is returned.
        If result IsNot Nothing AndAlso result("address").Value(Of String)("countryCode") = "BRA" Then

            ' Case-insensitive match on either the code or the full name, so both "SP" and "São
            ' Paulo" are accepted.
            If (result("address").Value(Of String)("stateCode").ToLower = estado.ToLower OrElse result("address").Value(Of String)("state").ToLower = estado.ToLower) Then
                Dim qualidade = DefineQualidade(result.Value(Of String)("resultType"), result("scoring").Value(Of Decimal)("queryScore"))
                Dim latitude = result("position").Value(Of Double)("lat")
                Dim longitude = result("position").Value(Of Double)("lng")
                Return New GeocoderResposta With {.Qualidade = qualidade, .Latitude = latitude, .Longitude = longitude}
            End If

        End If
        Return New GeocoderResposta With {.Qualidade = eGPSQualidade.Desconhecido}
    End Function


    ''' <summary>
    ''' A MatchQuality do once-call também possui outras curvas abaixo de 0,9, ficando na casa de 0,6 e tais, mas para esses valores
    ''' percebemos realmente os endereços muito desencontrados com o cadastro. Já para os outros dois estágios tem um outlier em 0,4. De modo 
    ''' que os valores definidos para ponto de impressição no endereço 
    ''' </summary>
    ''' <param name="MatchLevel"></param>
    ''' <param name="MatchQuality"></param>
    ''' <returns></returns>
    Private Shared Function DefineQualidade(MatchLevel As String, MatchQuality As Decimal) As eGPSQualidade
        ' For example, houseNumber at 0.9 gives Proximo and street at 0.7 gives Impreciso.
        Select Case MatchLevel.ToUpper

            Case "STREET"

                Return If(MatchQuality >= 0.75, eGPSQualidade.Proximo, eGPSQualidade.Impreciso)


            Case "HOUSENUMBER"

                Return If(MatchQuality >= 0.95, eGPSQualidade.Exato, If(MatchQuality >= 0.75, eGPSQualidade.Proximo, eGPSQualidade.Impreciso))


            ' Coarser result types, such as district or locality, are never better than Impreciso.
            Case Else
                Return eGPSQualidade.Impreciso
        End Select
    End Function


End Class
