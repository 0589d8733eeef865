''' <summary>
''' Holds private BOEquipe and GrandBOChamado references; no members here set or read them.
''' </summary>
Public Class GrandBOEquipe
    Private Equipes As BOEquipe
    Private GChamado As GrandBOChamado
End Class
