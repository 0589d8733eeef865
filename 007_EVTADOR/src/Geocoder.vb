' Geocodes a postal address into latitude, longitude and a quality grade through a provider chosen
' by a stored parameter. The provider choice, API key, application code, proxy and alert radii are
' read once from BOParametro and kept in shared fields for the process lifetime; the daily quota
' limits are re-read periodically. Pesquisa checks today's quota, delegates to PesquisaInterna,
' and for providers other than GeoAPI retries without the neighbourhood when the first answer is
' poor. PesquisaInterna builds a provider URL, downloads it with FazRequisicaoHttp and hands the
' text to that provider's parser, which returns a GeocoderResposta. GeocoderGoogle is one such
' parser and counts each successful search against the quota.
Imports System.Net
Imports System.Text.Encoding
Imports System.Net.Http

Public Class Geocoder

    ''' <summary>
    ''' Nothing until the first read of API; the provider then stays fixed until the process
    ''' restarts.
    ''' </summary>
    Private Shared _API As eProvedorGeoReferenciamento?
    Private Shared ReadOnly Property API As eProvedorGeoReferenciamento
        Get
            If Not _API.HasValue Then
                Dim bop = New BOParametro
                bop.CarregaAK1(eParametros.GEORefProvedor)
                ' A missing integer value is fatal here, so every geocoding call throws until the
                ' parameter is configured.
                If Not bop._ValorInt.HasValue Then
                    Throw New ApplicationException("Não foi possível ler a configuração do Georreferenciamento!")
                End If
                _API = CType(bop.ValorInt, eProvedorGeoReferenciamento)
            End If
            Return _API
        End Get
    End Property

    Private Shared _AppCode As String = Nothing
    Private Shared _Key As String = Nothing
    Private Shared ReadOnly Property Key As String
        Get
            ' The cache tests for Nothing rather than empty, so a configured empty key is loaded
            ' once and kept.
            If _Key Is Nothing Then
                Dim bop = New BOParametro
                If Not bop.CarregaAK1(eParametros.GEORefKey) Then
                    Throw New ApplicationException("Não foi possível ler a chave de Georreferenciamento!")
                End If
                _Key = bop.ValorString
            End If
            Return _Key
        End Get
    End Property

    Private Shared ReadOnly Property AppCode As String
        Get
            If _AppCode Is Nothing Then
                Dim bop = New BOParametro
                If Not bop.CarregaAK1(eParametros.GEORefAPPCode) Then
                    Throw New ApplicationException("Não foi possível ler o identificador de aplicativo de Georreferenciamento!")
                End If
                _AppCode = bop.ValorString
            End If
            Return _AppCode
        End Get
    End Property

    Private Shared _Proxy As System.Net.IWebProxy
    ''' <summary>
    ''' Loaded by this machine's name; if CarregaProxy yields Nothing the lookup is repeated on each
    ''' request.
    ''' </summary>
    Private Shared ReadOnly Property Proxy As System.Net.IWebProxy
        Get
            If _Proxy Is Nothing Then _Proxy = BOUtil.CarregaProxy(My.Computer.Name)
            Return _Proxy
        End Get
    End Property

    ''' <summary>
    ''' Bairro must not be Nothing, because ToLower is called on it before any other check. The
    ''' quota is checked once here, yet the retry below can make a second provider request.
    ''' </summary>
    Public Shared Function Pesquisa(logradouro As String, Numeral As String, Bairro As String, Cidade As String, Estado As String, Pais As String, DW As Boolean) As GeocoderResposta
        If ExcedeLimitePesquisa(DW) Then Return New GeocoderResposta With {.Erro = "O limite estipulado para consultas foi excedido!"}

        ' Compares without accents and case, so "Não Cadastrado" also becomes "Centro".
        If BOMisc.RemoveAcentos(Bairro.ToLower) = "nao cadastrado" Then Bairro = "Centro"

        Dim resp As GeocoderResposta = PesquisaInterna(logradouro, Numeral, Bairro, Cidade, Estado, Pais, DW)
        ' GeoAPI results are returned as they are, with no retry.
        If API = eProvedorGeoReferenciamento.GeoAPI Then Return resp

        ' Failure means an error text, or a Desconhecido or Impreciso grade. In that case the
        ' search is repeated with an empty neighbourhood, and that second answer is used only if
        ' it is better. Otherwise the first answer is kept, so its error or poor grade reaches the
        ' caller.
        If (Not String.IsNullOrWhiteSpace(resp.Erro)) OrElse (resp.Qualidade = eGPSQualidade.Desconhecido) OrElse (resp.Qualidade = eGPSQualidade.Impreciso) Then
            Dim r = PesquisaInterna(logradouro, Numeral, String.Empty, Cidade, Estado, Pais, DW)
            If (Not String.IsNullOrWhiteSpace(r.Erro)) OrElse (r.Qualidade = eGPSQualidade.Desconhecido) OrElse (r.Qualidade = eGPSQualidade.Impreciso) Then
                Return resp
            Else
                Return r
            End If
        Else
            Return resp
        End If
    End Function

    Public Shared Function PesquisaReversa(latitude As Double, longitude As Double) As GeocoderRespostaReversa
        Return GeocoderGeoAPI.PesquisaReversa(latitude, longitude)
    End Function

    Public Shared ReadOnly Property Raio(qualidade As eGPSQualidade) As Integer
        Get
            Select Case qualidade
                Case eGPSQualidade.Desconhecido, eGPSQualidade.Impreciso, eGPSQualidade.Proximo
                    Return RaioProximo
                ' Qualities from Exato through Cadastro use the exact radius. Everything else, including
                ' unknown values, uses the near radius.
                Case eGPSQualidade.Exato To eGPSQualidade.Cadastro
                    Return RaioExato
                Case Else
                    Return RaioProximo
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Number of limit-property reads served from cache before CarregaLimites reloads the three
    ''' quota parameters.
    ''' </summary>
    Private Const REFRESH_LIMITES = 10
    Private Shared _raioExato As Integer?
    Public Shared ReadOnly Property RaioExato As Integer
        Get
            ' If the parameter cannot be loaded the field stays Nothing, so the getter returns 0
            ' and tries the load again on the next read.
            If Not _raioExato.HasValue Then
                Dim bop = New BOParametro
                If bop.CarregaAK1(eParametros.AlertasDistanciaMaximaLocalExato) Then
                    _raioExato = bop.ValorInt
                End If
            End If
            Return If(_raioExato.HasValue, CInt(_raioExato), 0)
        End Get
    End Property
    Private Shared _raioProximo As Integer?
    Public Shared ReadOnly Property RaioProximo As Integer
        Get
            If Not _raioProximo.HasValue Then
                Dim bop = New BOParametro
                If bop.CarregaAK1(eParametros.AlertasDistanciaMaximaLocalProximo) Then
                    _raioProximo = bop.ValorInt
                End If
            End If
            Return If(_raioProximo.HasValue, CInt(_raioProximo), 0)
        End Get
    End Property


    ' Limite contagem acessos
    Private Shared _LimitePesquisa As Integer?
    Private Shared _LimitePesquisaDW As Integer?
    Private Shared _MinimoDisponivelDW As Integer?
    ''' <summary>
    ''' One countdown is shared by LimitePesquisa, LimitePesquisaDW and MinimoDisponivelDW. After a
    ''' reload it is 10, each cached read of any of the three lowers it, and the read that finds it
    ''' at 0 reloads all three.
    ''' </summary>
    Private Shared _AcessosParametros As Integer = REFRESH_LIMITES
    Public Shared ReadOnly Property LimitePesquisa As Integer
        Get
            ' A limit that has never loaded forces a reload on every read. Or evaluates both
            ' sides, which is harmless here.
            If Not _LimitePesquisa.HasValue Or _AcessosParametros <= 0 Then
                CarregaLimites()
            Else
                _AcessosParametros -= 1
            End If
            Return If(_LimitePesquisa, 0)
        End Get
    End Property
    Public Shared ReadOnly Property LimitePesquisaDW As Integer
        Get
            If Not _LimitePesquisaDW.HasValue Or _AcessosParametros <= 0 Then
                CarregaLimites()
            Else
                _AcessosParametros -= 1
            End If
            Return If(_LimitePesquisaDW, 0)
        End Get
    End Property
    Public Shared ReadOnly Property MinimoDisponivelDW As Integer
        Get
            If Not _MinimoDisponivelDW.HasValue Or _AcessosParametros <= 0 Then
                CarregaLimites()
            Else
                _AcessosParametros -= 1
            End If
            Return If(_MinimoDisponivelDW, 0)
        End Get
    End Property

    ''' <summary>
    ''' Consultar quantas pesquisas ainda estão disponíveis
    ''' </summary>
    Public Shared ReadOnly Property PesquisasDisponiveis As Integer
        Get
            Dim bogc As New BOGeocoderContador
            If bogc.CarregaAK1(BOMisc.DataHoraAtual().Date) Then
                ' Clamped at zero. With a limit of 1000 and 1200 searches recorded today, the
                ' result is 0, not -200.
                Return Math.Max(LimitePesquisa - If(bogc.Pesquisas, 0), 0)
            Else
                ' No counter row for today means no searches yet, so the whole limit is available.
                Return LimitePesquisa
            End If
        End Get
    End Property

    ''' <summary>
    ''' Pesquisas disponíveis para o Datawarehouse (Considerando consultas convencionais e DW)
    ''' </summary>
    Public Shared ReadOnly Property PesquisasDisponiveisDW As Integer
        Get
            ' The result of CarregaAK1 is ignored here, while If(..., 0) treats a missing DW count
            ' as zero.
            Dim bogc As New BOGeocoderContador
            bogc.CarregaAK1(BOMisc.DataHoraAtual().Date)
            Dim d As Integer = Math.Max(LimitePesquisaDW - If(bogc.PesquisasDW, 0), 0)
            ' A DW search may not eat into the reserve of ordinary searches. With limit 1000, 700
            ' used and a reserve of 100, n = 200. With a DW limit of 500 and 450 DW searches, d =
            ' 50, so the result is 50.
            Dim n As Integer = Math.Max(PesquisasDisponiveis - MinimoDisponivelDW, 0)
            Return Math.Min(d, n)
        End Get
    End Property

    ''' <summary>
    ''' Recarrega os limites de acesso
    ''' </summary>
    Private Shared Sub CarregaLimites()
        ' One BOParametro is reused for all three loads. A load that fails leaves that field's
        ' earlier value, or Nothing, in place.
        Dim bop As New BOParametro
        If bop.CarregaAK1(eParametros.GEORefLimiteDiario) Then _LimitePesquisa = bop.ValorInt
        If bop.CarregaAK1(eParametros.GEORefLimiteDiarioDW) Then _LimitePesquisaDW = bop.ValorInt
        If bop.CarregaAK1(eParametros.GEORefMinimoDisponivelDW) Then _MinimoDisponivelDW = bop.ValorInt
        ' Resetting the countdown starts the next group of cached reads.
        _AcessosParametros = REFRESH_LIMITES
    End Sub

    ''' <summary>
    ''' Indica se atingiu o limite de consultas do dia
    ''' </summary>
    ''' <param name="DW">Se a consulta é do Datawarehouse hoje é considerada no limite reduzido</param>
    ''' <returns></returns>
    Public Shared Function ExcedeLimitePesquisa(DW As Boolean) As Boolean
        Dim bogc As New BOGeocoderContador
        ' With no counter row for today, both counts start at zero, so only a limit of 0 or less
        ' blocks.
        If Not bogc.CarregaAK1(BOMisc.DataHoraAtual().Date) Then
            bogc.Pesquisas = 0
            bogc.PesquisasDW = 0
        End If
        ' The general daily limit applies to DW and non-DW searches alike.
        If bogc.Pesquisas >= LimitePesquisa Then Return True
        If DW Then
            ' DW searches are refused once the remaining general quota is at or below the reserve.
            ' With limit 1000, 900 used and a reserve of 100, 1000 - 900 = 100 <= 100 returns
            ' True.
            If LimitePesquisa - bogc.Pesquisas <= MinimoDisponivelDW Then Return True
            If bogc.PesquisasDW >= LimitePesquisaDW Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Parameters are passed through unchanged. Retry logic and quota checks live in Pesquisa, not
    ''' here.
    ''' </summary>
    Private Shared Function PesquisaInterna(Logradouro As String, Numeral As String, Bairro As String, Cidade As String, Estado As String, Pais As String, DW As Boolean) As GeocoderResposta
        ' GeoAPI handles the request and the parsing itself, with no URL or HTTP step here.
        If API = eProvedorGeoReferenciamento.GeoAPI Then
            Return GeocoderGeoAPI.Georreferencia(Logradouro, Numeral, Bairro, Cidade, Estado, Pais, DW)
        Else
            Dim URL As String
            Dim endereco As GeocoderGeocodefarmV4.Endereco = Nothing
            ' GeocodeFarm V4 needs the address as an object both to build the URL and, later, to
            ' interpret the reply, so it is built once before both steps.
            If API = eProvedorGeoReferenciamento.GeoCodeFarmV4 Then
                endereco = New GeocoderGeocodefarmV4.Endereco With {
                        .Bairro = Bairro,
                        .Cidade = Cidade,
                        .Estado = Estado,
                        .Logradouro = Logradouro,
                        .Numeral = Numeral,
                        .Pais = Pais
                    }
            End If


            ' An unsupported provider returns an error before any HTTP request is made.
            Select Case API
                Case eProvedorGeoReferenciamento.GeoCodeFarmV3
                    URL = GeocoderGeocodefarmV3.URL(Logradouro, Numeral, Bairro, Cidade, Estado, Pais, Key)
                Case eProvedorGeoReferenciamento.GeoCodeFarmV4
                    URL = GeocoderGeocodefarmV4.URL(endereco, Key)
                Case eProvedorGeoReferenciamento.Google
                    URL = GeocoderGoogle.URL(Logradouro, Numeral, Bairro, Cidade, Estado, Pais, Key)
                Case eProvedorGeoReferenciamento.Here
                    ' Here is the only provider that also needs the application code, which is
                    ' loaded lazily on first use.
                    URL = GeocoderHere.URL(Logradouro, Numeral, Bairro, Cidade, Estado, Pais, Key, AppCode)
                Case eProvedorGeoReferenciamento.HereV7
                    URL = GeocoderHereV7.URL(Logradouro, Numeral, Bairro, Cidade, Estado, Pais, Key)
                Case Else
                    Return New GeocoderResposta With {.Erro = "Provider desconhecido ou não suportado!"}
            End Select
            ' Any exception from the download passes through to the caller of Pesquisa; it is not
            ' turned into Erro.
            Dim resp As String = FazRequisicaoHttp(URL)
            ' The parser must match the provider that built the URL, so the same switch is
            ' repeated. HereV7 also receives Estado.
            Select Case API
                Case eProvedorGeoReferenciamento.GeoCodeFarmV3
                    Return GeocoderGeocodefarmV3.Processa(resp, DW)
                Case eProvedorGeoReferenciamento.GeoCodeFarmV4
                    Return GeocoderGeocodefarmV4.Processa(resp, endereco, DW)
                Case eProvedorGeoReferenciamento.Google
                    Return GeocoderGoogle.Processa(resp, DW)
                Case eProvedorGeoReferenciamento.Here
                    Return GeocoderHere.Processa(resp, DW)
                Case eProvedorGeoReferenciamento.HereV7
                    Return GeocoderHereV7.Processa(resp, Estado, DW)
                Case Else
                    Return New GeocoderResposta With {.Erro = "Provider desconhecido ou não suportado!"}
            End Select
        End If
    End Function

    Private Shared Function FazRequisicaoHttp(URL As String) As String
        Using Client As New WebClient
            ' Decodes the response body as UTF-8 whatever charset the server declares.
            Client.Encoding = UTF8
            Client.Proxy = Proxy
            ' Adds TLS 1.2 to the process-wide protocol set while keeping the protocols already
            ' enabled. This affects every connection the process opens.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12 'TLS 1.2
            Return Client.DownloadString(URL)
        End Using
    End Function

End Class
Public Class GeocoderGoogle

    ''' <summary>
    ''' Joins the non-blank parts with commas after escaping each one, and leaves out Pais. For
    ''' example "Rua A", "10", "", "X", "SP" gives address=Rua%20A,10,X,SP.
    ''' </summary>
    Public Shared Function URL(Logradouro As String, Numeral As String, Bairro As String, Cidade As String, Estado As String, Pais As String, key As String) As String
        Dim sb As New Text.StringBuilder("http://maps.googleapis.com/maps/api/geocode/xml?address=")
        sb.Append(Uri.EscapeDataString(If(Logradouro, String.Empty)))
        If Not String.IsNullOrWhiteSpace(Numeral) Then
            sb.Append(",")
            sb.Append(Uri.EscapeDataString(Numeral))
        End If
        If Not String.IsNullOrWhiteSpace(Bairro) Then
            sb.Append(",")
            sb.Append(Uri.EscapeDataString(Bairro))
        End If
        If Not String.IsNullOrWhiteSpace(Cidade) Then
            sb.Append(",")
            sb.Append(Uri.EscapeDataString(Cidade))
        End If
        If Not String.IsNullOrWhiteSpace(Estado) Then
            sb.Append(",")
            sb.Append(Uri.EscapeDataString(Estado))
        End If
        ' The key is appended without escaping.
        If Not String.IsNullOrWhiteSpace(key) Then
            sb.Append("&key=")
            sb.Append(key)
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Expects exactly one status element. Any other count, or an unknown status, is logged with
    ''' the raw XML and returned as an error.
    ''' </summary>
    Public Shared Function Processa(xml As String, DW As Boolean) As GeocoderResposta
        Try
            Dim doc As New System.Xml.XmlDocument
            doc.LoadXml(xml)

            Dim lista As System.Xml.XmlNodeList = doc.GetElementsByTagName("status")
            If lista.Count = 1 Then
                Select Case lista(0).InnerText.ToUpper
                    ' Only OK and ZERO_RESULTS are counted against the daily quota. The known
                    ' error statuses are not counted.
                    Case "OK"
                        BOGeocoderContador.RegistraPesquisa(DW)
                        Return ProcessaResultados(doc)
                    Case "ZERO_RESULTS"
                        BOGeocoderContador.RegistraPesquisa(DW)
                        Return New GeocoderResposta With {.Qualidade = eGPSQualidade.Desconhecido}
                    Case "OVER_QUERY_LIMIT", "REQUEST_DENIED", "INVALID_REQUEST", "UNKNOWN_ERROR"
                        Return New GeocoderResposta With {.Erro = String.Format("Resposta da Google: {0}", lista(0).InnerText.ToUpper)}
                    Case Else
                        BOUtil.EventMsg(New ApplicationException(String.Format("Resposta da Google com formatação inválida ou desconhecida!{0}{0}{1}", vbCrLf, xml)), EventLogEntryType.Error, BOUtil.eEventID.Geocoding_RespostaDesconhecida)
                        Return New GeocoderResposta With {.Erro = "Resposta da Google com formatação inválida ou desconhecida!"}
                End Select
            End If
            BOUtil.EventMsg(New ApplicationException(String.Format("Resposta da Google com formatação inválida ou desconhecida!{0}{0}{1}", vbCrLf, xml)), EventLogEntryType.Error, BOUtil.eEventID.Geocoding_RespostaDesconhecida)
            Return New GeocoderResposta With {.Erro = "Resposta da Google com formatação inválida ou desconhecida!"}
        Catch ex As Exception
            BOUtil.EventMsg(New ApplicationException(String.Format("Resposta da Google com formatação inválida ou desconhecida!{0}{0}{1}", vbCrLf, xml), ex), EventLogEntryType.Error, BOUtil.eEventID.Geocoding_RespostaDesconhecida)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the first result that has exactly one location element and parseable coordinates. A
    ''' bad lat or lng moves on to the next result, and if none qualifies the grade is Desconhecido.
    ''' </summary>
    Private Shared Function ProcessaResultados(doc As System.Xml.XmlDocument) As GeocoderResposta
        For Each b As Xml.XmlElement In doc.GetElementsByTagName("result")
            Dim lista As System.Xml.XmlNodeList = b.GetElementsByTagName("location")
            If lista.Count = 1 Then
                With CType(lista(0), System.Xml.XmlElement)
                    Dim c As String
                    Dim Lat As Double
                    lista = .GetElementsByTagName("lat")
                    If lista.Count = 1 Then
                        c = lista(0).InnerText
                        ' TryParse uses the invariant culture, so the point is the decimal
                        ' separator. A missing lat element leaves the value at 0.
                        If Not Double.TryParse(c, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Lat) Then
                            BOUtil.EventMsg(String.Format("Resposta do Google mal formatada! Latitude {0}", c), EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
                            Continue For
                        End If
                    End If
                    ' A missing lng element leaves the longitude at 0, in the same way as a
                    ' missing lat.
                    lista = .GetElementsByTagName("lng")
                    Dim Lng As Double
                    If lista.Count = 1 Then
                        c = lista(0).InnerText
                        If Not Double.TryParse(c, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Lng) Then
                            BOUtil.EventMsg(String.Format("Resposta do Google mal formatada! Longitude {0}", c), EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
                            Continue For
                        End If
                    End If

                    Dim Qualidade As String = b.GetElementsByTagName("location_type")(0).InnerText

                    Return New GeocoderResposta With {.Qualidade = DefineQualidade(Qualidade), .Latitude = Lat, .Longitude = Lng}
                End With
            End If
        Next
        Return New GeocoderResposta With {.Qualidade = eGPSQualidade.Desconhecido}
    End Function

    ''' <summary>
    ''' Comparison ignores case. A value not listed here reaches the end of the function without a
    ''' Return, so the enum's default (zero) value is returned.
    ''' </summary>
    Private Shared Function DefineQualidade(Qualidade As String) As eGPSQualidade
        Select Case Qualidade.ToUpper
            Case "RANGE_INTERPOLATED"
                Return eGPSQualidade.Proximo
            Case "ROOFTOP"
                Return eGPSQualidade.Exato
            Case "GEOMETRIC_CENTER"
                Return eGPSQualidade.Impreciso
            Case "APPROXIMATE"
                Return eGPSQualidade.Impreciso
        End Select
    End Function

End Class
''' <summary>
''' Result of a forward geocode. A non-blank Erro marks a failure, and Pesquisa treats it as a
''' reason to retry. The other fields are nullable and are only filled by parsers that found a
''' location.
''' </summary>
Public Class GeocoderResposta

    Public Property Latitude As Double?
    Public Property Longitude As Double?
    Public Property Qualidade As eGPSQualidade?
    Public Property Erro As String

End Class
