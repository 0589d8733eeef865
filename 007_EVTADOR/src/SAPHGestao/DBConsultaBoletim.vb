' Counts and pages call-and-patient rows from the data warehouse, joining calls, patients and
' origin locations under one set of filter conditions. MontaStringFiltros turns the filter object
' into a WHERE clause and AdicionaParametrosFiltros supplies the matching @ parameters, so each
' query must call both with the same filter. ConsultaQuantidade gives the total for the list,
' while CarregaArrayPaginado returns one page, choosing OFFSET/FETCH or ROW_NUMBER SQL from the
' server's major version. The count and the page queries use the same joins and filters, so the
' total agrees with the pages.
Imports System.Text
Imports System.Data.SqlClient

Namespace SAPHGestao
Public Class DBConsultaBoletim

#Region "Métodos Públicos"

	''' <summary>
	''' Monta a string do SQL com as cláusulas do WHERE em todas as consultas no SAPHGestao.
	''' </summary>
	''' <param name="Filtro">Classe com os valores dos filtros aplicados.</param>
	''' <returns>String do SQL com os filtros aplicados.</returns>
	Protected Shared Function MontaStringFiltros(Filtro As FiltroConsultaBoletim) As String

		' A null filter yields no clause, so the queries return every joined row;
		' AdicionaParametrosFiltros likewise adds nothing for a null filter.
		If Filtro Is Nothing Then
			Return String.Empty
		End If

		' Tracks whether WHERE has been written: the first active condition opens the clause and
		' each later one is joined with AND.
		Dim bTemFiltro As Boolean = False
		Dim sbWhere As New StringBuilder

		' When only closed calls are wanted, C.SITUACAO is compared with a fixed status value
		' written into the SQL text.
		If Filtro.ApenasEncerrados Then
			If Not bTemFiltro Then
				sbWhere.Append(" WHERE ")
				bTemFiltro = True
			Else
				sbWhere.Append(" AND ")
			End If

			sbWhere.AppendFormat("	C.SITUACAO = {0} ", (5).ToString())
		End If

		' A city matches calls whose origin location lies in any neighbourhood of that city; when
		' a city is given, both region filters below are skipped.
		If Filtro.CodCidade.HasValue Then
			If Not bTemFiltro Then
				sbWhere.Append(" WHERE ")
				bTemFiltro = True
			Else
				sbWhere.Append(" AND ")
			End If

			sbWhere.Append("	L.COD_BAIRRO IN (SELECT COD_BAIRRO FROM BAIRROS WHERE COD_CIDADE = @CodCidade) ")
		End If

		' A call code selects one call, so the month and patient-name filters in the Else branch
		' are not applied together with it.
		If Filtro.CodChamado.HasValue Then
			If Not bTemFiltro Then
				sbWhere.Append(" WHERE ")
				bTemFiltro = True
			Else
				sbWhere.Append(" AND ")
			End If

			sbWhere.Append("	C.COD_CHAMADO = @CodChamado ")

			' The AND is written directly because the call-code condition has already opened the
			' clause; the codes are joined as text, so a list of 3 and 7 gives IN ( 3,7 ).
			If Not Filtro.CodCidade.HasValue AndAlso Filtro.ListaCodRegioes IsNot Nothing AndAlso Filtro.ListaCodRegioes.Count > 0 Then
				sbWhere.Append(" AND ")

				Dim listaRegioes As New List(Of String)
				Filtro.ListaCodRegioes.ForEach(
					Sub(x As Integer)
						listaRegioes.Add(x.ToString())
					End Sub
				)
				sbWhere.AppendFormat("	L.COD_BAIRRO IN (SELECT COD_BAIRRO FROM REGIOES_LOCAIS WHERE COD_REGIAO IN ( {0} )) ", String.Join(",", listaRegioes.ToArray))
			End If
		Else
			' Without a call code, a single region is used only when no city was given.
			If Not Filtro.CodCidade.HasValue AndAlso Filtro.CodRegiao.HasValue Then
				If Not bTemFiltro Then
					sbWhere.Append(" WHERE ")
					bTemFiltro = True
				Else
					sbWhere.Append(" AND ")
				End If

				sbWhere.Append("	L.COD_BAIRRO IN (SELECT COD_BAIRRO FROM REGIOES_LOCAIS WHERE COD_REGIAO = @CodRegiao) ")
			End If

			If Filtro.Mes.HasValue Then
				If Not bTemFiltro Then
					sbWhere.Append(" WHERE ")
					bTemFiltro = True
				Else
					sbWhere.Append(" AND ")
				End If

				' Any day of a month gives a range from that month's first day to the next month's
				' first day; for December, AddMonths rolls the end into January of the following
				' year, so the formatted year changes too.
				Dim dtInicoMes As New DateTime(Filtro.Mes.Value.Year, Filtro.Mes.Value.Month, 1)
				Dim dtFimMes As DateTime = dtInicoMes.AddMonths(1)
				' The upper end is excluded, so a call starting exactly at midnight on the next
				' month's first day belongs only to that next month.
				sbWhere.AppendFormat("	C.HORA_INICIO >= '{0:0000}-{1:00}-01T00:00:00' AND C.HORA_INICIO < '{2:0000}-{3:00}-01T00:00:00' ", dtInicoMes.Year, dtInicoMes.Month, dtFimMes.Year, dtFimMes.Month)
			End If

			If Not String.IsNullOrWhiteSpace(Filtro.NomePaciente) Then
				If Not bTemFiltro Then
					sbWhere.Append(" WHERE ")
					bTemFiltro = True
				Else
					sbWhere.Append(" AND ")
				End If

				sbWhere.Append("	P.NOME LIKE @NomePaciente ")
			End If
		End If

		Return sbWhere.ToString

	End Function

	''' <summary>
	''' Adiciona os parametros dos filtros aplicados ao SqlCommand combinado com os parametros passados.
	''' </summary>
	Protected Shared Sub AdicionaParametrosFiltros(filtro As FiltroConsultaBoletim, cmd As SqlCommand)

		' Each parameter is added under a condition that holds whenever MontaStringFiltros emits
		' its name, so every name in the SQL gets a value.
		If filtro IsNot Nothing Then

			If filtro.CodChamado.HasValue Then
				cmd.Parameters.AddWithValue("@CodChamado", filtro.CodChamado.Value)
			End If

			If filtro.CodCidade.HasValue Then
				cmd.Parameters.AddWithValue("@CodCidade", filtro.CodCidade.Value)
			End If

			If filtro.CodRegiao.HasValue Then
				cmd.Parameters.AddWithValue("@CodRegiao", filtro.CodRegiao.Value)
			End If

			If Not String.IsNullOrWhiteSpace(filtro.NomePaciente) Then
				' Spaces become wildcards and the name is wrapped in %, so "Ana Lima" becomes
				' "%Ana%Lima%" and matches names with Ana followed later by Lima; two adjacent
				' spaces would give %%, which the last Replace collapses.
				cmd.Parameters.AddWithValue("@NomePaciente", String.Format("%{0}%", filtro.NomePaciente.Replace(" ", "%")).Replace("%%", "%"))
			End If

		End If

	End Sub

	''' <summary>
	''' Retorna a quantidade de boletins apresentados na lista ou relatório
	''' </summary>
	''' <param name="filtro">Filtros a serem aplicados.</param>
	Friend Shared Function ConsultaQuantidade(filtro As FiltroConsultaBoletim) As Integer

		' Any exception is wrapped and raised, so a failed query is not reported as 0.
		Dim iqtd As Integer
		Dim cn As SqlConnection = Nothing
		Try

			cn = DBControl.GetDBConnection(eDatabases.DataWarehouse)

			Using cmd As New SqlCommand

				cmd.Connection = cn

				Dim sbSQL As New System.Text.StringBuilder
				sbSQL.AppendLine("SELECT COUNT(*) ")
				sbSQL.AppendLine("FROM	CHAMADOS C ")
				sbSQL.AppendLine("		INNER JOIN PACIENTES P	ON C.COD_CHAMADO = P.COD_CHAMADO ")
				sbSQL.AppendLine("		INNER JOIN LOCAIS L	ON C.COD_ORIGEM = L.COD_LOCAL ")
				' Same joins and filters as the paged queries, so this count is the total across
				' all pages.
				sbSQL.Append(MontaStringFiltros(filtro))

				AdicionaParametrosFiltros(filtro, cmd)

				cmd.CommandText = sbSQL.ToString
				cmd.CommandTimeout = 300

				' COUNT(*) returns one row even when nothing matches, so the result is 0 rather
				' than null in that case.
				iqtd = CInt(cmd.ExecuteScalar)

			End Using

		Catch ex As Exception
			Throw New ApplicationException("Erro durante a consulta da quantidade de boletins.", ex)
		Finally
			DBControl.ReleaseDBConnection(cn)
		End Try

		Return iqtd

	End Function

	''' <summary>
	''' Retorna um conjunto de BOConsultaBoletim por página
	''' </summary>
	Friend Shared Function CarregaArrayPaginado(filtro As FiltroConsultaBoletim, registroInicial As Integer, registroFinal As Integer) As BOConsultaBoletim()

		Dim cn As SqlConnection = Nothing
		' The error is held rather than thrown at once, so the connection is released below before
		' the exception leaves the method.
		Dim error_to_throw As ApplicationException = Nothing
		Dim oBoletins As New List(Of BOConsultaBoletim)
		Dim dr As SqlDataReader = Nothing
		Try

			cn = DBControl.GetDBConnection(eDatabases.DataWarehouse)

			Using cmd As New SqlCommand

				cmd.Connection = cn

				'VERIFICA A VERSÃO DO SQL SERVER PARA VER SE USA A PAGINAÇÃO NATIVA, QUE É MUITO MAIS PERFORMÁTICA QUE A ROW_NUMBER()
				cmd.CommandText = "SELECT SERVERPROPERTY('ProductVersion')"
				' ProductVersion text starts with the major version, read here as the digits
				' before the first dot.
				Dim s As String = CStr(cmd.ExecuteScalar)
				Dim versao As Integer = CInt(s.Substring(0, s.IndexOf(".")))
				' OFFSET/FETCH takes zero-based positions, so both 1-based bounds are reduced by
				' one; the ROW_NUMBER form keeps them 1-based. Rows 21 to 40 become offset 20
				' fetch 20 in the first case and linha between 21 and 40 in the second.
				If versao >= 11 Then
					cmd.CommandText = CStr(SqlCarregaArrayPaginado(filtro, registroInicial - 1, registroFinal - 1))
				Else
					cmd.CommandText = CStr(SqlCarregaArrayPaginadoAntigo(filtro, registroInicial, registroFinal))
				End If

				AdicionaParametrosFiltros(filtro, cmd)
				cmd.CommandTimeout = 300
				dr = cmd.ExecuteReader
				Do While dr.Read
					oBoletins.Add(DR2Obj(dr))
				Loop
				dr.Close()
				dr = Nothing
			End Using

		Catch ex As Exception

			' The reader is closed in its own Try so a failure there does not replace the original
			' exception.
			Try
				If dr IsNot Nothing Then
					dr.Close()
					dr = Nothing
				End If
			Catch

			End Try

			error_to_throw = New ApplicationException("Erro durante a carga do array de boletins.", ex)
		End Try

		DBControl.ReleaseDBConnection(cn)

		If error_to_throw IsNot Nothing Then
			Throw error_to_throw
		End If

		Return oBoletins.ToArray()

	End Function

	''' <summary>
	''' A null COD_CHAMADO or COD_PACIENTE leaves that property at its default, while a null NOME
	''' becomes an empty string.
	''' </summary>
	Private Shared Function DR2Obj(dr As SqlDataReader) As BOConsultaBoletim
		Dim o As New BOConsultaBoletim()

		If dr("COD_CHAMADO") IsNot DBNull.Value Then
			o.CodChamado = CInt(dr("COD_CHAMADO"))
		End If

		If dr("COD_PACIENTE") IsNot DBNull.Value Then
			o.CodPaciente = CInt(dr("COD_PACIENTE"))
		End If

		If dr("NOME") IsNot DBNull.Value Then
			o.NomePaciente = CStr(dr("NOME"))
		Else
			o.NomePaciente = String.Empty
		End If

		Return o
	End Function

#End Region

#Region "Métodos Privados"

	''' <summary>
	''' Retorna a consulta paginada de boletins usando a paginação nativa (OFFSET/FETCH).
	''' </summary>
	''' <param name="filtro">Classe com os valores dos filtros aplicados.</param>
	''' <returns>SQL com os filtros aplicados.</returns>
	Private Shared Function SqlCarregaArrayPaginado(filtro As FiltroConsultaBoletim, registroInicial As Integer, registroFinal As Integer)

		' Takes zero-based positions: the first is the offset and the fetch count is the inclusive
		' span, so 20 and 39 give offset 20, fetch next 20.
		Dim sbConsulta As New System.Text.StringBuilder

		sbConsulta.Append("WITH RS1 AS ( ")
		sbConsulta.Append("SELECT C.COD_CHAMADO, P.COD_PACIENTE, P.NOME ")
		sbConsulta.Append("FROM	CHAMADOS C ")
		sbConsulta.Append("		INNER JOIN PACIENTES P	ON C.COD_CHAMADO = P.COD_CHAMADO ")
		sbConsulta.Append("		INNER JOIN LOCAIS L	ON C.COD_ORIGEM = L.COD_LOCAL ")
		sbConsulta.Append(MontaStringFiltros(filtro))
		sbConsulta.Append(") ")
		sbConsulta.Append("select COD_CHAMADO, COD_PACIENTE, NOME from rs1 ")
		' Ties between equal names are broken by call code, the same order the ROW_NUMBER form
		' uses.
		sbConsulta.Append("order by nome, cod_chamado ")
		sbConsulta.AppendFormat("offset {0} rows ", registroInicial.ToString())
		sbConsulta.AppendFormat("fetch next {0} rows only", (registroFinal - registroInicial + 1))

		Return sbConsulta.ToString

	End Function
	''' <summary>
	''' Takes 1-based inclusive positions, numbered by ROW_NUMBER in the same order as the OFFSET
	''' form so both return the same page.
	''' </summary>
	Private Shared Function SqlCarregaArrayPaginadoAntigo(filtro As FiltroConsultaBoletim, registroInicial As Integer, registroFinal As Integer)

		Dim sbConsulta As New System.Text.StringBuilder

		sbConsulta.Append("WITH RS1 AS ( ")
		sbConsulta.Append("SELECT C.COD_CHAMADO, P.COD_PACIENTE, P.NOME ")
		sbConsulta.Append("FROM	CHAMADOS C ")
		sbConsulta.Append("		INNER JOIN PACIENTES P	ON C.COD_CHAMADO = P.COD_CHAMADO ")
		sbConsulta.Append("		INNER JOIN LOCAIS L	ON C.COD_ORIGEM = L.COD_LOCAL ")
		sbConsulta.Append(MontaStringFiltros(filtro))
		sbConsulta.Append("), rs2 as ( ")
		sbConsulta.Append("	select row_number() over(order by nome, cod_chamado) linha, cod_chamado, cod_paciente, nome ")
		sbConsulta.Append("	from rs1) ")
		sbConsulta.Append("select COD_CHAMADO, COD_PACIENTE, NOME from rs2 ")
		' BETWEEN includes both ends, so 21 and 40 return 20 rows.
		sbConsulta.AppendFormat("where linha between {0} and {1}", registroInicial.ToString(), registroFinal.ToString())

		Return sbConsulta.ToString

	End Function

#End Region

End Class
End Namespace
