''' <summary>
''' Carries an optional error and an optional CodChamadoExt; both may be empty, so callers check
''' each.
''' </summary>
Public Class BOTerceirizadaRespostaCriaChamado

    Public Property Erro As BOTerceirizadaErro
    Public Property CodChamadoExt As Integer?

End Class
