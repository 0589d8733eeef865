''' <summary>
''' Serializable filter with a field-by-field equality check and a copy method, so two instances can
''' be compared and one can be duplicated into a separate object.
''' </summary>
<Serializable()>
Public Class FiltroTipoTransporte
  Implements ICloneable
  Public Ativo As Boolean?
  Public CodTptran As Integer?
  Public CodTptranI As Integer?
  Public CodTptranF As Integer?
  Public Nome As String

  ''' <summary>
  ''' Returns False for Nothing, or as soon as Mudou returns True for any of the five field pairs,
  ''' and returns True only when all five pairs pass.
  ''' </summary>
  Public Function EhIgual(ByVal Filtro As FiltroTipoTransporte) As Boolean
    If Filtro Is Nothing Then Return False
    If Mudou(Me.Ativo, Filtro.Ativo) Then Return False
    If Mudou(Me.CodTptran, Filtro.CodTptran) Then Return False
    If Mudou(Me.CodTptranI, Filtro.CodTptranI) Then Return False
    If Mudou(Me.CodTptranF, Filtro.CodTptranF) Then Return False
    If Mudou(Me.Nome, Filtro.Nome) Then Return False
    Return True
  End Function

  ''' <summary>
  ''' MemberwiseClone makes a shallow copy, but every field is a nullable value or an immutable
  ''' String, so the copy shares nothing that can change.
  ''' </summary>
  Public Function Clone() As Object Implements System.ICloneable.Clone
    Return Me.MemberwiseClone()
  End Function
End Class
