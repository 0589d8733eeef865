' Returns, as a DataTable ordered by call start time newest first, one row for each ANDAMENTOS
' entry with no COD_LIGACAO. The entry must belong to a call whose TELEFONE matches the given
' number and also appears in SOLICITANTES_TELEFONES. The query runs on the caller's transaction
' when one is passed. Otherwise it uses a connection to the chosen database, which it opens and
' releases itself.
Imports System.Data.SqlClient
Imports SAPHPBO.DBControl
Imports System.Text
Imports TeldeRex


Public Class DBSolicitanteTelefone

	Friend BOSolicitanteTelefone As Object

	Public Shared Function CarregaDTChamadaSolicitanteTelefone(ByVal Telefone As String, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
		Dim cn As SqlConnection = Nothing
		Dim sqlStr As StringBuilder
		Dim exp As ApplicationException = Nothing
		Dim dt As New DataTable


		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(UseDB)
			Catch emoo As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLIGACOESSingular")), emoo)
			End Try
		Else
			cn = Trans.Connection()
		End If

		Try
			Using cm As New SqlCommand
				sqlStr = New StringBuilder
				sqlStr.Append(" SELECT ")
				sqlStr.Append(" c.COD_CHAMADO, ")
				sqlStr.Append(" a.COD_ANDAMENTO, ")
				sqlStr.Append(" c.COD_SERVICO, ")
				sqlStr.Append(" c.HORA_INICIO ")
				sqlStr.Append(" FROM ANDAMENTOS a ")
				sqlStr.Append(" INNER JOIN CHAMADOS c ON c.COD_CHAMADO = a.COD_CHAMADO ")
				' The inner join keeps only numbers present in SOLICITANTES_TELEFONES, and each
				' number there is matched once however many requesters share it.
				sqlStr.Append(" INNER JOIN (SELECT DISTINCT TELEFONE FROM SOLICITANTES_TELEFONES) s ON s.TELEFONE = c.TELEFONE ")

                sqlStr.Append(" WHERE c.TELEFONE = @TELEFONE AND a.COD_LIGACAO IS NULL ")
                ' A Nothing number is sent as an empty string, so the parameter always carries a
                ' value.
                cm.Parameters.AddWithValue("@TELEFONE", If(Telefone, String.Empty))

                sqlStr.Append(" ORDER BY HORA_INICIO DESC ")

                cm.CommandText = sqlStr.ToString
				cm.Connection = cn
				If Not Trans Is Nothing Then cm.Transaction = Trans
				dt = New DataTable
				Dim da As New SqlDataAdapter(cm)
				da.Fill(dt)
				da.Dispose()
			End Using

		Catch exp1 As Exception
			' Query errors are held so the owned connection is released before the wrapped
			' exception is thrown; on failure the caller gets the exception, not a table.
			exp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabTELEFONESSingular")), exp1)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If

		If Not exp Is Nothing Then
			Throw exp
		End If

		Return dt

	End Function


End Class
