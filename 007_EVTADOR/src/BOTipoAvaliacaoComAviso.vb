''' <summary>
''' The five assessment-notice types, paired with labels taken from TeldeRex.
''' </summary>
Public Class BOTipoAvaliacaoComAviso
  ''' <summary>
  ''' Clears the list, then adds the five types in a fixed order, each pairing its label, looked up
  ''' by key, with its enum value. oList is late-bound, so it must expose an Items collection with
  ''' Clear and Add or the call fails at run time.
  ''' </summary>
  Public Shared Sub CarregaLista( ByRef oList As Object )
    oList.Items.Clear()
    oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_Inicial"), SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.Inicial))
    oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_Final"), SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.final))
    oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_SinaisVitais"), SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.sinaisVitais))
    oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_Identificacao"), SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.identificacao))
    oList.Items.Add(New SyleNia.ListItem(TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_Termo"), SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.termo))
  End Sub
  
  ''' <summary>
  ''' Uses the same keys as CarregaLista, so the text matches the list labels. A value outside the
  ''' five returns an empty string.
  ''' </summary>
  Public Shared Function Valor2Texto(Valor As SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso ) As String
    Select Case CType(Valor,SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso)
      Case SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.Inicial
        Return TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_Inicial")
      Case SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.final
        Return TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_Final")
      Case SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.sinaisVitais
        Return TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_SinaisVitais")
      Case SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.identificacao
        Return TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_Identificacao")
      Case SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.termo
        Return TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_Termo")
      Case Else
        Return String.Empty
    End Select
  End Function

  ''' <summary>
  ''' Matches against the current TeldeRex labels, so the text must be in the active language and
  ''' match a label exactly. With no match the function ends without a Return and gives the enum's
  ''' default (zero).
  ''' </summary>
  Public Shared Function Texto2Valor(Valor As String ) As SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso 
    ' Case expressions are evaluated in order at call time, so each call looks up labels until one
    ' matches, up to five lookups. With two equal labels, the earlier Case wins.
    Select Case Valor
      Case TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_Inicial")
        Return SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.Inicial 
      Case TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_Final")
        Return SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.final 
      Case TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_SinaisVitais")
        Return SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.sinaisVitais 
      Case TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_Identificacao")
        Return SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.identificacao 
      Case TeldeRex.ML.Valor("eTipoAvaliacaoComAviso_Termo")
        Return SAPHPBO.Enumeradores.BoletimAPH.eAvaliacaoTipoComAviso.termo 
    End Select
  End Function
End Class
