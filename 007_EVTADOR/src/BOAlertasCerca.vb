' Maps each eAlertasCerca alert type to the text ML.Valor returns for a key "eAlertasCerca_" plus
' the member name, and maps it back again. CarregaLista fills a list control with text/value
' pairs, Valor2Texto turns a value into its text, and Texto2Valor turns a text back into a value.
' The class keeps no state, and every call fetches the texts again. The three methods only agree
' because they use the same key for each member, so a new alert type must be added to all three.
' Texto2Valor can only read back a text while ML.Valor still returns that same text for the key.
Imports TeldeRex

''' <summary>
''' Has no fields and only Shared methods, so it needs no instance. Any caching of the key texts
''' happens inside ML, not here.
''' </summary>
Public Class BOAlertasCerca
    ''' <summary>
    ''' oList is typed As Object, so its members are resolved at run time. Any control whose Items
    ''' has Clear and Add accepting a SyleNia.ListItem will work. Any other object fails only when
    ''' this runs, not when it is compiled.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        With oList
            ' Clearing first means a second call replaces the items instead of adding 29
            ' duplicates. Afterwards the control holds exactly the 29 items below, in this order.
            .Items.Clear()
            ' Each item pairs the displayed text with its enum member. This order is the display
            ' order and differs from Valor2Texto, where the Chegada Origem/Destino/Base cases come
            ' right after DemoraParaChegada and not at the end.
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeDeslocando"), eAlertasCerca.EquipeDeslocando))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeNoLocal"), eAlertasCerca.EquipeNoLocal))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeRemovendo"), eAlertasCerca.EquipeRemovendo))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeNoDestino"), eAlertasCerca.EquipeNoDestino))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeRetornando"), eAlertasCerca.EquipeRetornando))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeNaBase"), eAlertasCerca.EquipeNaBase))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeEmLocalInesperado"), eAlertasCerca.EquipeEmLocalInesperado))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeParadaSemMotivo"), eAlertasCerca.EquipeParadaSemMotivo))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeDeslocandoSemMotivo"), eAlertasCerca.EquipeDeslocandoSemMotivo))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_DemoraParaComunicar"), eAlertasCerca.DemoraParaComunicar))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_DemoraParaCiencia"), eAlertasCerca.DemoraParaCiencia))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_DemoraParaDeslocar"), eAlertasCerca.DemoraParaDeslocar))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_DemoraParaChegada"), eAlertasCerca.DemoraParaChegada))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_DemoraNoDestino"), eAlertasCerca.DemoraNoDestino))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_DemoraParaDecisao"), eAlertasCerca.DemoraParaDecisao))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_LocalNaoGeorreferenciado"), eAlertasCerca.LocalNaoGeorreferenciado))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeSemVeiculo"), eAlertasCerca.EquipeSemVeiculo))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeSemRastreador"), eAlertasCerca.VeiculoSemRastreador))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeSemDispositivo"), eAlertasCerca.EquipeSemDispositivo))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeSemInformacoesRecentes"), eAlertasCerca.EquipeSemInformacoesRecentes))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_VeiculoSemInformacoesRecentes"), eAlertasCerca.VeiculoSemInformacoesRecentes))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_DispositivoEVeiculoDistantes"), eAlertasCerca.DispositivoEVeiculoDistantes))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeSemIntegrantes"), eAlertasCerca.EquipeSemIntegrantes))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_EquipeSemMedico"), eAlertasCerca.EquipeSemMedico))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_DemoraParaRemover"), eAlertasCerca.DemoraParaRemover))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_DemoraParaRetornar"), eAlertasCerca.DemoraParaRetornar))
            ' These last three entries sit after DemoraParaRetornar in the list but earlier in
            ' both Select blocks. The order there does not change results, because each member
            ' appears only once.
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_DemoraParaChegadaOrigem"), eAlertasCerca.DemoraParaChegadaOrigem))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_DemoraParaChegadaDestino"), eAlertasCerca.DemoraParaChegadaDestino))
            .Items.Add(New SyleNia.ListItem(ML.Valor("eAlertasCerca_DemoraParaChegadaBase"), eAlertasCerca.DemoraParaChegadaBase))
        End With
    End Sub

    ''' <summary>
    ''' Looks up the key for the given member through a Select on enum constants and returns
    ''' ML.Valor's text for it. There are 29 cases, the same pairs CarregaLista adds. For example,
    ''' DemoraNoDestino returns ML.Valor("eAlertasCerca_DemoraNoDestino").
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As EVTADOR.eAlertasCerca) As String
        Select Case Valor
            Case eAlertasCerca.EquipeDeslocando : Return ML.Valor("eAlertasCerca_EquipeDeslocando")
            Case eAlertasCerca.EquipeNoLocal : Return ML.Valor("eAlertasCerca_EquipeNoLocal")
            Case eAlertasCerca.EquipeRemovendo : Return ML.Valor("eAlertasCerca_EquipeRemovendo")
            Case eAlertasCerca.EquipeNoDestino : Return ML.Valor("eAlertasCerca_EquipeNoDestino")
            Case eAlertasCerca.EquipeRetornando : Return ML.Valor("eAlertasCerca_EquipeRetornando")
            Case eAlertasCerca.EquipeNaBase : Return ML.Valor("eAlertasCerca_EquipeNaBase")
            Case eAlertasCerca.EquipeEmLocalInesperado : Return ML.Valor("eAlertasCerca_EquipeEmLocalInesperado")
            Case eAlertasCerca.EquipeParadaSemMotivo : Return ML.Valor("eAlertasCerca_EquipeParadaSemMotivo")
            Case eAlertasCerca.EquipeDeslocandoSemMotivo : Return ML.Valor("eAlertasCerca_EquipeDeslocandoSemMotivo")
            Case eAlertasCerca.DemoraParaComunicar : Return ML.Valor("eAlertasCerca_DemoraParaComunicar")
            Case eAlertasCerca.DemoraParaCiencia : Return ML.Valor("eAlertasCerca_DemoraParaCiencia")
            Case eAlertasCerca.DemoraParaDeslocar : Return ML.Valor("eAlertasCerca_DemoraParaDeslocar")
            Case eAlertasCerca.DemoraParaChegada : Return ML.Valor("eAlertasCerca_DemoraParaChegada")
            Case eAlertasCerca.DemoraParaChegadaOrigem : Return ML.Valor("eAlertasCerca_DemoraParaChegadaOrigem")
            Case eAlertasCerca.DemoraParaChegadaDestino : Return ML.Valor("eAlertasCerca_DemoraParaChegadaDestino")
            Case eAlertasCerca.DemoraParaChegadaBase : Return ML.Valor("eAlertasCerca_DemoraParaChegadaBase")
            Case eAlertasCerca.DemoraNoDestino : Return ML.Valor("eAlertasCerca_DemoraNoDestino")
            Case eAlertasCerca.DemoraParaDecisao : Return ML.Valor("eAlertasCerca_DemoraParaDecisao")
            Case eAlertasCerca.LocalNaoGeorreferenciado : Return ML.Valor("eAlertasCerca_LocalNaoGeorreferenciado")
            Case eAlertasCerca.EquipeSemVeiculo : Return ML.Valor("eAlertasCerca_EquipeSemVeiculo")
            ' Same key/value pairing as in CarregaLista: the text is the one stored under
            ' EquipeSemRastreador.
            Case eAlertasCerca.VeiculoSemRastreador : Return ML.Valor("eAlertasCerca_EquipeSemRastreador")
            Case eAlertasCerca.EquipeSemDispositivo : Return ML.Valor("eAlertasCerca_EquipeSemDispositivo")
            Case eAlertasCerca.EquipeSemInformacoesRecentes : Return ML.Valor("eAlertasCerca_EquipeSemInformacoesRecentes")
            Case eAlertasCerca.VeiculoSemInformacoesRecentes : Return ML.Valor("eAlertasCerca_VeiculoSemInformacoesRecentes")
            Case eAlertasCerca.DispositivoEVeiculoDistantes : Return ML.Valor("eAlertasCerca_DispositivoEVeiculoDistantes")
            Case eAlertasCerca.EquipeSemIntegrantes : Return ML.Valor("eAlertasCerca_EquipeSemIntegrantes")
            Case eAlertasCerca.EquipeSemMedico : Return ML.Valor("eAlertasCerca_EquipeSemMedico")
            Case eAlertasCerca.DemoraParaRemover : Return ML.Valor("eAlertasCerca_DemoraParaRemover")
            Case eAlertasCerca.DemoraParaRetornar : Return ML.Valor("eAlertasCerca_DemoraParaRetornar")
            ' A value that matches none of the 29 members gets String.Empty instead of an
            ' exception, for example an integer cast to eAlertasCerca. Callers can test for an
            ' empty result.
            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Parses a displayed text back to its alert type. Each Case calls ML.Valor again, so a text
    ''' near the end costs up to 29 lookups.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As EVTADOR.eAlertasCerca
        ' Each Case expression calls ML.Valor when it is compared, from top to bottom, and the
        ' first text equal to Valor wins. If two keys return the same text, the earlier case
        ' decides. For example, if DemoraParaChegada and DemoraParaChegadaOrigem shared a text,
        ' DemoraParaChegadaOrigem could never be returned.
        Select Case Valor
            Case ML.Valor("eAlertasCerca_EquipeDeslocando") : Return eAlertasCerca.EquipeDeslocando
            Case ML.Valor("eAlertasCerca_EquipeNoLocal") : Return eAlertasCerca.EquipeNoLocal
            Case ML.Valor("eAlertasCerca_EquipeRemovendo") : Return eAlertasCerca.EquipeRemovendo
            Case ML.Valor("eAlertasCerca_EquipeNoDestino") : Return eAlertasCerca.EquipeNoDestino
            Case ML.Valor("eAlertasCerca_EquipeRetornando") : Return eAlertasCerca.EquipeRetornando
            Case ML.Valor("eAlertasCerca_EquipeNaBase") : Return eAlertasCerca.EquipeNaBase
            Case ML.Valor("eAlertasCerca_EquipeEmLocalInesperado") : Return eAlertasCerca.EquipeEmLocalInesperado
            Case ML.Valor("eAlertasCerca_EquipeParadaSemMotivo") : Return eAlertasCerca.EquipeParadaSemMotivo
            Case ML.Valor("eAlertasCerca_EquipeDeslocandoSemMotivo") : Return eAlertasCerca.EquipeDeslocandoSemMotivo
            Case ML.Valor("eAlertasCerca_DemoraParaComunicar") : Return eAlertasCerca.DemoraParaComunicar
            Case ML.Valor("eAlertasCerca_DemoraParaCiencia") : Return eAlertasCerca.DemoraParaCiencia
            Case ML.Valor("eAlertasCerca_DemoraParaDeslocar") : Return eAlertasCerca.DemoraParaDeslocar
            Case ML.Valor("eAlertasCerca_DemoraParaChegada") : Return eAlertasCerca.DemoraParaChegada
            Case ML.Valor("eAlertasCerca_DemoraParaChegadaOrigem") : Return eAlertasCerca.DemoraParaChegadaOrigem
            Case ML.Valor("eAlertasCerca_DemoraParaChegadaDestino") : Return eAlertasCerca.DemoraParaChegadaDestino
            Case ML.Valor("eAlertasCerca_DemoraParaChegadaBase") : Return eAlertasCerca.DemoraParaChegadaBase
            Case ML.Valor("eAlertasCerca_DemoraNoDestino") : Return eAlertasCerca.DemoraNoDestino
            Case ML.Valor("eAlertasCerca_DemoraParaDecisao") : Return eAlertasCerca.DemoraParaDecisao
            Case ML.Valor("eAlertasCerca_LocalNaoGeorreferenciado") : Return eAlertasCerca.LocalNaoGeorreferenciado
            Case ML.Valor("eAlertasCerca_EquipeSemVeiculo") : Return eAlertasCerca.EquipeSemVeiculo
            Case ML.Valor("eAlertasCerca_EquipeSemRastreador") : Return eAlertasCerca.VeiculoSemRastreador
            Case ML.Valor("eAlertasCerca_EquipeSemDispositivo") : Return eAlertasCerca.EquipeSemDispositivo
            Case ML.Valor("eAlertasCerca_EquipeSemInformacoesRecentes") : Return eAlertasCerca.EquipeSemInformacoesRecentes
            Case ML.Valor("eAlertasCerca_VeiculoSemInformacoesRecentes") : Return eAlertasCerca.VeiculoSemInformacoesRecentes
            Case ML.Valor("eAlertasCerca_DispositivoEVeiculoDistantes") : Return eAlertasCerca.DispositivoEVeiculoDistantes
            Case ML.Valor("eAlertasCerca_EquipeSemIntegrantes") : Return eAlertasCerca.EquipeSemIntegrantes
            Case ML.Valor("eAlertasCerca_EquipeSemMedico") : Return eAlertasCerca.EquipeSemMedico
            Case ML.Valor("eAlertasCerca_DemoraParaRemover") : Return eAlertasCerca.DemoraParaRemover
            ' There is no Case Else. A text matching none of the 29 cases leaves the Select, and
            ' the function returns the default value of eAlertasCerca, which is zero. Callers
            ' can't tell that result apart from a real match on whichever member has value zero.
            Case ML.Valor("eAlertasCerca_DemoraParaRetornar") : Return eAlertasCerca.DemoraParaRetornar
        End Select
    End Function
End Class
