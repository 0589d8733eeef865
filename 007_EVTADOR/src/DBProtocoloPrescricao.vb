' Reads and writes rows of the PROTOCOLOS_PRESCRICOES table for BOProtocoloPrescricao objects
' through SqlCommand, running every statement through a BOOpcoes instance that holds the
' connection and transaction. The read methods share one column list from SqlSelect. They narrow
' it with TOP and with a WHERE built from either a fixed key or MontaFiltros, then map each row
' onto an object with CarregaDR. Salva inserts or updates and then reads back the key and the
' stamp; Remove saves a removal entry before deleting. Each public method initializes the
' connection first and finalizes it on both success and failure before a wrapped error leaves the
' method.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex
Public Class DBProtocoloPrescricao

	Friend BOProtocoloPrescricao As Object

	''' <summary>
	''' Loads the row whose COD_PROTOCOLO_PRESCRICAO equals the given key into obj and returns True.
	''' With no such row it returns False and leaves obj as it was. When Opcoes is omitted, a
	''' default from BOOpcoes.InicializaMAT is used.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOProtocoloPrescricao, _
									   ByVal CodProtocoloPrescricao As Integer, _
									   Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

		Dim sb As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bRetorno As Boolean = False


		If (Opcoes Is Nothing) Then
			Opcoes = BOOpcoes.InicializaMAT
		End If
		' This call sits before the Try, so a failure here escapes unwrapped and
		' FinalizaConnection is never reached.
		Opcoes.InicializaConnection(ML.Valor("TabProtocoloPrescricaoSingular"), eGenero.Masculino)

		Try
			'----------------------------
			'Filtro WHERE
			'----------------------------
			sb = New StringBuilder
			sb.Append(SqlSelect())
			' SqlSelect ends with the table alias and a trailing space, so this WHERE can be
			' appended directly. Carrega builds its own key condition instead of calling
			' MontaFiltros.
			sb.Append("WHERE  COD_PROTOCOLO_PRESCRICAO = @COD_PROTOCOLO_PRESCRICAO ")
			'----------------------------
			'Filtro WHERE
			'----------------------------

			Using oCmd As New SqlCommand
				oCmd.Parameters.AddWithValue("@COD_PROTOCOLO_PRESCRICAO", CodProtocoloPrescricao)

				oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
				' Only the first row is read; any further rows with the same key are ignored.
				If oDR.Read Then
					bRetorno = True
					Call CarregaDR(oDR, obj)
				End If
				oDR.Close()
			End Using

		Catch ex As Exception
			' Reached when the query or the mapping fails before Close, so the reader is closed
			' here. The error is wrapped and kept in exRetorno rather than rethrown, so the
			' connection can be finalized first.
			Call DBControl.FechaDataReader(oDR)
			exRetorno = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)

		End Try

		' Runs on both paths because the Catch stores the exception instead of rethrowing it.
		Call Opcoes.FinalizaConnection(False)

		If Not (exRetorno Is Nothing) Then
			Throw exRetorno
		End If

		Return bRetorno
	End Function


	''' <summary>
	''' Returns True when at least one row satisfies Filtro. A Nothing Filtro adds no WHERE, so the
	''' result is then True whenever the table has any row at all.
	''' </summary>
	Public Shared Function Existe(ByVal Filtro As FiltroProtocoloPrescricao, _
									   Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

		Dim sb As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim bRetorno As Boolean = False

		If (Opcoes Is Nothing) Then
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabProtocoloPrescricaoSingular"), eGenero.Masculino)

		Try
			'----------------------------
			'Filtro WHERE
			'----------------------------
			Using oCmd As New SqlCommand

				sb = New StringBuilder
				sb.Append(SqlSelect())
				' Replace acts on every match, but the column list contains the word SELECT only
				' once, so the query starts with SELECT TOP 1 followed by the tab and the columns.
				' A single row is enough to answer the question.
				sb.Replace("SELECT", "SELECT TOP 1")

				MontaFiltros(Filtro, sb, oCmd, bWhere)
				'----------------------------
				'Filtro WHERE
				'----------------------------
				oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
				If oDR.Read Then
					bRetorno = True
				End If
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			Call DBControl.FechaDataReader(oDR)
			exRetorno = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)

		End Try

		Call Opcoes.FinalizaConnection(False)

		If Not (exRetorno Is Nothing) Then
			Throw exRetorno
		End If

		Return bRetorno
	End Function


	''' <summary>
	''' Returns one new BOProtocoloPrescricao per row matching Filtro, in the order the reader
	''' delivers them, since no ORDER BY is added. No match gives an empty array. A MaxReg above
	''' zero caps the row count; zero or a negative value means no cap.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroProtocoloPrescricao, _
											 Optional ByVal Opcoes As BOOpcoes = Nothing, _
											 Optional ByVal MaxReg As Integer = 0) As BOProtocoloPrescricao()

		Dim sb As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim alRetorno As New ArrayList  'Lista que será retornada.

		If (Opcoes Is Nothing) Then
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabProtocoloPrescricaoSingular"), eGenero.Masculino)

		Try

			Dim obj As BOProtocoloPrescricao

			Using oCmd As New SqlCommand

				sb = New StringBuilder
				sb.Append(SqlSelect())
				If (MaxReg > 0) Then
					' For example, MaxReg = 50 turns the start of the query into SELECT TOP 50
					' followed by the tab and COD_APRESENTACAO.
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If

				MontaFiltros(Filtro, sb, oCmd, bWhere)


				oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
				While oDR.Read
					' A fresh object is needed for each row because CarregaDR writes into the
					' instance it is given. Reusing one instance would fill the list with the same
					' reference.
					obj = New BOProtocoloPrescricao
					Call CarregaDR(oDR, obj)
					alRetorno.Add(obj)
				End While
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			Call DBControl.FechaDataReader(oDR)
			exRetorno = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)

		End Try

		Call Opcoes.FinalizaConnection(False)

		If Not (exRetorno Is Nothing) Then
			Throw exRetorno
		End If

		Return alRetorno.ToArray(GetType(BOProtocoloPrescricao))
	End Function

	''' <summary>
	''' Uses the same filtering and row cap as CarregaArray, but returns the rows as a DataTable
	''' filled by ExecutaDataAdapter. Its columns are named as in SqlSelect, with TSTAMP in its INT
	''' form. No reader is held here, so the Catch has nothing to close.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroProtocoloPrescricao, _
											Optional ByVal Opcoes As BOOpcoes = Nothing, _
											Optional ByVal MaxReg As Integer = 0) As DataTable

		Dim sb As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim bWhere As Boolean = False

		Dim oDt As New DataTable

		If (Opcoes Is Nothing) Then
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabProtocoloPrescricaoSingular"), eGenero.Masculino)

		Try
			Using oCmd As New SqlCommand

				sb = New StringBuilder
				sb.Append(SqlSelect())
				If (MaxReg > 0) Then
					sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
				End If

				MontaFiltros(Filtro, sb, oCmd, bWhere)

				oDt = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)
			End Using

		Catch ex As Exception
			exRetorno = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
		End Try

		Call Opcoes.FinalizaConnection(False)

		If Not (exRetorno Is Nothing) Then
			Throw exRetorno
		End If

		Return oDt
	End Function

	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroProtocoloPrescricao, _
									  ByRef sb As StringBuilder, _
									  ByRef oCmd As SqlCommand, _
									  ByRef bWhere As Boolean)

		' With no filter nothing is appended and every row qualifies.
		If Not Filtro Is Nothing Then

			If (Filtro.CodApresentacao.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_APRESENTACAO = @CodApresentacao ")
				oCmd.Parameters.AddWithValue("@CodApresentacao", Filtro.CodApresentacao.Value)
			End If

			If (Filtro.CodApresentacaoI.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_APRESENTACAO >= @CodApresentacaoI ")
				oCmd.Parameters.AddWithValue("@CodApresentacaoI", Filtro.CodApresentacaoI.Value)
			End If

			If (Filtro.CodApresentacaoF.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_APRESENTACAO <= @CodApresentacaoF ")
				oCmd.Parameters.AddWithValue("@CodApresentacaoF", Filtro.CodApresentacaoF.Value)
			End If

			If (Filtro.CodMt.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_MT = @CodMt ")
				oCmd.Parameters.AddWithValue("@CodMt", Filtro.CodMt.Value)
			End If

			If (Filtro.CodMtI.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_MT >= @CodMtI ")
				oCmd.Parameters.AddWithValue("@CodMtI", Filtro.CodMtI.Value)
			End If

			If (Filtro.CodMtF.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_MT <= @CodMtF ")
				oCmd.Parameters.AddWithValue("@CodMtF", Filtro.CodMtF.Value)
			End If

			If (Filtro.CodMtp.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_MTP = @CodMtp ")
				oCmd.Parameters.AddWithValue("@CodMtp", Filtro.CodMtp.Value)
			End If

			If (Filtro.CodMtpI.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_MTP >= @CodMtpI ")
				oCmd.Parameters.AddWithValue("@CodMtpI", Filtro.CodMtpI.Value)
			End If

			If (Filtro.CodMtpF.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_MTP <= @CodMtpF ")
				oCmd.Parameters.AddWithValue("@CodMtpF", Filtro.CodMtpF.Value)
			End If

			If (Filtro.CodProtocoloProcedimento.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The parameter name differs from the column name here. Each parameter name in
				' this method is distinct from all the others, so equality and range filters on
				' the same column can be combined in one command.
				sb.Append(vbTab & "P.COD_PROTOCOLO_PROCEDIMENTO = @CodProcedimentoProcedimento ")
				oCmd.Parameters.AddWithValue("@CodProcedimentoProcedimento", Filtro.CodProtocoloProcedimento.Value)
			End If

			If (Filtro.CodProtocoloProcedimentoI.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_PROTOCOLO_PROCEDIMENTO >= @CodProcedimentoProcedimentoI ")
				oCmd.Parameters.AddWithValue("@CodProcedimentoProcedimentoI", Filtro.CodProtocoloProcedimentoI.Value)
			End If

			If (Filtro.CodProtocoloProcedimentoF.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_PROTOCOLO_PROCEDIMENTO <= @CodProcedimentoProcedimentoF ")
				oCmd.Parameters.AddWithValue("@CodProcedimentoProcedimentoF", Filtro.CodProtocoloProcedimentoF.Value)
			End If

			If (Filtro.CodProtocoloPrescricao.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_PROTOCOLO_PRESCRICAO = @CodProtocoloPrescricao ")
				oCmd.Parameters.AddWithValue("@CodProtocoloPrescricao", Filtro.CodProtocoloPrescricao.Value)
			End If

			If (Filtro.CodProtocoloPrescricaoI.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_PROTOCOLO_PRESCRICAO >= @CodProtocoloPrescricaoI ")
				oCmd.Parameters.AddWithValue("@CodProtocoloPrescricaoI", Filtro.CodProtocoloPrescricaoI.Value)
			End If

			If (Filtro.CodProtocoloPrescricaoF.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_PROTOCOLO_PRESCRICAO <= @CodProtocoloPrescricaoF ")
				oCmd.Parameters.AddWithValue("@CodProtocoloPrescricaoF", Filtro.CodProtocoloPrescricaoF.Value)
			End If

			If (Filtro.CodUnidade.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' The CodUnidade filter properties map to the COD_UM column, and the
				' CodUnidadePrescricao ones below map to COD_UM_PRESCRICAO.
				sb.Append(vbTab & "P.COD_UM = @CodUm ")
				oCmd.Parameters.AddWithValue("@CodUm", Filtro.CodUnidade.Value)
			End If

			If (Filtro.CodUnidadeI.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_UM >= @CodUmI ")
				oCmd.Parameters.AddWithValue("@CodUmI", Filtro.CodUnidadeI.Value)
			End If

			If (Filtro.CodUnidadeF.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_UM <= @CodUmF ")
				oCmd.Parameters.AddWithValue("@CodUmF", Filtro.CodUnidadeF.Value)
			End If

			If (Filtro.CodUnidadePrescricao.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_UM_PRESCRICAO = @CodUmPrescricao ")
				oCmd.Parameters.AddWithValue("@CodUmPrescricao", Filtro.CodUnidadePrescricao.Value)
			End If

			If (Filtro.CodUnidadePrescricaoI.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_UM_PRESCRICAO >= @CodUmPrescricaoI ")
				oCmd.Parameters.AddWithValue("@CodUmPrescricaoI", Filtro.CodUnidadePrescricaoI.Value)
			End If

			If (Filtro.CodUnidadePrescricaoF.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_UM_PRESCRICAO <= @CodUmPrescricaoF ")
				oCmd.Parameters.AddWithValue("@CodUmPrescricaoF", Filtro.CodUnidadePrescricaoF.Value)
			End If

			If (Filtro.Quantidade.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.QUANTIDADE = @Quantidade ")
				oCmd.Parameters.AddWithValue("@Quantidade", Filtro.Quantidade.Value)
			End If

			If (Filtro.QuantidadeI.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.QUANTIDADE >= @QuantidadeI ")
				oCmd.Parameters.AddWithValue("@QuantidadeI", Filtro.QuantidadeI.Value)
			End If

			If (Filtro.QuantidadeF.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.QUANTIDADE <= @QuantidadeF ")
				oCmd.Parameters.AddWithValue("@QuantidadeF", Filtro.QuantidadeF.Value)
			End If

			If (Filtro.QuantidadeSugerida.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.QUANTIDADE_SUGERIDA = @QuantidadeSugerida ")
				oCmd.Parameters.AddWithValue("@QuantidadeSugerida", Filtro.QuantidadeSugerida.Value)
			End If

			If (Filtro.QuantidadeSugeridaI.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.QUANTIDADE_SUGERIDA >= @QuantidadeSugeridaI ")
				oCmd.Parameters.AddWithValue("@QuantidadeSugeridaI", Filtro.QuantidadeSugeridaI.Value)
			End If

			If (Filtro.QuantidadeSugeridaF.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.QUANTIDADE_SUGERIDA <= @QuantidadeSugeridaF ")
				oCmd.Parameters.AddWithValue("@QuantidadeSugeridaF", Filtro.QuantidadeSugeridaF.Value)
			End If

			If (Filtro.Timestamp.HasValue) Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' Unlike the other filters, this one is strict and keeps only rows whose stamp is
				' greater than the given value. The stamp is cast to INT, the same form SqlSelect
				' returns and CarregaDR stores in _Tstamp.
				sb.Append(" CAST(P.TSTAMP AS INT) > @Timestamp ")
				oCmd.Parameters.AddWithValue("@Timestamp", Filtro.Timestamp.Value)
			End If


		End If

	End Sub

	''' <summary>
	''' Builds the shared column list and a FROM clause with alias P, with no WHERE so callers can
	''' append one. Every column that CarregaDR reads by name is listed here; dropping one would
	''' make the reader's name lookup throw in CarregaDR.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT" & vbTab & "COD_APRESENTACAO ")
		sb.Append(vbTab & ",COD_MT ")
		sb.Append(vbTab & ",COD_MTP ")
		sb.Append(vbTab & ",COD_PROTOCOLO_PROCEDIMENTO ")
		sb.Append(vbTab & ",COD_PROTOCOLO_PRESCRICAO ")
		sb.Append(vbTab & ",COD_UM ")
		sb.Append(vbTab & ",COD_UM_PRESCRICAO ")
		sb.Append(vbTab & ",QUANTIDADE ")
		sb.Append(vbTab & ",QUANTIDADE_SUGERIDA ")
		' TSTAMP is returned as INT, and that is the form Salva later compares in for its
		' concurrency check.
		sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("FROM" & vbTab & "PROTOCOLOS_PRESCRICOES P ")
		Return sb.ToString
	End Function

	''' <summary>
	''' Copies each column of the reader's current row into obj's backing fields, turning DBNull
	''' into Nothing so the nullable fields report no value. The reader must already be positioned
	''' on a row by Read.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOProtocoloPrescricao)

		If oDR("COD_APRESENTACAO") IsNot DBNull.Value Then
			obj._CodApresentacao = oDR("COD_APRESENTACAO")
		Else
			obj._CodApresentacao = Nothing
		End If

		If oDR("COD_MT") IsNot DBNull.Value Then
			obj._CodMt = oDR("COD_MT")
		Else
			obj._CodMt = Nothing
		End If

		If oDR("COD_MTP") IsNot DBNull.Value Then
			obj._CodMtp = oDR("COD_MTP")
		Else
			obj._CodMtp = Nothing
		End If

		If oDR("COD_PROTOCOLO_PROCEDIMENTO") IsNot DBNull.Value Then
			obj._CodProtocoloProcedimento = oDR("COD_PROTOCOLO_PROCEDIMENTO")
		Else
			obj._CodProtocoloProcedimento = Nothing
		End If

		If oDR("COD_PROTOCOLO_PRESCRICAO") IsNot DBNull.Value Then
			obj._CodProtocoloPrescricao = oDR("COD_PROTOCOLO_PRESCRICAO")
		Else
			obj._CodProtocoloPrescricao = Nothing
		End If

		If oDR("COD_UM") IsNot DBNull.Value Then
			obj._CodUm = oDR("COD_UM")
		Else
			obj._CodUm = Nothing
		End If

		If oDR("COD_UM_PRESCRICAO") IsNot DBNull.Value Then
			obj._CodUmPrescricao = oDR("COD_UM_PRESCRICAO")
		Else
			obj._CodUmPrescricao = Nothing
		End If

		If oDR("QUANTIDADE") IsNot DBNull.Value Then
			obj._Quantidade = oDR("QUANTIDADE")
		Else
			obj._Quantidade = Nothing
		End If

		If oDR("QUANTIDADE_SUGERIDA") IsNot DBNull.Value Then
			obj._QuantidadeSugerida = oDR("QUANTIDADE_SUGERIDA")
		Else
			obj._QuantidadeSugerida = Nothing
		End If

		If oDR("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = oDR("TSTAMP")
		Else
			obj._Tstamp = Nothing
		End If

	End Sub

	''' <summary>
	'''  Salva o objeto BOProtocoloPrescricao   
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOProtocoloPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		' Inserts when obj has no key; otherwise updates the row with that key, provided it still
		' has the stamp obj was loaded with. After a successful write, obj holds the key and the
		' current stamp. bTransExterna is read from Opcoes before IniciaTransacao. It decides
		' whether this method commits and rolls back itself or leaves that to the caller.
		Dim sb As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim bInclusao As Boolean
		Dim bTransExterna As Boolean

		If (Opcoes Is Nothing) Then
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabProtocoloPrescricaoSingular"), eGenero.Masculino)

		bTransExterna = Opcoes.bTExterna
		Try

			Call Opcoes.IniciaTransacao()
			Using oCmd As New SqlCommand

				sb = New StringBuilder
				With oCmd
					' A missing key marks a new object. The key column is left out of the INSERT
					' and is read back from @@IDENTITY once the insert has succeeded.
					If Not obj._CodProtocoloPrescricao.HasValue Then
						bInclusao = True
						sb.Append("INSERT INTO PROTOCOLOS_PRESCRICOES( ")

						sb.Append(vbTab & "COD_APRESENTACAO ")
						sb.Append(vbTab & ",COD_MT ")
						sb.Append(vbTab & ",COD_MTP ")
						sb.Append(vbTab & ",COD_PROTOCOLO_PROCEDIMENTO ")
						sb.Append(vbTab & ",COD_UM ")
						sb.Append(vbTab & ",COD_UM_PRESCRICAO ")
						sb.Append(vbTab & ",QUANTIDADE ")
						sb.Append(vbTab & ",QUANTIDADE_SUGERIDA ")
						sb.Append(") VALUES ( ")
						sb.Append(vbTab & "@COD_APRESENTACAO ")
						sb.Append(vbTab & ",@COD_MT ")
						sb.Append(vbTab & ",@COD_MTP ")
						sb.Append(vbTab & ",@COD_PROTOCOLO_PROCEDIMENTO ")
						sb.Append(vbTab & ",@COD_UM ")
						sb.Append(vbTab & ",@COD_UM_PRESCRICAO ")
						sb.Append(vbTab & ",@QUANTIDADE ")
						sb.Append(vbTab & ",@QUANTIDADE_SUGERIDA ")
						sb.Append(") ")
					Else
						sb.Append("UPDATE PROTOCOLOS_PRESCRICOES SET ")
						sb.Append(vbTab & "COD_APRESENTACAO = @COD_APRESENTACAO ")
						sb.Append(vbTab & ",COD_MT = @COD_MT ")
						sb.Append(vbTab & ",COD_MTP = @COD_MTP ")
						sb.Append(vbTab & ",COD_PROTOCOLO_PROCEDIMENTO = @COD_PROTOCOLO_PROCEDIMENTO ")
						sb.Append(vbTab & ",COD_UM = @COD_UM ")
						sb.Append(vbTab & ",COD_UM_PRESCRICAO = @COD_UM_PRESCRICAO ")
						sb.Append(vbTab & ",QUANTIDADE = @QUANTIDADE ")
						sb.Append(vbTab & ",QUANTIDADE_SUGERIDA = @QUANTIDADE_SUGERIDA ")
						sb.Append("WHERE" & vbTab & "COD_PROTOCOLO_PRESCRICAO = @COD_PROTOCOLO_PRESCRICAO ")
						.Parameters.AddWithValue("@COD_PROTOCOLO_PRESCRICAO", obj._CodProtocoloPrescricao.Value)
						' The concurrency check compares the stamp read by SqlSelect as INT,
						' in that INT form. If another save has changed the row since it
						' was loaded, no row matches and the update affects zero rows. The INT
						' cast here and in SqlSelect must stay consistent.
						sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If

					' Parameters are added after the SQL text but are bound by name, so their
					' order does not matter. A missing value is sent as DBNull with an explicit
					' type, Int or Decimal for the quantities, because there is no value to infer
					' a type from.
					If (obj._CodApresentacao.HasValue) Then
						.Parameters.AddWithValue("@COD_APRESENTACAO", obj._CodApresentacao.Value)
					Else
						.Parameters.Add("@COD_APRESENTACAO", System.Data.SqlDbType.Int)
						.Parameters("@COD_APRESENTACAO").Value = DBNull.Value
					End If

					If (obj._CodMt.HasValue) Then
						.Parameters.AddWithValue("@COD_MT", obj._CodMt.Value)
					Else
						.Parameters.Add("@COD_MT", System.Data.SqlDbType.Int)
						.Parameters("@COD_MT").Value = DBNull.Value
					End If

					If (obj._CodMtp.HasValue) Then
						.Parameters.AddWithValue("@COD_MTP", obj._CodMtp.Value)
					Else
						.Parameters.Add("@COD_MTP", System.Data.SqlDbType.Int)
						.Parameters("@COD_MTP").Value = DBNull.Value
					End If

					If (obj._CodProtocoloProcedimento.HasValue) Then
						.Parameters.AddWithValue("@COD_PROTOCOLO_PROCEDIMENTO", obj._CodProtocoloProcedimento.Value)
					Else
						.Parameters.Add("@COD_PROTOCOLO_PROCEDIMENTO", System.Data.SqlDbType.Int)
						.Parameters("@COD_PROTOCOLO_PROCEDIMENTO").Value = DBNull.Value
					End If

					If (obj._CodUm.HasValue) Then
						.Parameters.AddWithValue("@COD_UM", obj._CodUm.Value)
					Else
						.Parameters.Add("@COD_UM", System.Data.SqlDbType.Int)
						.Parameters("@COD_UM").Value = DBNull.Value
					End If

					If (obj._CodUmPrescricao.HasValue) Then
						.Parameters.AddWithValue("@COD_UM_PRESCRICAO", obj._CodUmPrescricao.Value)
					Else
						.Parameters.Add("@COD_UM_PRESCRICAO", System.Data.SqlDbType.Int)
						.Parameters("@COD_UM_PRESCRICAO").Value = DBNull.Value
					End If

					If (obj._Quantidade.HasValue) Then
						.Parameters.AddWithValue("@QUANTIDADE", obj._Quantidade.Value)
					Else
						.Parameters.Add("@QUANTIDADE", System.Data.SqlDbType.Decimal)
						.Parameters("@QUANTIDADE").Value = DBNull.Value
					End If

					If (obj._QuantidadeSugerida.HasValue) Then
						.Parameters.AddWithValue("@QUANTIDADE_SUGERIDA", obj._QuantidadeSugerida.Value)
					Else
						.Parameters.Add("@QUANTIDADE_SUGERIDA", System.Data.SqlDbType.Decimal)
						.Parameters("@QUANTIDADE_SUGERIDA").Value = DBNull.Value
					End If

					' Zero affected rows means no row had this key or its stamp had changed.
					' A transaction of this method is rolled back, and Exit Try skips the commit
					' and the identity read. The exception is thrown only after Finally has run.
					If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
						exRetorno = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
						If Not bTransExterna Then Opcoes.RollbackTransacao(True)
						Exit Try
					End If
				End With

				If bInclusao Then
					' The command runs directly here, reusing the connection and transaction that
					' ExecutaNonQuery left on oCmd. SELECT @@IDENTITY therefore returns the last
					' identity value generated on that connection.
					oCmd.Parameters.Clear()
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodProtocoloPrescricao = CInt(oCmd.ExecuteScalar)
				End If

				' The stored TSTAMP is read back, so a later Salva on this instance sends the
				' current value.
				oCmd.Parameters.Clear()
				oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PROTOCOLOS_PRESCRICOES WHERE COD_PROTOCOLO_PRESCRICAO = @COD_PROTOCOLO_PRESCRICAO"
				' Clear removed the key parameter that the update had added, so it is added again
				' for both the insert and the update path.
				oCmd.Parameters.AddWithValue("@COD_PROTOCOLO_PRESCRICAO", obj._CodProtocoloPrescricao.Value)
				obj._Tstamp = CInt(oCmd.ExecuteScalar)

			End Using

			If Not bTransExterna Then
				Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			' Any failure is wrapped and thrown from here after the rollback, and Finally still
			' runs before the exception leaves the method. The check after End Try is reached with
			' an error only on the zero-rows path.
			exRetorno = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "ProtocoloPrescricaoColCODMT")
			If Not bTransExterna Then
				Opcoes.RollbackTransacao(True)
			End If
			Throw exRetorno
		Finally
			' A failed insert resets the key, so obj still counts as new and a retry inserts again
			' instead of updating a row that was never committed. This covers both the Catch path
			' and the zero-rows path, since both set exRetorno.
			If bInclusao AndAlso exRetorno IsNot Nothing Then obj._CodProtocoloPrescricao = Nothing
			Opcoes.FinalizaConnection(True)
		End Try

		If Not exRetorno Is Nothing Then
			Throw exRetorno
		End If

	End Sub


	''' <summary>
	''' Deletes obj's row inside a transaction. Before the DELETE it saves a
	''' BOProtocoloPrescricaoRemocao entry for the same key, passing it the same Opcoes. obj must
	''' have a key; an empty one fails on Value inside the Try and comes out as the wrapped
	''' exclusion error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOProtocoloPrescricao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		Dim sb As StringBuilder
		Dim exRetorno As ApplicationException = Nothing
		Dim bTransExterna As Boolean

		If (Opcoes Is Nothing) Then
			Opcoes = BOOpcoes.InicializaMAT
		End If
		Opcoes.InicializaConnection(ML.Valor("TabProtocoloPrescricaoSingular"), eGenero.Masculino)

		bTransExterna = Opcoes.bTExterna
		Try
			Call Opcoes.IniciaTransacao()

			Call (New BOProtocoloPrescricaoRemocao() With {.CodProtocoloPrescricao = obj._CodProtocoloPrescricao.Value}).Salva(Opcoes)

			Using oCmd As New SqlCommand

				sb = New StringBuilder
				sb.Append("DELETE FROM PROTOCOLOS_PRESCRICOES ")
				sb.Append("WHERE" & vbTab & "COD_PROTOCOLO_PRESCRICAO = @COD_PROTOCOLO_PRESCRICAO ")
				oCmd.Parameters.AddWithValue("@COD_PROTOCOLO_PRESCRICAO", obj._CodProtocoloPrescricao.Value)
				' The affected row count is not checked here, so a key with no matching row still
				' reaches the commit without an error.
				Call Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
			End Using


			If Not bTransExterna Then
				Call Opcoes.CommitTransacao(True)
			End If
		Catch ex As Exception
			' Unlike in Salva, the wrapped error is held here and thrown only after Finally has
			' finalized the connection.
			exRetorno = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
			If Not bTransExterna Then
				Call Opcoes.RollbackTransacao(True)
			End If

		Finally
			Opcoes.FinalizaConnection(True)
		End Try

		If Not exRetorno Is Nothing Then
			Throw exRetorno
		End If

	End Sub


End Class
