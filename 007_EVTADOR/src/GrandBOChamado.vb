''' <summary>
''' Gathers one chamado with its patients, locations, decisions per patient, events per decision,
''' teams and, in the longer constructor, alert lists, filtering flat input lists into dictionaries
''' keyed by code. The constructors build these in a fixed order: patients, then decisions under
''' each patient, then events under each decision, then teams matched through the chamado's events,
''' then alerts chosen by event keys. The ChavesParaApagar properties all share one test. It holds
''' when the chamado is Encerrado and no event of it is referenced by a kept team. When it holds
''' they return every collected key; otherwise they return an empty list or Nothing.
''' </summary>
Public Class GrandBOChamado
    Private mChamado As BOChamado
    Private mPacientes As Dictionary(Of Integer, BOPaciente)
    Private mLocais As Dictionary(Of Integer, BOLocal)
    Private mDecisoes As Dictionary(Of Integer, Dictionary(Of Integer, BODecisao))
    Private mEventos As Dictionary(Of Integer, Dictionary(Of Integer, BOEvento))
    Private mEquipes As Dictionary(Of Integer, BOEquipe)
    Private mAlertas As dictionary(of integer, BOAlertaCerca)
    Private mAlertasComentarios As Dictionary(Of Integer, BOAlertaCercaComentario)
    Private mAlertasUsuarios As Dictionary(Of Integer, BOAlertaCercaUsuario)
    Public Sub New(chamado As BOChamado, pacientes As List(Of BOPaciente), locais As List(Of BOLocal), decisoes As List(Of BODecisao), eventos As List(Of BOEvento), equipes As List(Of BOEquipe))
        Me.mChamado = chamado
        ' Only patients whose CodChamado equals this chamado's are kept. ToDictionary throws on a
        ' repeated CodPaciente among them, as it does when a patient or the chamado has no code
        ' value.
        Me.mPacientes = (From l As BOPaciente In pacientes
                       Where l.CodChamado.HasValue AndAlso l.CodChamado.Value = chamado.CodChamado.Value
                       Select l).ToDictionary(Function(l As BOPaciente) l.CodPaciente.Value)
        Me.mLocais = (From l As BOLocal In locais
                     Where l.CodChamado.HasValue AndAlso l.CodChamado.Value = chamado.CodChamado.Value
                     Select l).ToDictionary(Function(l As BOLocal) l.CodLocal.Value)
        ' Every kept patient gets an entry, empty if it has no decisions, so DecisoesDoPaciente
        ' only fails for codes outside this chamado. Decisions are matched solely by CodPaciente,
        ' and its .Value is read without a HasValue guard.
        Me.mDecisoes = Me.mPacientes.ToDictionary(Function(l) l.Key, Function(l) (From ll As BODecisao In decisoes Where ll.CodPaciente.Value = l.Key Select ll).ToList.ToDictionary(Function(ll) ll.CodDecisao.Value))
        ' Flattens all per-patient decision pairs and gives each decision code its events. For
        ' example, decisions 5 and 6, with event 40 under decision 5 and events 41 and 42 under
        ' decision 6, yield {5:{40}, 6:{41,42}}.
        Me.mEventos = (From l In Me.mDecisoes.Values.ToList
                      From l2 In l
                      Select l2).ToDictionary(Function(l) l.Key, Function(l) (From ll As BOEvento In eventos Where ll.CodDecisao.HasValue AndAlso ll.CodDecisao.Value = l.Key Select ll).ToList.ToDictionary(Function(ll) ll.CodEvento.Value))

        ' EventosDoChamado reads mEventos, so this step must stay after it. A team is kept when it
        ' has a CodEvento and its CodEquipe matches the CodEquipe of some event of the chamado.
        Me.mEquipes = (From l In equipes
                      Where (l.CodEvento IsNot Nothing) AndAlso (EventosDoChamado.Values.ToList.Exists(Function(ll) ll.CodEquipe.Value = l.CodEquipe.Value))
                      Select l).ToDictionary(Function(l) l.CodEquipe.Value)
    End Sub
    ''' <summary>
    ''' Repeats the first constructor's steps, then adds the alert dictionaries, which depend on the
    ''' results built before them.
    ''' </summary>
    Public Sub New(chamado As BOChamado, pacientes As List(Of BOPaciente), locais As List(Of BOLocal), decisoes As List(Of BODecisao), eventos As List(Of BOEvento), equipes As List(Of BOEquipe), alertas As List(Of BOAlertaCerca), alertasComentarios As List(Of BOAlertaCercaComentario), alertasUsuarios As List(Of BOAlertaCercaUsuario))
        Me.mChamado = chamado
        Me.mPacientes = (From l As BOPaciente In pacientes
                       Where l.CodChamado.HasValue AndAlso l.CodChamado.Value = chamado.CodChamado.Value
                       Select l).ToDictionary(Function(l As BOPaciente) l.CodPaciente.Value)
        Me.mLocais = (From l As BOLocal In locais
                     Where l.CodChamado.HasValue AndAlso l.CodChamado.Value = chamado.CodChamado.Value
                     Select l).ToDictionary(Function(l As BOLocal) l.CodLocal.Value)
        Me.mDecisoes = Me.mPacientes.ToDictionary(Function(l) l.Key, Function(l) (From ll As BODecisao In decisoes Where ll.CodPaciente.Value = l.Key Select ll).ToList.ToDictionary(Function(ll) ll.CodDecisao.Value))
        Me.mEventos = (From l In Me.mDecisoes.Values.ToList
                      From l2 In l
                      Select l2).ToDictionary(Function(l) l.Key, Function(l) (From ll As BOEvento In eventos Where ll.CodDecisao.HasValue AndAlso ll.CodDecisao.Value = l.Key Select ll).ToList.ToDictionary(Function(ll) ll.CodEvento.Value))

        Me.mEquipes = (From l In equipes
                      Where (l.CodEvento IsNot Nothing) AndAlso (EventosDoChamado.Values.ToList.Exists(Function(ll) ll.CodEquipe.Value = l.CodEquipe.Value))
                      Select l).ToDictionary(Function(l) l.CodEquipe.Value)
        ' ChavesParaApagarEventos depends on mEquipes through CondicaoDeEncerramento, so this must
        ' follow the team step. When the chamado cannot be closed, that list is empty and no alert
        ' is kept.
        Me.mAlertas = (From l In alertas
                      Where ChavesParaApagarEventos.Contains(l.CodEvento.Value)
                      Select l).ToDictionary(Function(l) l.CodEquipe.Value)
        ' Comments and users are matched against the whole alertas argument, not only the kept
        ' alerts. Each is keyed by CodAc, so two entries with the same CodAc make ToDictionary
        ' throw.
        Me.mAlertasComentarios = (From l In alertasComentarios
                      Where (alertas.Exists(Function(ll) ll.CodAc = l.CodAc))
                      Select l).ToDictionary(Function(l) l.CodAc.Value)
        Me.mAlertasUsuarios = (From l In alertasUsuarios
                      Where (alertas.Exists(Function(ll) ll.CodAc = l.CodAc))
                      Select l).ToDictionary(Function(l) l.CodAc.Value)
    End Sub
    ''' <summary>
    ''' Throws KeyNotFoundException for a patient outside this chamado; a known patient without
    ''' decisions gives an empty dictionary.
    ''' </summary>
    Public Function DecisoesDoPaciente(ByVal codPaciente As Integer) As Dictionary(Of Integer, BODecisao)
        Return Me.mDecisoes(codPaciente)
    End Function
    ''' <summary>
    ''' An unknown decision code throws KeyNotFoundException; a decision with no events gives an
    ''' empty dictionary.
    ''' </summary>
    Public Function EventosDaDecisao(ByVal codDecisao As Integer) As Dictionary(Of Integer, BOEvento)
        Return Me.mEventos(codDecisao)
    End Function
    ''' <summary>
    ''' Builds a new merged dictionary on each call, so callers editing it leave mDecisoes
    ''' untouched, though the BODecisao objects are shared.
    ''' </summary>
    Public Function DecisoesDoChamado() As Dictionary(Of Integer, BODecisao)
        Return (From l In Me.mDecisoes.Values.ToList From l2 In l Select l2).ToDictionary(Function(l) l.Key, Function(l) l.Value)
    End Function
    ''' <summary>
    ''' Rebuilt on every call, so repeated use inside loops, as in the team filter, recomputes the
    ''' merge each time.
    ''' </summary>
    Public Function EventosDoChamado() As Dictionary(Of Integer, BOEvento)
        Return (From l In Me.mEventos.Values.ToList From l2 In l Select l2).ToDictionary(Function(l) l.Key, Function(l) l.Value)
    End Function
    Private ReadOnly Property Encerrado As Boolean
        Get
            ' The HasValue guard keeps a missing Situacao from counting as closed; only Encerrado
            ' does.
            Return Me.mChamado.Situacao.HasValue AndAlso Me.mChamado.Situacao = eSituacaoChamado.Encerrado
        End Get
    End Property
    Private ReadOnly Property TemEventoDeEquipe As Boolean
        Get
            ' For example, events 10 and 11 with a kept team whose CodEvento is 11 give True,
            ' which blocks all deletion.
            Return EventosDoChamado.Keys.ToList.Exists(Function(l) mEquipes.Values.ToList.Exists(Function(ll) ll.CodEvento.HasValue AndAlso ll.CodEvento.Value = l))
        End Get
    End Property
    Private ReadOnly Property CondicaoDeEncerramento As Boolean
        Get
            ' Uses And, not AndAlso, so TemEventoDeEquipe is evaluated even for an open chamado;
            ' the result is the same either way.
            Return Me.Encerrado And Not Me.TemEventoDeEquipe
        End Get
    End Property
    Public ReadOnly Property ChaveParaApagarChamado As Integer?
        Get
            ' Nothing tells the caller that the chamado must be kept.
            If Me.CondicaoDeEncerramento() Then
                Return Me.mChamado.CodChamado
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Key lists come back empty rather than Nothing when the condition fails, so callers can loop
    ''' over them without a check.
    ''' </summary>
    Public ReadOnly Property ChavesParaApagarPacientes As List(Of Integer)
        Get
            If Me.CondicaoDeEncerramento() Then
                Return mPacientes.Keys.ToList
            Else
                Return New List(Of Integer)
            End If
        End Get
    End Property
    Public ReadOnly Property ChavesParaApagarLocais As List(Of Integer)
        Get
            If Me.CondicaoDeEncerramento() Then
                Return mLocais.Keys.ToList
            Else
                Return New List(Of Integer)
            End If
        End Get
    End Property
    Public ReadOnly Property ChavesParaApagarDecisoes As List(Of Integer)
        Get
            If Me.CondicaoDeEncerramento() Then
                Return Me.DecisoesDoChamado.Keys.ToList
            Else
                Return New List(Of Integer)
            End If
        End Get
    End Property
    ''' <summary>
    ''' The longer constructor also uses this list to choose which alerts to keep.
    ''' </summary>
    Public ReadOnly Property ChavesParaApagarEventos As List(Of Integer)
        Get
            If Me.CondicaoDeEncerramento() Then
                Return Me.EventosDoChamado.Keys.ToList
            Else
                Return New List(Of Integer)
            End If
        End Get
    End Property
End Class
