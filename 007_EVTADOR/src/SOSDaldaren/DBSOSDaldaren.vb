' Reports the module as installed unless OBJECT_ID returns DBNull for the table
' SOS_FAVORITOS_CIDADES in the Producao database.
Imports SyleNia

Namespace SOSDaldaren
	Public Class DBSOSDaldaren
		Friend Shared Function TestaInstalacaoModuloSOSDaldaren() As Boolean
			Dim vlRet As Boolean = True
			Dim vlCMD As String = "SELECT OBJECT_ID('SOS_FAVORITOS_CIDADES')"
			Dim vlObjId = DBControl.ExecuteScalarData(vlCMD, eDatabases.Producao)
			If vlObjId Is DBNull.Value Then
				vlRet = False
			End If
			Return vlRet
		End Function
	End Class
End Namespace
