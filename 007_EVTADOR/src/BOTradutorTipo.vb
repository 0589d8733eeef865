' Gives each eTradutorTipo value a display label and fills list controls with one entry per value,
' as BOTiposAlertasTerceirizadas does for alert types. Valor2Texto maps each member to an ML.Valor
' key. CarregaLista builds the items through CriaListItem, which takes its text from Valor2Texto.
Imports TeldeRex
Imports SyleNia

Public Class BOTradutorTipo

    ''' <summary>
    ''' Item text comes from Valor2Texto, and the item value is built from the enum member.
    ''' </summary>
    Private Shared Function CriaListItem(tipo As eTradutorTipo) As ListItem
        Return New ListItem(Valor2Texto(tipo), tipo)
    End Function

    ''' <summary>
    ''' Existing items are cleared first, so repeated calls don't duplicate entries. oList is
    ''' late-bound and needs Items.Clear and Items.Add. Items come in the order of Enum.GetValues,
    ''' which sorts by underlying value.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()
        For Each tipo As eTradutorTipo In [Enum].GetValues(GetType(eTradutorTipo))
            oList.Items.Add(CriaListItem(tipo))
        Next
    End Sub

    ''' <summary>
    ''' A new eTradutorTipo member needs a Case here; otherwise its list entry gets empty text.
    ''' </summary>
    Public Shared Function Valor2Texto(Valor As eTradutorTipo) As String
        Select Case Valor
            Case eTradutorTipo.ServicoApoio
                Return ML.Valor("tabservicos_apoiosingular")
            Case eTradutorTipo.TipoSolicitante
                Return ML.Valor("tabsolicitantessingular")
            Case eTradutorTipo.TipoCliente
                Return ML.Valor("tabtipos_clientessingular")
            Case eTradutorTipo.QuestaoGrupo
                Return ML.Valor("tabquestoes_grupossingular")
            Case eTradutorTipo.Questao
                Return ML.Valor("tabquestoessingular")
            Case eTradutorTipo.Especialidade
                Return ML.Valor("tabespecialidadessingular")
            Case eTradutorTipo.Hospital
                Return ML.Valor("tabhospitaissingular")
            Case eTradutorTipo.Incidente
                Return ML.Valor("tabincidentessingular")
            Case eTradutorTipo.IncidenteLocal
                Return ML.Valor("tabincidentes_locaissingular")
            Case eTradutorTipo.MotivoManterRegulacao
                Return ML.Valor("tabmotivos_manter_regulacaosingular")
            Case eTradutorTipo.MotivoTransporte
                Return ML.Valor("tabmotivos_transportesingular")
            Case eTradutorTipo.TipoSocorro
                Return ML.Valor("tabtipos_socorrosingular")
            Case eTradutorTipo.TipoTransporte
                Return ML.Valor("tabtipos_transportesingular")
            Case eTradutorTipo.QuestionarioEstadoConsciencia
                Return ML.Valor("equestionario_tipo_estadodeconsciencia")
            Case eTradutorTipo.QuestionarioExposicao
                Return ML.Valor("equestionario_tipo_exposicao")
            Case eTradutorTipo.QuestionarioPulso
                Return ML.Valor("equestionario_tipo_pulso")
            Case eTradutorTipo.QuestionarioVias
                Return ML.Valor("equestionario_tipo_viasaereas")
            Case eTradutorTipo.UF
                Return ML.Valor("frmestadoscoluf")
            Case eTradutorTipo.Cidade
                Return ML.Valor("tabcidadessingular")
            Case eTradutorTipo.Bairro
                Return ML.Valor("tabbairrossingular")
            ' Values without a Case, including integers cast to the enum that match no member,
            ' give String.Empty.
            Case Else
                Return String.Empty
        End Select

    End Function

End Class
