' Requests car routes from the HERE v8 routing service and reduces the answer to a RotaResumida.
' The sync and async entry points build the same URL and download through the shared proxy with
' UTF-8 decoding. Both then pass the text to Processa. The proxy and API key are loaded from
' configuration on first use and kept in shared fields for later calls.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net

Public Class RouterHereV8

    Private Shared _Proxy As IWebProxy
    Private Shared ReadOnly Property Proxy As IWebProxy
        Get
            If _Proxy Is Nothing Then
                _Proxy = BOUtil.CarregaProxy(My.Computer.Name)
            End If
            Return _Proxy
        End Get
    End Property

    Private Shared _ApiKey As String
    Private Shared ReadOnly Property ApiKey As String
        Get
            ' A blank key is looked up again on each access, so a key added to configuration later
            ' is used on the next call.
            If String.IsNullOrWhiteSpace(_ApiKey) Then
                _ApiKey = BOParametro.ExtraiValorString(eParametros.GeoRotasKey)
            End If
            Return _ApiKey
        End Get
    End Property

    Private Shared Function URL(LatitudeOrigem As Double, LongitudeOrigem As Double, LatitudeDestino As Double, LongitudeDestino As Double) As String
        ' Coordinates are formatted with the current culture, so a comma decimal separator is
        ' swapped for a dot: -23,55 becomes -23.55, as the query string needs.
        Return String.Format("https://router.hereapi.com/v8/routes?origin={0},{1}&destination={2},{3}&return=summary,typicalDuration&transportMode=car&apikey={4}", LatitudeOrigem.ToString.Replace(",", "."), LongitudeOrigem.ToString.Replace(",", "."), LatitudeDestino.ToString.Replace(",", "."), LongitudeDestino.ToString.Replace(",", "."), ApiKey)
    End Function

    Private Shared Function Processa(json As String) As RotaResumida
        Try
            Dim JsonConvertido = JObject.Parse(json)

            ' Only the first route's first section is read. A missing route, section or field
            ' throws, and the handler logs it with the raw response and rethrows.
            Dim Resumo = New RotaResumida With {
                    .Id = JsonConvertido("routes")(0)("id").Value(Of String),
                    .DuracaoImediata = JsonConvertido("routes")(0)("sections")(0)("summary")("duration").Value(Of Integer),
                    .DuracaoMinima = JsonConvertido("routes")(0)("sections")(0)("summary")("baseDuration").Value(Of Integer),
                    .DuracaoMedia = JsonConvertido("routes")(0)("sections")(0)("summary")("typicalDuration").Value(Of Integer),
                    .Distancia = JsonConvertido("routes")(0)("sections")(0)("summary")("length").Value(Of Integer)
    }
            Return Resumo
        Catch ex As Exception
            BOUtil.EventMsg(New ApplicationException(String.Format("Resposta da HERE com formatação inválida ou desconhecida!{0}{0}{1}", vbNewLine, json), ex), EventLogEntryType.Error, BOUtil.eEventID.Geocoding_RespostaDesconhecida)
            Throw
        End Try
    End Function

    Public Shared Function CalculaDistancia(LatitudeOrigem As Double, LongitudeOrigem As Double, LatitudeDestino As Double, LongitudeDestino As Double) As RotaResumida
        Using Client As New WebClient
            Client.Encoding = System.Text.Encoding.UTF8
            Client.Proxy = Proxy
            Dim Json = Client.DownloadString(URL(LatitudeOrigem, LongitudeOrigem, LatitudeDestino, LongitudeDestino))
            Return Processa(Json)
        End Using

    End Function

    Public Shared Async Function CalculaDistanciaAsync(LatitudeOrigem As Double, LongitudeOrigem As Double, LatitudeDestino As Double, LongitudeDestino As Double) As Threading.Tasks.Task(Of RotaResumida)
        ' Same flow as CalculaDistancia, but the download is awaited, and the client is disposed
        ' only after Processa returns.
        Using Client As New WebClient
            Client.Encoding = System.Text.Encoding.UTF8
            Client.Proxy = Proxy
            Dim Json = Await Client.DownloadStringTaskAsync(URL(LatitudeOrigem, LongitudeOrigem, LatitudeDestino, LongitudeDestino))
            Return Processa(Json)
        End Using

    End Function

End Class
