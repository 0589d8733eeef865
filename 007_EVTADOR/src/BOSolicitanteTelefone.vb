' Exposes one shared lookup that passes a phone number, optional transaction and target database
' to DBSolicitanteTelefone and returns its DataTable unchanged.
Imports SyleNia
Imports TeldeRex
Imports SAPHHBO
Public Class BOSolicitanteTelefone

Public Shared Function CarregaDTChamadaSolicitanteTelefone(ByVal Telefone As String, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable

Return DBSolicitanteTelefone.CarregaDTChamadaSolicitanteTelefone(Telefone, Trans, UseDB)

End Function

End Class
