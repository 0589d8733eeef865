''' <summary>
''' Serializable and ICloneable. Every field is either a Nullable value type or a String.
''' </summary>
<Serializable()>
Public Class FiltroIncidente
    Implements ICloneable

    Public Ativo As Boolean?
    Public CodIncidente As Integer?
    Public CodIncidenteI As Integer?
    Public CodIncidenteF As Integer?
    Public Nome As String

    ''' <summary>
    ''' Returns False for Nothing and stops at the first field Mudou reports. A field added to the
    ''' class is ignored here unless a check is also added.
    ''' </summary>
    Public Function EhIgual(Filtro As FiltroIncidente) As Boolean
        If Filtro Is Nothing Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.Ativo, Filtro.Ativo) Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.CodIncidente, Filtro.CodIncidente) Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.CodIncidenteI, Filtro.CodIncidenteI) Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.CodIncidenteF, Filtro.CodIncidenteF) Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.Nome, Filtro.Nome) Then
            EhIgual = False
            Exit Function
        End If
        EhIgual = True
    End Function

    ''' <summary>
    ''' MemberwiseClone is shallow. With only Nullable value fields and Strings, the copy shares
    ''' nothing that can be changed in place.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Clone = Me.MemberwiseClone()
    End Function
End Class
