''' <summary>
''' Optional criteria for selecting tipo-socorro records: nullable codes in base/I/F triples, a
''' description, nullable flags, a timestamp and a code list, marked serializable. EhIgual compares
''' two filters field by field and list by content. Clone gives a copy whose list is separate from
''' this one's. Together they let a stored copy be checked later against this filter's current
''' state.
''' </summary>
<Serializable()>
Public Class FiltroTipoSocorro
  Implements ICloneable
  Public CodPai As Integer?
  Public CodPaiI As Integer?
  Public CodPaiF As Integer?
  Public CodTs As Integer?
  Public CodTsI As Integer?
  Public CodTsF As Integer?
  Public Descricao As String
  Public SelecionarRegLocal As Boolean?
  Public SelecionarRegTelefone As Boolean?
  Public VisualizarRegLocal As Boolean?
  Public VisualizarRegTelefone As Boolean?
  Public CodEspecialidade As Integer?
  Public CodPaiNull As Boolean?
  Public bInserirVazioNoCombo As Boolean?
  Public Timestamp As Integer?
  Public ListaCodTs As List(Of Integer)


  ''' <summary>
  ''' Equal only when every field matches.
  ''' </summary>
  Public Function EhIgual(ByVal Filtro As FiltroTipoSocorro) As Boolean
    ' A Nothing argument yields False rather than an exception.
    If Filtro Is Nothing Then Return False
    ' The checks run in field order and stop at the first field Mudou flags. Timestamp is among
    ' them, so two filters that differ only in it are unequal.
    If Mudou(Me.CodPai, Filtro.CodPai) Then Return False
    If Mudou(Me.CodPaiI, Filtro.CodPaiI) Then Return False
    If Mudou(Me.CodPaiF, Filtro.CodPaiF) Then Return False
    If Mudou(Me.CodTs, Filtro.CodTs) Then Return False
    If Mudou(Me.CodTsI, Filtro.CodTsI) Then Return False
    If Mudou(Me.CodTsF, Filtro.CodTsF) Then Return False
    If Mudou(Me.Descricao, Filtro.Descricao) Then Return False
    If Mudou(Me.SelecionarRegLocal, Filtro.SelecionarRegLocal) Then Return False
    If Mudou(Me.SelecionarRegTelefone, Filtro.SelecionarRegTelefone) Then Return False
    If Mudou(Me.VisualizarRegLocal, Filtro.VisualizarRegLocal) Then Return False
    If Mudou(Me.VisualizarRegTelefone, Filtro.VisualizarRegTelefone) Then Return False
    If Mudou(Me.CodEspecialidade, Filtro.CodEspecialidade) Then Return False
    If Mudou(Me.CodPaiNull, Filtro.CodPaiNull) Then Return False
    If Mudou(Me.bInserirVazioNoCombo, Filtro.bInserirVazioNoCombo) Then Return False
    If Mudou(Me.Timestamp, Filtro.Timestamp) Then Return False
    ' A Nothing list differs from an empty list.
    If (Me.ListaCodTs Is Nothing) <> (Filtro.ListaCodTs Is Nothing) Then Return False
    ' This is reached only when both lists are Nothing or both are set. When both are Nothing, the
    ' content check is skipped and the result is True.
    If Not Me.ListaCodTs Is Nothing AndAlso Not Filtro.ListaCodTs Is Nothing Then
      ' Order is ignored: the check is same count plus containment. With duplicates, {1,1,2} and
      ' {1,2,2} also count as equal.
      If Me.ListaCodTs.Count <> Filtro.ListaCodTs.Count Then Return False
      ' For example, {3,5} against {5,3} passes: the counts are 2 and 2 and each element is found.
      ' {3,5} against {3,4} fails because 5 is missing. Contains scans the list, so the cost grows
      ' with the product of the two counts.
      If (From x As Integer In Me.ListaCodTs Where Not Filtro.ListaCodTs.Contains(x)).Any Then Return False
    End If
    Return True
  End Function

  Public Function Clone() As Object Implements System.ICloneable.Clone
    ' The copy takes the values of the nullable fields and the same string references. Strings
    ' can't be changed in place, so sharing them can't leak edits.
    Dim copia As FiltroTipoSocorro = DirectCast(Me.MemberwiseClone(), FiltroTipoSocorro)
    ' MemberwiseClone shares the list. Copying it keeps edits to the clone's list from reaching
    ' this filter.
    If Me.ListaCodTs IsNot Nothing Then copia.ListaCodTs = New List(Of Integer)(Me.ListaCodTs)
    ' The result is typed Object as ICloneable requires, so callers must cast it back to
    ' FiltroTipoSocorro.
    Return copia
  End Function

End Class
