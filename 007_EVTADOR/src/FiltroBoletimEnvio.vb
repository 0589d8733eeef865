''' <summary>
''' Holds optional criteria as public fields with no logic of its own. Every field is Nullable or a
''' reference type, so an unset field stays Nothing.
''' </summary>
Public Class FiltroBoletimEnvio
    Public CodBoletimEnvio As Nullable(Of Integer)
    Public CodBoletimEnvioI As Nullable(Of Integer)
    Public CodBoletimEnvioF As Nullable(Of Integer)

    Public CodEvento As Nullable(Of Integer)
    Public CodHospital As Nullable(Of Integer)
    Public CodPaciente As Nullable(Of Integer)
    Public EmailDestino As String

    Public Erros As Nullable(Of Integer)
    Public ErrosI As Nullable(Of Integer)
    Public ErrosF As Nullable(Of Integer)

    Public Horario As Nullable(Of Date)
    Public HorarioI As Nullable(Of Date)
    Public HorarioF As Nullable(Of Date)

    Public HorarioRegistro As Nullable(Of Date)
    Public HorarioRegistroI As Nullable(Of Date)
    Public HorarioRegistroF As Nullable(Of Date)

    Public Situacao As Nullable(Of Integer)
    ''' <summary>
    ''' Sits beside the single Situacao value and starts as Nothing, not as an empty list.
    ''' </summary>
    Public ListaSituacao As List(Of Integer)

End Class
