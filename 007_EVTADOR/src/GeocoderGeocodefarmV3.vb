' Turns an address into a Geocodefarm v3 forward-geocoding URL and turns the XML reply into a
' GeocoderResposta. Processa checks the access and status elements and stores usage_limit and
' used_today in two shared fields. On SUCCESS it then calls AtualizaContadores, which reads those
' fields back to persist them, and ProcessaResultados, which takes coordinates from the first
' usable result and maps its accuracy through DefineQualidade. The shared fields belong to the
' class, so they keep the figures from the latest reply that got that far.
Imports System.Text
Imports System.Xml

Public Class GeocoderGeocodefarmV3
  Private Shared _UtilizadoHoje As Integer?
  Public Shared ReadOnly Property UtilizadoHoje() As Integer?
    Get
      Return _UtilizadoHoje
    End Get
  End Property
  Private Shared _LimiteDeUso As Integer?
  Public Shared ReadOnly Property LimiteDeUso() As Integer?
    Get
      Return _LimiteDeUso
    End Get
  End Property

  ''' <summary>
  ''' Blank parts are left out, so no empty comma segments appear, but Logradouro is always
  ''' included. Example: Rua A, 10, blank Bairro, Campinas, SP gives addr=Rua%20A,10,Campinas,SP.
  ''' </summary>
  Public Shared Function URL(ByVal Logradouro As String, ByVal Numeral As String, ByVal Bairro As String, ByVal Cidade As String, ByVal Estado As String, ByVal Pais As String, ByVal key As String) As String
    Dim s As New StringBuilder("https://www.geocode.farm/v3/xml/forward/?addr=")
    s.Append(Uri.EscapeDataString(If(Logradouro, String.Empty)))
    ' Blank checks use IsNullOrWhiteSpace, so a part holding only spaces is dropped, whereas a
    ' whitespace Logradouro is still escaped and sent.
    If Not String.IsNullOrWhiteSpace(Numeral) Then s.Append(",").Append(Uri.EscapeDataString(Numeral))
    If Not String.IsNullOrWhiteSpace(Bairro) Then s.Append(",").Append(Uri.EscapeDataString(Bairro))
    If Not String.IsNullOrWhiteSpace(Cidade) Then s.Append(",").Append(Uri.EscapeDataString(Cidade))
    If Not String.IsNullOrWhiteSpace(Estado) Then s.Append(",").Append(Uri.EscapeDataString(Estado))
    If Not String.IsNullOrWhiteSpace(key) Then s.Append("&key=").Append(key)
    Return s.ToString
  End Function

  ''' <summary>
  ''' Malformed XML, missing elements and number parse failures all end in the Catch, which logs the
  ''' raw reply and returns a response with Erro set.
  ''' </summary>
  Public Shared Function Processa(ByVal xml As String, ByVal DW As Boolean) As GeocoderResposta
    Dim strAux As String
    Dim r As GeocoderResposta
    Dim lisAux As XmlNodeList
    Try

      Dim doc As XmlDocument = New XmlDocument()
      doc.LoadXml(xml)
      lisAux = doc.GetElementsByTagName("access")
      ' With no access element the reply is not a recognised Geocodefarm document, so it is logged
      ' before returning.
      If lisAux.Count = 0 Then
        EventMsg(New ApplicationException(String.Format("Resposta desconhecida do Geocodefarm!{0}{0}{1}", vbCrLf, xml)), EventLogEntryType.Error, eEventID.Geocoding_RespostaDesconhecida)
        r = New GeocoderResposta With {.Erro = "Resposta desconhecida do Geocodefarm"}
        Return r
      End If
      ' The comparison is exact and case-sensitive, and any other access text is passed back
      ' inside Erro without logging.
      If lisAux.Item(0).InnerText <> "KEY_VALID, ACCESS_GRANTED" Then
        r = New GeocoderResposta With {.Erro = String.Format("Resposta do Geocodefarm: {0}", lisAux.Item(0).InnerText)}
        Return r
      End If
      ' Dots become commas before Integer.Parse reads the text with the current culture. A missing
      ' element makes Item(0) Nothing and .InnerText throw, which the Catch reports. These lines
      ' run before the status check, so a non-SUCCESS reply still updates the shared figures.
      _LimiteDeUso = Integer.Parse(doc.GetElementsByTagName("usage_limit").Item(0).InnerText.Replace(".", ","))
      _UtilizadoHoje = Integer.Parse(doc.GetElementsByTagName("used_today").Item(0).InnerText.Replace(".", ","))

      strAux = doc.GetElementsByTagName("status").Item(0).InnerText
      ' A failed status is not an error: the result has Desconhecido quality and no Erro, and
      ' nothing is persisted.
      If strAux <> "SUCCESS" Then
        r = New GeocoderResposta With {.Qualidade = eGPSQualidade.Desconhecido}
        Return r
      Else
        ' Counters are written before results are parsed, and AtualizaContadores handles its own
        ' exceptions, so a storage failure does not lose the coordinates.
        AtualizaContadores(DW)
        r = ProcessaResultados(doc)
      End If

    Catch ex As Exception
      EventMsg(New ApplicationException(String.Format("Resposta do Geocodefarm com formatação inválida ou desconhecida!{0}{0}{1}", vbCrLf, xml), ex), EventLogEntryType.Error, eEventID.Geocoding_RespostaDesconhecida)
      r = New GeocoderResposta With {.Erro = "Resposta do Geocodefarm com formatação inválida ou desconhecida!"}
    End Try
    Return r
  End Function

  ''' <summary>
  ''' Stores the latest limit in the GeocoderLimiteGeocodefarmV3 parameter, then records the search
  ''' with DW and used_today whether or not that parameter loaded. Errors are logged and swallowed.
  ''' </summary>
  Private Shared Sub AtualizaContadores(ByVal DW As Boolean)
    Try
      Dim OBOParametro As New BOParametro
      With OBOParametro
        If .CarregaAK1(eParametros.GeocoderLimiteGeocodefarmV3, Nothing, Nothing) Then
          ' Saves only when a limit is known and Mudou returns True against the stored ValorInt,
          ' so an unchanged value causes no write.
          If LimiteDeUso.HasValue AndAlso Mudou(LimiteDeUso, OBOParametro.ValorInt) Then
            .ValorInt = LimiteDeUso
            .Salva(Nothing)
          End If
        End If
      End With
      BOGeocoderContador.RegistraPesquisa(DW, UtilizadoHoje, Nothing)
    Catch ex As Exception
      EventMsg(String.Format("Não foi possível atualizar os contadores de limite de georreferenciamento. {0}{1}", vbCrLf, ex.ToString), EventLogEntryType.Error, eEventID.Indefinido)
    End Try
  End Sub

  ''' <summary>
  ''' Returns at the first result that holds exactly one COORDINATES element. If a latitude or
  ''' longitude there fails to parse, it logs the value and skips to the next result. When no result
  ''' qualifies, the quality is Desconhecido.
  ''' </summary>
  Private Shared Function ProcessaResultados(ByVal doc As XmlDocument) As GeocoderResposta
    Dim lat, lon As Double
    Dim eleAux, eleAux1 As XmlElement
    Dim lisAux As XmlNodeList
    Dim strAux As String
    Dim q As eGPSQualidade
    Dim r As GeocoderResposta
    For Each eleAux In doc.GetElementsByTagName("result")
      lisAux = eleAux.GetElementsByTagName("COORDINATES")
      If lisAux.Count = 1 Then
        eleAux1 = lisAux(0)
        lisAux = eleAux1.GetElementsByTagName("latitude")
        If lisAux.Count = 1 Then
          strAux = lisAux(0).InnerText
          ' The invariant culture reads the point as the decimal separator, so -23.55 stays -23.55.
          If Not Double.TryParse(strAux, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, lat) Then
            EventMsg(String.Format("Resposta do Geocodefarm mal formatada! Latitude {0}", strAux), EventLogEntryType.Error, eEventID.Indefinido)
            Continue For
          End If
        End If
        lisAux = eleAux1.GetElementsByTagName("longitude")
        If lisAux.Count = 1 Then
          strAux = lisAux(0).InnerText
          If Not Double.TryParse(strAux, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, lon) Then
            EventMsg(String.Format("Resposta do Geocodefarm mal formatada! Longitude {0}", strAux), EventLogEntryType.Error, eEventID.Indefinido)
            Continue For
          End If
        End If

        ' A missing accuracy element makes (0) Nothing, so this line throws; the exception is not
        ' caught in this method and reaches the Catch in Processa.
        strAux = eleAux.GetElementsByTagName("accuracy")(0).InnerText
        q = DefineQualidade(strAux)
        Return New GeocoderResposta With {.Qualidade = q, .Latitude = lat, .Longitude = lon}
      End If
    Next
    r = New GeocoderResposta With {.Qualidade = eGPSQualidade.Desconhecido}
    Return r
  End Function

  ''' <summary>
  ''' ToUpper makes the match case-insensitive. Only EXACT_MATCH gives Exato and only HIGH_ACCURACY
  ''' gives Proximo, while every other text, including UNKNOWN_ACCURACY, gives Impreciso.
  ''' </summary>
  Private Shared Function DefineQualidade(ByVal Qualidade As String) As eGPSQualidade
    Select Case Qualidade.ToUpper
      Case "EXACT_MATCH"
        Return eGPSQualidade.Exato
      Case "HIGH_ACCURACY"
        Return eGPSQualidade.Proximo
      Case "MEDIUM_ACCURACY"
        Return eGPSQualidade.Impreciso
      Case "UNKNOWN_ACCURACY"
        Return eGPSQualidade.Impreciso
      Case Else
        Return eGPSQualidade.Impreciso
    End Select
  End Function

End Class
