Namespace Enumeradores
''' <summary>
''' All values are negative. IntegracaoterceirizadasInicio and Fim bound a range running from -100
''' down to -199.
''' </summary>
Public Enum eUsuariosEspeciais As Integer
    SAPHAdmin = -1
    SAPHMovel = -2
    SOSDaldaren = -3
    SAPHUSAPI = -4
    SelecionadoCentral = -5

    IntegracaoterceirizadasInicio = -100
    IntegracaoterceirizadasFim = -199

End Enum
End Namespace
