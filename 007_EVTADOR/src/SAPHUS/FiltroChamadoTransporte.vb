' Carries optional search criteria for transport calls; each property is a String or a Nullable,
' so any criterion can be left unset.
Imports Microsoft.VisualBasic
Imports SAPHPBO.TipoSituacaoAndamento
Imports EVTADOR.SOSGestao
Namespace SAPHUS
Public Class FiltroChamadoTransporte

    Public Property CnesDestino As String
    Public Property CnesOrigem As String
    Public Property CodChamado As Nullable(Of Integer)
    Public Property DatahoraF As Nullable(Of Date)
    Public Property DatahoraI As Nullable(Of Date)
    Public Property Gravidade As Nullable(Of eGravidades)
    Public Property HoraInicioF As Nullable(Of Date)
    Public Property HoraInicioI As Nullable(Of Date)
    Public Property IdESPortaEntradaDestino As Nullable(Of Guid)
    Public Property IdESPortaEntradaOrigem As Nullable(Of Guid)
    Public Property NomePaciente As String
    Public Property Situacao As Nullable(Of eSituacaoChamado)
    Public Property MunicipioDestino As Nullable(Of Integer)
End Class
End Namespace
