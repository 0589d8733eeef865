''' <summary>
''' Marked Serializable, so every field type here must stay serializable. A new field of a
''' non-serializable type would make binary serialization of this filter fail.
''' </summary>
<Serializable()> Public Class FiltroHospital
    Public CodBairro As Integer?
    Public CodBairroI As Integer?
    Public CodBairroF As Integer?
    Public CodHospital As Integer?
    Public CodHospitalI As Integer?
    Public CodHospitalF As Integer?
    Public CodInfoHospital As Integer?
    Public CodInfoHospitalI As Integer?
    Public CodInfoHospitalF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public Contador As Integer?
    Public ContadorI As Integer?
    Public ContadorF As Integer?
    Public Endereco As String
    Public HoraFim As Date?
    Public HoraFimI As Date?
    Public HoraFimF As Date?
    Public HoraInicio As Date?
    Public HoraInicioI As Date?
    Public HoraInicioF As Date?
    Public Leitos As Integer?
    Public LeitosI As Integer?
    Public LeitosF As Integer?
    Public Nome As String
    Public Numeral As String
    Public Referencia As String
    Public Sigla As String
    Public Telefone As String
    Public TipoHospital As Integer?
    Public TipoHospitalI As Integer?
    Public TipoHospitalF As Integer?
    Public VagasEmergencia As Integer?
    Public VagasEmergenciaI As Integer?
    Public VagasEmergenciaF As Integer?
    Public Ativo As Boolean?
    Public Cnes As String
    Public CodCidade As Integer?
    Public CodEstado As Integer?
    Public CodPais As Integer?
    Public CodChamado As Integer?
    Public CodEspecialidade As Integer?
    Public CodSituacao As Integer?
    Public ExibirPreferencia As Boolean?
    Public CodRegiao As Integer?
    Public Timestamp As Integer?
    Public InfoGPS As Boolean?
    Public AssociadoTorvilia As Boolean?
    ''' <summary>
    ''' No initializer, so this stays Nothing until a caller assigns a list. Calling Add before that
    ''' throws NullReferenceException.
    ''' </summary>
    Public ListaCodHospital As List(Of Integer)
End Class
