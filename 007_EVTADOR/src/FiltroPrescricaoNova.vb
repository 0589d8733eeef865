Public Class FiltroPrescricaoNova

    Public CodPrescricaoNova As Nullable(Of Integer)
    Public CodPrescricaoNovaI As Nullable(Of Integer)
    Public CodPrescricaoNovaF As Nullable(Of Integer)

    Public CodChamado As Nullable(Of Integer)
    Public CodChamadoI As Nullable(Of Integer)
    Public CodChamadoF As Nullable(Of Integer)

    Public CodPaciente As Nullable(Of Integer)
    Public CodPacienteI As Nullable(Of Integer)
    Public CodPacienteF As Nullable(Of Integer)

    Public Timestamp As Nullable(Of Integer)

End Class
