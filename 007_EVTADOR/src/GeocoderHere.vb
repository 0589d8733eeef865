' Builds a HERE geocoder request URL from address parts and turns the JSON reply into a
' GeocoderResposta. URL escapes each part and joins the parts with "+". Processa parses the reply,
' throws when Response.View is absent, counts the search through BOGeocoderContador and passes the
' first view entry to ProcessaResultados. That method keeps only results whose country is "BRA",
' reads the first navigation position and grades it with DefineQualidade, which uses the lowest
' MatchQuality score found by MenorQualidade. Empty views and foreign results come back with
' Desconhecido quality and no coordinates.
Imports TeldeRex
Imports Newtonsoft.Json.Linq

Public Class GeocoderHere

    ''' <summary>
    ''' Retorna o texto do link a ser utilizado para o geocoder da HERE.
    ''' </summary>
    ''' <param name="Logradouro"></param>
    ''' <param name="Numeral"></param>
    ''' <param name="Bairro"></param>
    ''' <param name="Cidade"></param>
    ''' <param name="Estado"></param>
    ''' <param name="appID">Aplicação para controle de requisições.</param>
    ''' <param name="appCode">Código da aplicação. (Acompanha o app_id)</param>
    Public Shared Function URL(Logradouro As String, Numeral As String, Bairro As String, Cidade As String, Estado As String, Pais As String,
                        appID As String, appCode As String) As String

        'O separador é o + e não o %20 aonde gera duplicidade ContemLogradouroNumero

        Const sep As String = "+"

        Dim sb As New System.Text.StringBuilder("https://geocoder.api.here.com/6.2/geocode.json?")
        sb.AppendFormat("app_id={0}", appID)
        sb.AppendFormat("&app_code={0}", appCode)
        sb.Append("&searchtext=")
        ' Logradouro is always appended, even when blank, with Nothing read as empty, unlike the
        ' parts below.
        sb.Append(Uri.EscapeDataString(If(Logradouro, String.Empty)))
        ' Blank parts are skipped, so separators never double. Example: "Rua A", "10", "",
        ' "Campinas", "SP" gives "Rua%20A+10+Campinas+SP".
        If Not String.IsNullOrWhiteSpace(Numeral) Then
            sb.Append(sep)
            sb.Append(Uri.EscapeDataString(Numeral))
        End If
        If Not String.IsNullOrWhiteSpace(Bairro) Then
            sb.Append(sep)
            sb.Append(Uri.EscapeDataString(Bairro))
        End If
        If Not String.IsNullOrWhiteSpace(Cidade) Then
            sb.Append(sep)
            sb.Append(Uri.EscapeDataString(Cidade))
        End If
        If Not String.IsNullOrWhiteSpace(Estado) Then
            sb.Append(sep)
            sb.Append(Uri.EscapeDataString(Estado))
        End If
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Any failure, including the exceptions thrown below, is logged with the raw JSON and then
    ''' rethrown unchanged; DW is used only by RegistraPesquisa.
    ''' </summary>
    Public Shared Function Processa(json As String, DW As Boolean) As GeocoderResposta
        Try
            Dim jsonObject As JObject = JObject.Parse(json)

            ' The null-conditional index gives Nothing instead of an exception when "Response" is
            ' missing; a top-level "type" key only changes which message is thrown.
            Dim view As JToken = jsonObject("Response")?("View")
            If view Is Nothing Then
                If Not jsonObject("type") Is Nothing Then
                    Throw New ApplicationException("Resposta de exceção em GeocoderHere.vb")
                Else
                    Throw New ApplicationException("Resposta sem tratamento em GeocoderHere.vb")
                End If
            End If

            ' An empty View array still counts as a search and yields Desconhecido quality.
            If view.HasValues = False Then
                BOGeocoderContador.RegistraPesquisa(DW, Nothing, Nothing)
                Return New GeocoderResposta() With {
                    .Qualidade = eGPSQualidade.Desconhecido
                }
            End If

            ' The search is counted before the result is parsed, so it is recorded even if
            ' ProcessaResultados throws.
            BOGeocoderContador.RegistraPesquisa(DW, Nothing, Nothing)
            Return ProcessaResultados(view(0))

        Catch ex As Exception
            BOUtil.EventMsg(New ApplicationException(String.Format("Resposta da HERE com formatação inválida ou desconhecida!{0}{0}{1}", vbCrLf, json), ex), EventLogEntryType.Error, BOUtil.eEventID.Geocoding_RespostaDesconhecida)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Only the first entry of the view's Result array is read.
    ''' </summary>
    Private Shared Function ProcessaResultados(view As JToken) As GeocoderResposta
        'Array
        '{
        'Result
        '}

        Dim Resultado = view("Result")(0)

        If Not Resultado Is Nothing Then

            ' Results outside Brazil ("BRA") return Desconhecido without coordinates.
            If Resultado("Location")("Address").Value(Of String)("Country") <> "BRA" Then
                Return New GeocoderResposta() With {
                    .Qualidade = eGPSQualidade.Desconhecido
                }
            End If

            Dim Qualidade = DefineQualidade(Resultado.Value(Of String)("MatchLevel"), Resultado("MatchQuality"))

            ' Only the first NavigationPosition entry supplies latitude and longitude.
            Dim Localizacao = Resultado("Location")("NavigationPosition")
            Dim Lat As Double = Localizacao(0).Value(Of Double)("Latitude")
            Dim Lon As Double = Localizacao(0).Value(Of Double)("Longitude")

            Return New GeocoderResposta() With {
                .Qualidade = Qualidade,
                .Latitude = Lat,
                .Longitude = Lon
            }
        End If

        Return New GeocoderResposta() With {
            .Qualidade = eGPSQualidade.Desconhecido
        }
    End Function

    ''' <summary>
    ''' MatchLevel is compared case-insensitively. HOUSENUMBER with a lowest score of 0.96 gives
    ''' Exato, 0.80 gives Proximo and 0.50 gives Impreciso; STREET reaches at most Proximo, which
    ''' needs 0.75; any other level, such as City, is Impreciso whatever the scores.
    ''' </summary>
    Private Shared Function DefineQualidade(MatchLevel As String, MatchQuality As JToken) As eGPSQualidade
        '"MatchLevel":"StreetNumber, Street, District, City, State, Country
        Select Case MatchLevel.ToUpper
            Case "STREET"
                Return If(CDbl(MenorQualidade(MatchQuality)) >= 0.75, eGPSQualidade.Proximo, eGPSQualidade.Impreciso)
            Case "HOUSENUMBER"
                Dim q = MenorQualidade(MatchQuality)
                Return If(CDbl(q) >= 0.95, eGPSQualidade.Exato, If(CDbl(q) >= 0.75, eGPSQualidade.Proximo, eGPSQualidade.Impreciso))
            Case Else
                Return eGPSQualidade.Impreciso
        End Select
    End Function

    ''' <summary>
    ''' Returns the smallest score among MatchQuality's properties, looking inside array values and
    ''' starting from 1. Example: {"City":1,"Street":[0.8,0.9]} gives 0.8; an object with no
    ''' properties gives 1.
    ''' </summary>
    Private Shared Function MenorQualidade(MatchQuality As JToken) As Decimal
        Dim nota As Decimal = 1
        For Each item As JProperty In MatchQuality.Children
            If item.Value.Type = JTokenType.Array Then
                For Each subitem As Decimal In item.Value.Values
                    If nota > subitem Then nota = subitem
                Next
            Else
                If nota > item.Value Then nota = item.Value
            End If
        Next
        Return nota
    End Function

End Class
