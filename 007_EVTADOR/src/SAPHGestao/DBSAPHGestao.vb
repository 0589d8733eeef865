' Reports the module as installed when OBJECT_ID finds SAPH_GESTAO_FILAS_HISTORICO in the TEL
' database.
Option Explicit On

Imports System.Data.SqlClient

Namespace SAPHGestao
Public Class DBSAPHGestao

	Friend Shared Function TestaInstalacaoModuloSAPHGestao() As Boolean

		Return (DBControl.ExecuteScalarData("SELECT OBJECT_ID('SAPH_GESTAO_FILAS_HISTORICO')", eDatabases.TEL) IsNot System.DBNull.Value)

	End Function

End Class
End Namespace
