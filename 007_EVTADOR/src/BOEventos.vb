' Groups, labels and styles the values of Enumeradores.eEventos for other code, and every member
' is Shared, so no instance or state is involved. Two predicates split events into mission and
' out-of-mission sets, and EventosEnvioBoletim reuses the mission predicate to build its list.
' CarregaLista, Valor2Texto and Texto2Valor convert between events and translated captions fetched
' by key through ML.Valor, so all three must use the same keys for a caption to convert back to
' its event. EscreveEquipesDescricaoEvento asks the private DefineQueFazerEquipeDescricaoEvento
' which rule applies and then builds the team description text. Cor, CorFundo and Estilo pick the
' text colour, background and font style used to show an event.
Imports System.Drawing
Imports SAPHPBO
Imports TeldeRex

''' <summary>
''' Classe com os principais metodos de manipulação dos DTO EventoMissao
''' </summary>
Public Class BOEventos

    ''' <summary>
    ''' Enum auxiliar para definir os padrões oficiais da WEB para gravar a descrição da missão no EventosEquipes
    ''' </summary>
    Public Enum eEquipesDescricaoEvento
        ''' <summary>
        ''' Ignorar keeps the current text, Acrescentar appends a timestamped entry, Substituir
        ''' replaces the text with a timestamped entry and Apagar clears it, as
        ''' EscreveEquipesDescricaoEvento applies them.
        ''' </summary>
        Ignorar = 0
        Acrescentar = 1
        Substituir = 2
        Apagar = 3
    End Enum

    ''' <summary>
    ''' True for the 13 events compared below. Or evaluates every comparison, which changes nothing
    ''' here because none has side effects. No event is in both this set and EhEventoForaDeMissao's
    ''' set. Some events, such as Retornando, Ocorrencia and Selecionado, are in neither, so False
    ''' here does not mean the other property is True.
    ''' </summary>
    Public Shared ReadOnly Property EhEventoDeMissao(ByVal Evento As SAPHPBO.Enumeradores.eEventos) As Boolean
        Get
            Return (Evento = Enumeradores.eEventos.Deslocar) Or (Evento = Enumeradores.eEventos.Comunicado) Or (Evento = Enumeradores.eEventos.Ciente) Or _
                   (Evento = Enumeradores.eEventos.Deslocando) Or (Evento = Enumeradores.eEventos.NoLocal) Or (Evento = Enumeradores.eEventos.RemoverPaciente) Or _
                   (Evento = Enumeradores.eEventos.Removendo) Or (Evento = Enumeradores.eEventos.NoDestino) Or (Evento = Enumeradores.eEventos.PacienteFicaNoLocal) Or _
                   (Evento = Enumeradores.eEventos.ChegadaOrigem) Or (Evento = Enumeradores.eEventos.RetornandoOrigem) Or (Evento = Enumeradores.eEventos.RemoverPacienteTransporte) Or _
                   (Evento = Enumeradores.eEventos.Cancelado)
        End Get
    End Property
    ''' <summary>
    ''' True for the 13 events compared below, covering fuelling, cleaning, maintenance, base
    ''' arrival and crew reports. It shares no member with EhEventoDeMissao, so keep the two lists
    ''' apart when adding events.
    ''' </summary>
    Public Shared ReadOnly Property EhEventoForaDeMissao(ByVal Evento As SAPHPBO.Enumeradores.eEventos) As Boolean
        Get
            Return (Evento = Enumeradores.eEventos.Abastecimento) Or (Evento = Enumeradores.eEventos.AbastecimentoFim) Or (Evento = Enumeradores.eEventos.ChegadaNaBase) Or _
                   (Evento = Enumeradores.eEventos.Disponivel) Or (Evento = Enumeradores.eEventos.FimManutencao) Or (Evento = Enumeradores.eEventos.Higienizacao) Or _
                   (Evento = Enumeradores.eEventos.HigienizacaoFim) Or (Evento = Enumeradores.eEventos.InformarIntegrantes) Or (Evento = Enumeradores.eEventos.InformarIntegrantesErro) Or _
                   (Evento = Enumeradores.eEventos.Manutencao) Or (Evento = Enumeradores.eEventos.SolicitaAbastecimento) Or (Evento = Enumeradores.eEventos.SolicitaHigienizacao) Or _
                   (Evento = Enumeradores.eEventos.SolicitaManutencao)
        End Get
    End Property

    ''' <summary>
    ''' Eventos que podem disparar o envio do boletim ao hospital de destino: os eventos de missão.
    ''' </summary>
    Public Shared Function EventosEnvioBoletim() As List(Of SAPHPBO.Enumeradores.eEventos)
        ' Enum.GetValues returns every declared eEventos value ordered by its binary value, so the
        ' list follows that order. An event added to EhEventoDeMissao appears here with no other
        ' change.
        Return [Enum].GetValues(GetType(Enumeradores.eEventos)).Cast(Of Enumeradores.eEventos).Where(Function(e) EhEventoDeMissao(e)).ToList
    End Function

    ''' <summary>
    ''' Carrega a lista passada com os eventos existentes no SAPH Móvel.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        ' oList is late bound through Object, so it must expose an Items collection whose Clear
        ' and Add accept a SyleNia.ListItem. Clearing first lets the method be called again
        ' without duplicating rows.
        oList.Items.Clear()
        ' Each entry pairs the caption fetched by key from ML.Valor with a literal code, 1 to 31
        ' in sequence, not read from eEventos. The keys match those in Valor2Texto, except that
        ' eEventos_Reservado is used only here and eEventos_InformarIntegrantesErro appears only
        ' in the two converters.
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Deslocar"), 1))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Comunicado"), 2))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Deslocando"), 3))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_NoLocal"), 4))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Removendo"), 5))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_NoDestino"), 6))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Retornando"), 7))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Disponível"), 8))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Ocorrencia"), 9))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Higienizacao"), 10))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Manutencao"), 11))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Abastecimento"), 12))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Selecionado"), 13))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Cancelado"), 14))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_ChagadaNaBase"), 15))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_HigienizacaoFim"), 16))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_AbastecimentoFim"), 17))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Reservado"), 18))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_Ciente"), 19))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_PacienteFicaNoLocal"), 20))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_RemoverPaciente"), 21))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_SolicitaHigienizacao"), 22))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_SolicitaAbastecimento"), 23))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_SolicitaManutencao"), 24))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_FimManutencao"), 25))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_InformarIntegrantes"), 26))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_RetornandoOrigem"), 27))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_ChegadaOrigem"), 28))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_OcorrenciaEmFA"), 29))
        ' eEventos_EquipeInativa is the same key that Valor2Texto uses for SituacaoEquipeInativa.
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_EquipeInativa"), 30))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eEventos_RemoverPacienteTransporte"), 31))
    End Sub

    ''' <summary>
    ''' Returns the translated caption for an event. A value without its own Case falls to Case Else
    ''' and yields String.Empty rather than an exception, so an empty result means the event has no
    ''' caption.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As SAPHPBO.Enumeradores.eEventos) As String
        Select Case Valor
            Case Enumeradores.eEventos.Deslocar
                Return ML.Valor("eEventos_Deslocar")
            Case Enumeradores.eEventos.Comunicado
                Return ML.Valor("eEventos_Comunicado")
            Case Enumeradores.eEventos.Deslocando
                Return ML.Valor("eEventos_Deslocando")
            Case Enumeradores.eEventos.NoLocal
                Return ML.Valor("eEventos_NoLocal")
            Case Enumeradores.eEventos.Removendo
                Return ML.Valor("eEventos_Removendo")
            Case Enumeradores.eEventos.NoDestino
                Return ML.Valor("eEventos_NoDestino")
            Case Enumeradores.eEventos.Retornando
                Return ML.Valor("eEventos_Retornando")
            Case Enumeradores.eEventos.Disponivel
                Return ML.Valor("eEventos_Disponível")
            Case Enumeradores.eEventos.Ocorrencia
                Return ML.Valor("eEventos_Ocorrencia")
            Case Enumeradores.eEventos.Higienizacao
                Return ML.Valor("eEventos_Higienizacao")
            Case Enumeradores.eEventos.Manutencao
                Return ML.Valor("eEventos_Manutencao")
            Case Enumeradores.eEventos.Abastecimento
                Return ML.Valor("eEventos_Abastecimento")
            Case Enumeradores.eEventos.Selecionado
                Return ML.Valor("eEventos_Selecionado")
            Case Enumeradores.eEventos.Cancelado
                Return ML.Valor("eEventos_Cancelado")
            Case Enumeradores.eEventos.ChegadaNaBase
                ' The key eEventos_ChagadaNaBase is written exactly the same way in CarregaLista
                ' and Texto2Valor. Change it in all three places together or the lookups will stop
                ' matching.
                Return ML.Valor("eEventos_ChagadaNaBase")
            Case Enumeradores.eEventos.HigienizacaoFim
                Return ML.Valor("eEventos_HigienizacaoFim")
            Case Enumeradores.eEventos.AbastecimentoFim
                Return ML.Valor("eEventos_AbastecimentoFim")
            Case Enumeradores.eEventos.Ciente
                Return ML.Valor("eEventos_Ciente")
            Case Enumeradores.eEventos.PacienteFicaNoLocal
                Return ML.Valor("eEventos_PacienteFicaNoLocal")
            Case Enumeradores.eEventos.RemoverPaciente
                Return ML.Valor("eEventos_RemoverPaciente")
            Case Enumeradores.eEventos.SolicitaHigienizacao
                Return ML.Valor("eEventos_SolicitaHigienizacao")
            Case Enumeradores.eEventos.SolicitaAbastecimento
                Return ML.Valor("eEventos_SolicitaAbastecimento")
            Case Enumeradores.eEventos.SolicitaManutencao
                Return ML.Valor("eEventos_SolicitaManutencao")
            Case Enumeradores.eEventos.FimManutencao
                Return ML.Valor("eEventos_FimManutencao")
            Case Enumeradores.eEventos.InformarIntegrantes
                Return ML.Valor("eEventos_InformarIntegrantes")
            Case Enumeradores.eEventos.InformarIntegrantesErro
                Return ML.Valor("eEventos_InformarIntegrantesErro")
            Case Enumeradores.eEventos.RetornandoOrigem
                Return ML.Valor("eEventos_RetornandoOrigem")
            Case Enumeradores.eEventos.ChegadaOrigem
                Return ML.Valor("eEventos_ChegadaOrigem")
            Case Enumeradores.eEventos.OcorrenciaEmFA
                Return ML.Valor("eEventos_OcorrenciaEmFA")
            Case Enumeradores.eEventos.SituacaoEquipeInativa
                Return ML.Valor("eEventos_EquipeInativa")
            Case Enumeradores.eEventos.RemoverPacienteTransporte
                Return ML.Valor("eEventos_RemoverPacienteTransporte")
            Case Else
                Return String.Empty
        End Select
    End Function
    ''' <summary>
    ''' Reverses Valor2Texto. Each Case calls ML.Valor and compares the result with Valor in order,
    ''' stopping at the first match, so if two keys translate to the same text the earlier event
    ''' wins. Text comparison follows the Option Compare setting in effect. When nothing matches,
    ''' the function ends without a Return and yields the default eEventos value, numeric 0.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As SAPHPBO.Enumeradores.eEventos
        Select Case Valor
            Case ML.Valor("eEventos_Deslocar") : Return Enumeradores.eEventos.Deslocar
            Case ML.Valor("eEventos_Comunicado") : Return Enumeradores.eEventos.Comunicado
            Case ML.Valor("eEventos_Deslocando") : Return Enumeradores.eEventos.Deslocando
            Case ML.Valor("eEventos_NoLocal") : Return Enumeradores.eEventos.NoLocal
            Case ML.Valor("eEventos_Removendo") : Return Enumeradores.eEventos.Removendo
            Case ML.Valor("eEventos_NoDestino") : Return Enumeradores.eEventos.NoDestino
            Case ML.Valor("eEventos_Retornando") : Return Enumeradores.eEventos.Retornando
            Case ML.Valor("eEventos_Disponível") : Return Enumeradores.eEventos.Disponivel
            Case ML.Valor("eEventos_Ocorrencia") : Return Enumeradores.eEventos.Ocorrencia
            Case ML.Valor("eEventos_Higienizacao") : Return Enumeradores.eEventos.Higienizacao
            Case ML.Valor("eEventos_Manutencao") : Return Enumeradores.eEventos.Manutencao
            Case ML.Valor("eEventos_Abastecimento") : Return Enumeradores.eEventos.Abastecimento
            Case ML.Valor("eEventos_Selecionado") : Return Enumeradores.eEventos.Selecionado
            Case ML.Valor("eEventos_Cancelado") : Return Enumeradores.eEventos.Cancelado
            Case ML.Valor("eEventos_ChagadaNaBase") : Return Enumeradores.eEventos.ChegadaNaBase
            Case ML.Valor("eEventos_HigienizacaoFim") : Return Enumeradores.eEventos.HigienizacaoFim
            Case ML.Valor("eEventos_AbastecimentoFim") : Return Enumeradores.eEventos.AbastecimentoFim
            Case ML.Valor("eEventos_Ciente") : Return Enumeradores.eEventos.Ciente
            Case ML.Valor("eEventos_PacienteFicaNoLocal") : Return Enumeradores.eEventos.PacienteFicaNoLocal
            Case ML.Valor("eEventos_RemoverPaciente") : Return Enumeradores.eEventos.RemoverPaciente
            Case ML.Valor("eEventos_SolicitaHigienizacao") : Return Enumeradores.eEventos.SolicitaHigienizacao
            Case ML.Valor("eEventos_SolicitaAbastecimento") : Return Enumeradores.eEventos.SolicitaAbastecimento
            Case ML.Valor("eEventos_SolicitaManutencao") : Return Enumeradores.eEventos.SolicitaManutencao
            Case ML.Valor("eEventos_FimManutencao") : Return Enumeradores.eEventos.FimManutencao
            Case ML.Valor("eEventos_InformarIntegrantes") : Return Enumeradores.eEventos.InformarIntegrantes
            Case ML.Valor("eEventos_InformarIntegrantesErro") : Return Enumeradores.eEventos.InformarIntegrantesErro
            Case ML.Valor("eEventos_RetornandoOrigem") : Return Enumeradores.eEventos.RetornandoOrigem
            Case ML.Valor("eEventos_ChegadaOrigem") : Return Enumeradores.eEventos.ChegadaOrigem
            Case ML.Valor("eEventos_OcorrenciaEmFA") : Return Enumeradores.eEventos.OcorrenciaEmFA
            Case ML.Valor("eEventos_EquipeInativa") : Return Enumeradores.eEventos.SituacaoEquipeInativa
            Case ML.Valor("eEventos_RemoverPacienteTransporte") : Return SAPHPBO.Enumeradores.eEventos.RemoverPacienteTransporte
        End Select
    End Function

    ''' <summary>
    ''' True only for the 8 events compared below and False for any other value, including numbers
    ''' outside eEventos.
    ''' </summary>
    Public Shared Function NecessitaEnvioTrueMessage(ByVal Valor As SAPHPBO.Enumeradores.eEventos) As Boolean
        Return (Valor = Enumeradores.eEventos.Abastecimento) Or (Valor = Enumeradores.eEventos.Manutencao) Or _
               (Valor = Enumeradores.eEventos.Higienizacao) Or (Valor = Enumeradores.eEventos.Comunicado) Or (Valor = Enumeradores.eEventos.Cancelado) Or _
               (Valor = Enumeradores.eEventos.InformarIntegrantes) Or (Valor = Enumeradores.eEventos.RemoverPacienteTransporte) Or (Valor = Enumeradores.eEventos.InformarIntegrantesErro)
    End Function

    ''' <summary>
    ''' Chooses the rule that EscreveEquipesDescricaoEvento applies: Ocorrencia replaces the
    ''' description, and every other event, mission events included, clears it.
    ''' </summary>
    Private Shared Function DefineQueFazerEquipeDescricaoEvento(ByVal Valor As SAPHPBO.Enumeradores.eEventos) As eEquipesDescricaoEvento
        Select Case Valor
            Case Enumeradores.eEventos.Ocorrencia : Return eEquipesDescricaoEvento.Substituir
            Case Else : Return eEquipesDescricaoEvento.Apagar
        End Select
    End Function

    ''' <summary>
    ''' Builds the new description text under the rule chosen for Valor, with Horario formatted as
    ''' 24-hour HH:mm. For example, Horario 14:05 with Ocorrencia and ValorNovo "X" gives "14:05 X".
    ''' Deslocar gives an empty string whatever the other arguments are.
    ''' </summary>
    Public Shared Function EscreveEquipesDescricaoEvento(ByVal Horario As Date, ByVal Valor As SAPHPBO.Enumeradores.eEventos, Optional ByVal ValorNovo As String = "", Optional ByVal ValorAtual As String = "") As String
        Select Case DefineQueFazerEquipeDescricaoEvento(Valor)
            Case eEquipesDescricaoEvento.Substituir : Return String.Format("{0} {1}", Horario.ToString("HH:mm"), ValorNovo)
            Case eEquipesDescricaoEvento.Acrescentar
                ' Reading ValorAtual.Length needs a string that is not Nothing. With current text
                ' "09:10 A", time 14:05 and new value "B", the result is "09:10 A, 14:05 B". With
                ' empty current text, the new value is returned alone, without a time.
                If ValorAtual.Length > 0 Then
                    Return String.Format("{0}, {1} {2}", ValorAtual, Horario.ToString("HH:mm"), ValorNovo)
                Else
                    Return ValorNovo
                End If
            Case eEquipesDescricaoEvento.Apagar : Return String.Empty
            Case eEquipesDescricaoEvento.Ignorar : Return ValorAtual
            Case Else : Return ValorNovo
        End Select
    End Function

    ''' <summary>
    ''' Picks the text colour. When equipeAmbulatorial is True the result is Black for any event.
    ''' Otherwise Deslocar and Cancelado are red, the in-mission events are blue, the four available
    ''' or returning events are green, Selecionado is orange and everything else is black.
    ''' </summary>
    Public Shared Function Cor(ByVal evento As Enumeradores.eEventos, Optional ByVal modoSelecao As Boolean = False, Optional ByVal equipeAmbulatorial As Boolean = False) As Color
        If Not equipeAmbulatorial Then
            Select Case evento
                Case Enumeradores.eEventos.Deslocar, Enumeradores.eEventos.Cancelado
                    Return Color.Red
                Case Enumeradores.eEventos.Comunicado, Enumeradores.eEventos.Deslocando, Enumeradores.eEventos.NoLocal, Enumeradores.eEventos.Removendo _
                    , Enumeradores.eEventos.NoDestino, Enumeradores.eEventos.Ciente, Enumeradores.eEventos.RemoverPacienteTransporte
                    Return Color.Blue
                ' The same four events, Retornando, Disponivel, ChegadaNaBase and
                ' InformarIntegrantes, form the highlighted group in CorFundo and Estilo, so
                ' change the group in all three methods together.
                Case Enumeradores.eEventos.Retornando, Enumeradores.eEventos.Disponivel, Enumeradores.eEventos.ChegadaNaBase, Enumeradores.eEventos.InformarIntegrantes
                    Return Color.Green
                ' Listed explicitly even though Case Else returns the same Black.
                Case Enumeradores.eEventos.Ocorrencia, Enumeradores.eEventos.Higienizacao, Enumeradores.eEventos.Manutencao, Enumeradores.eEventos.Abastecimento
                    Return Color.Black
                Case Enumeradores.eEventos.Selecionado
                    Return Color.Orange
                Case Else : Return Color.Black
            End Select
        Else
            Return Color.Black
        End If
    End Function

    ''' <summary>
    ''' Only a non-ambulatorial team in selection mode gets a coloured background: light green, RGB
    ''' 220,255,220, for the four available or returning events. Every other combination returns
    ''' White.
    ''' </summary>
    Public Shared Function CorFundo(ByVal evento As Enumeradores.eEventos, Optional ByVal modoSelecao As Boolean = False, Optional ByVal equipeAmbulatorial As Boolean = False) As Color
        If Not equipeAmbulatorial Then
            If modoSelecao Then
                Select Case evento
                    Case Enumeradores.eEventos.Retornando, Enumeradores.eEventos.Disponivel, Enumeradores.eEventos.ChegadaNaBase, Enumeradores.eEventos.InformarIntegrantes : Return Color.FromArgb(220, 255, 220)
                    Case Else : Return Color.White
                End Select
            Else
                Return Color.White
            End If
        Else
            Return Color.White
        End If
    End Function

    ''' <summary>
    ''' Picks the font style. Ambulatorial teams always get Regular, and in selection mode only the
    ''' four available or returning events are Bold. Outside selection mode, Deslocar, the
    ''' in-mission events and Selecionado are Bold, Cancelado is Italic and the rest are Regular.
    ''' </summary>
    Public Shared Function Estilo(ByVal evento As Enumeradores.eEventos, Optional ByVal modoSelecao As Boolean = False, Optional ByVal equipeAmbulatorial As Boolean = False) As System.Drawing.FontStyle
        If Not equipeAmbulatorial Then
            If modoSelecao Then
                Select Case evento
                    ' Any other event in selection mode matches no Case and falls through to the
                    ' final Return, so it gets Regular.
                    Case Enumeradores.eEventos.Retornando, Enumeradores.eEventos.Disponivel, Enumeradores.eEventos.ChegadaNaBase, Enumeradores.eEventos.InformarIntegrantes : Return Drawing.FontStyle.Bold
                End Select
            Else
                Select Case evento
                    Case Enumeradores.eEventos.Deslocar : Return Drawing.FontStyle.Bold
                    Case Enumeradores.eEventos.Comunicado, Enumeradores.eEventos.Deslocando, Enumeradores.eEventos.NoLocal, Enumeradores.eEventos.Removendo _
                    , Enumeradores.eEventos.NoDestino, Enumeradores.eEventos.Ciente, Enumeradores.eEventos.RemoverPacienteTransporte
                        Return Drawing.FontStyle.Bold
                    Case Enumeradores.eEventos.Retornando, Enumeradores.eEventos.Disponivel, Enumeradores.eEventos.ChegadaNaBase, Enumeradores.eEventos.InformarIntegrantes
                        Return Drawing.FontStyle.Regular
                    Case Enumeradores.eEventos.Selecionado : Return Drawing.FontStyle.Bold
                    Case Enumeradores.eEventos.Cancelado : Return Drawing.FontStyle.Italic
                    Case Enumeradores.eEventos.Ocorrencia, Enumeradores.eEventos.Higienizacao, Enumeradores.eEventos.Manutencao, Enumeradores.eEventos.Abastecimento
                        Return Drawing.FontStyle.Regular
                End Select
            End If
        End If
        ' Shared fallback for ambulatorial teams and for any event no Case above returned for. In
        ' selection mode, for example, Retornando returns Bold earlier, while Ocorrencia ends here
        ' as Regular.
        Return Drawing.FontStyle.Regular
    End Function

End Class
