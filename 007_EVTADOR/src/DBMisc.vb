' Reads the current date and time from the database server, so callers use the server clock
' instead of the local one.
Imports TeldeRex
Imports System.Data.SqlClient

Public Class DBMisc
	''' <summary>
	''' With Trans, it uses that connection and leaves it to the caller. Otherwise it connects to
	''' oDataBase, or to Producao when none is given, and releases the connection at the end. Errors
	''' get a message from ML and are thrown after release.
	''' </summary>
	Public Shared Function DataHoraAtual(Optional ByVal Trans As SqlTransaction = Nothing, Optional ByVal oDataBase As Nullable(Of eDatabases) = Nothing) As DateTime
		Dim oConn As SqlConnection = Nothing
		Dim exApp As ApplicationException = Nothing
		Dim dt As DateTime
		If Trans Is Nothing Then
			Try
				Dim Database As eDatabases = eDatabases.Producao
				If oDataBase.HasValue() Then
					Database = oDataBase
				End If
				oConn = DBControl.GetDBConnection(Database)
			Catch ex As Exception
				Throw New ApplicationException(String.Format("DataHoraAtual: {0}", ML.Valor("WErroConexaoBD")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If
		Try
			Using oCmd As New SqlCommand("SELECT GETDATE()", oConn)
				If Trans IsNot Nothing Then
					oCmd.Transaction = Trans
				End If
				dt = CType(oCmd.ExecuteScalar, DateTime)
			End Using
		Catch ex As Exception
			exApp = New ApplicationException(ML.Valor("DBMisc001"), ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
		If Not (exApp Is Nothing) Then Throw exApp
		Return dt
	End Function
End Class
