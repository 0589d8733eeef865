''' <summary>
''' Serializable marks the type for runtime serialization, and every field is a Nullable value or a
''' String. EhIgual passes each of the nine fields of this instance and of the argument to Mudou, in
''' declaration order, and returns True only when Mudou returns False for all nine pairs. Mudou must
''' therefore accept Boolean?, Integer? and String arguments. Clone returns the MemberwiseClone
''' result typed as Object, so callers must cast it back to FiltroIncidenteLocal before reading its
''' fields.
''' </summary>
<Serializable()>
Public Class FiltroIncidenteLocal
    Implements ICloneable

    Public Ativo As Boolean?
    Public CodIncidenteLocal As Integer?
    Public CodIncidenteLocalI As Integer?
    Public CodIncidenteLocalF As Integer?
    Public Nome As String
    Public TipoConduta As Integer?
    Public TipoCondutaI As Integer?
    Public TipoCondutaF As Integer?
    Public Timestamp As Integer?

    ''' <summary>
    ''' Returns False for Nothing and stops at the first field Mudou flags.
    ''' </summary>
    Public Function EhIgual(Filtro As FiltroIncidenteLocal) As Boolean
        If Filtro Is Nothing Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.Ativo, Filtro.Ativo) Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.CodIncidenteLocal, Filtro.CodIncidenteLocal) Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.CodIncidenteLocalI, Filtro.CodIncidenteLocalI) Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.CodIncidenteLocalF, Filtro.CodIncidenteLocalF) Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.Nome, Filtro.Nome) Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.TipoConduta, Filtro.TipoConduta) Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.TipoCondutaI, Filtro.TipoCondutaI) Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.TipoCondutaF, Filtro.TipoCondutaF) Then
            EhIgual = False
            Exit Function
        End If
        If Mudou(Me.Timestamp, Filtro.Timestamp) Then
            EhIgual = False
            Exit Function
        End If
        EhIgual = True
    End Function

    ''' <summary>
    ''' Shallow copy. All fields are Nullable values or Strings, so the clone shares nothing mutable
    ''' with the source.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Clone = Me.MemberwiseClone()
    End Function
End Class
