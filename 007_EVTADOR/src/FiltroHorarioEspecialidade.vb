Public Class FiltroHorarioEspecialidade
    Public CodHorarioEspec As Integer?
    Public CodHorarioEspecI As Integer?
    Public CodHorarioEspecF As Integer?
    Public CodHospEspecialidade As Integer?
    Public CodHospEspecialidadeI As Integer?
    Public CodHospEspecialidadeF As Integer?
    Public DiaSemana As Integer?
    Public DiaSemanaI As Integer?
    Public DiaSemanaF As Integer?
    ''' <summary>
    ''' HoraFim and HoraInicio are Date?, so a date part always travels with the time of day.
    ''' </summary>
    Public HoraFim As Date?
    Public HoraFimI As Date?
    Public HoraFimF As Date?
    Public HoraInicio As Date?
    Public HoraInicioI As Date?
    Public HoraInicioF As Date?
End Class
