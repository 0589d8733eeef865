''' <summary>
''' Numbers five exception-method kinds from 1 to 5, leaving 0 unnamed.
''' </summary>
Public Enum eMetodoDaException
    Manutencao = 1
    Exclusao = 2
    Consulta = 3
    ExecuteNonQuery = 4
    UtilizarLinkServer = 5
End Enum
