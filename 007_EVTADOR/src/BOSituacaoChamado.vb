' Converts each value of eSituacaoChamado to the text ML.Valor gives for its key
' "eSituacaoChamado_" plus the member name, converts such text back, and fills a list control with
' the pairs. All three methods spell out the same nine keys, so a new status must be added to each
' of them, or the list and the two lookups will disagree.
Imports TeldeRex

Public Class BOSituacaoChamado
    ''' <param name="oList">Controle para receber a Lista</param>
    ''' <remarks>Rotina Criada para Carregar a Lista de Itens de Situações do chamado.</remarks>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        ' Clearing first makes a repeated call replace the entries instead of appending a second
        ' set; the nine items then follow in this fixed order.
        oList.Items.Clear
        'Verifique as opções para que sirvam ambos os Sylenia e SAPH.
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eSituacaoChamado_Aguardando"), eSituacaoChamado.Aguardando))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eSituacaoChamado_Regulacao"), eSituacaoChamado.Regulacao))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eSituacaoChamado_Missao"), eSituacaoChamado.Missao))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eSituacaoChamado_Informacoes"), eSituacaoChamado.Informacoes))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eSituacaoChamado_Encerrado"), eSituacaoChamado.Encerrado))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eSituacaoChamado_Interrompido"), eSituacaoChamado.Interrompido))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eSituacaoChamado_NoLocal"), eSituacaoChamado.NoLocal))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eSituacaoChamado_FaltandoSegunda"), eSituacaoChamado.FaltandoSegunda))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eSituacaoChamado_ApoioRegulacao"), eSituacaoChamado.ApoioRegulacao))
    End Sub

    ''' <summary>
    ''' A value outside the nine named members, such as an integer cast to the enum, reaches Case
    ''' Else and returns String.Empty.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eSituacaoChamado) As String
        Select Case Valor
            Case eSituacaoChamado.Aguardando
                Return ML.Valor("eSituacaoChamado_Aguardando")
            Case eSituacaoChamado.Regulacao
                Return ML.Valor("eSituacaoChamado_Regulacao")
            Case eSituacaoChamado.Missao
                Return ML.Valor("eSituacaoChamado_Missao")
            Case eSituacaoChamado.Informacoes
                Return ML.Valor("eSituacaoChamado_Informacoes")
            Case eSituacaoChamado.Encerrado
                Return ML.Valor("eSituacaoChamado_Encerrado")
            Case eSituacaoChamado.Interrompido
                Return ML.Valor("eSituacaoChamado_Interrompido")
            Case eSituacaoChamado.NoLocal
                Return ML.Valor("eSituacaoChamado_NoLocal")
            Case eSituacaoChamado.FaltandoSegunda
                Return ML.Valor("eSituacaoChamado_FaltandoSegunda")
            Case eSituacaoChamado.ApoioRegulacao
                Return ML.Valor("eSituacaoChamado_ApoioRegulacao")
            Case Else
                Return String.Empty
        End Select
    End Function

    Public Shared Function Texto2Valor(ByVal Valor As String) As eSituacaoChamado
        ' Cases are tried from the top, calling ML.Valor for each key until one equals the input,
        ' so if two keys gave the same text the earlier status wins. Text matching none of them,
        ' including the String.Empty from Valor2Texto, returns no value, so the caller gets the
        ' enum's default, 0.
        Select Case Valor
            Case ML.Valor("eSituacaoChamado_Aguardando")
                Return eSituacaoChamado.Aguardando
            Case ML.Valor("eSituacaoChamado_Regulacao")
                Return eSituacaoChamado.Regulacao
            Case ML.Valor("eSituacaoChamado_Missao")
                Return eSituacaoChamado.Missao
            Case ML.Valor("eSituacaoChamado_Informacoes")
                Return eSituacaoChamado.Informacoes
            Case ML.Valor("eSituacaoChamado_Encerrado")
                Return eSituacaoChamado.Encerrado
            Case ML.Valor("eSituacaoChamado_Interrompido")
                Return eSituacaoChamado.Interrompido
            Case ML.Valor("eSituacaoChamado_NoLocal")
                Return eSituacaoChamado.NoLocal
            Case ML.Valor("eSituacaoChamado_FaltandoSegunda")
                Return eSituacaoChamado.FaltandoSegunda
            Case ML.Valor("eSituacaoChamado_ApoioRegulacao")
                Return eSituacaoChamado.ApoioRegulacao
        End Select
    End Function
End Class
