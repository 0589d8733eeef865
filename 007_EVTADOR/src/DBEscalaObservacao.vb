' Reads, writes and deletes rows of the ESCALAS_OBSERVACOES table for BOEscalaObservacao objects
' through SqlClient commands. Carrega and CarregaArray both start from the column list in
' SqlSelect and pass each row read to CarregaDR, which fills the object's fields and links related
' escala and pessoa objects through the parent BOEscalaGeracao's caches. CarregaArray also adds
' optional conditions from a filter through MontaFiltros. When no transaction is passed, Salva and
' Remove open their own connection and transaction. When one is passed, they run inside it and
' leave commit, rollback and connection release to the caller. Database failures come back as
' ApplicationException wrapping the original error.
Imports SAPHUtils
Imports SAPHPBO

Public Class DBEscalaObservacao
	Friend BOEscalaObservacao As Object 

#Region "Métodos de negócios"
	''' <summary>
	''' Returns True and fills obj when a row with the given key exists. Returns False and leaves
	''' obj untouched when none matches. Without Trans it connects to obj.CurrentDB and releases
	''' that connection before returning or throwing.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOEscalaObservacao, ByRef EscalaPai as  BOEscalaGeracao, ByVal CodEscalasObservacoes As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
		Dim Sql As System.Text.StringBuilder
		Dim oAplEx As ApplicationException = Nothing
		Dim oDR As System.Data.SqlClient.SqlDataReader = Nothing
		Dim bRet As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(string.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabESCALAS_OBSERVACOESSingular")), ex)
			End Try
		Else
			' Trans is declared Object, so Connection is resolved late-bound at run time. The
			' caller must pass something that exposes a SqlConnection through that property, such
			' as a SqlTransaction.
			oConn = Trans.Connection
		End If

		Try
			Sql = new System.Text.StringBuilder
			Sql.Append(SqlSelect)
			Sql.Append("WHERE  COD_ESCALAS_OBSERVACOES = @COD_ESCALAS_OBSERVACOES ")

			Using oCmd as System.Data.SqlClient.SqlCommand = new System.Data.SqlClient.SqlCommand(Sql.ToString, oConn)
				oCmd.Parameters.AddWithValue("@COD_ESCALAS_OBSERVACOES", CodEscalasObservacoes)
				' SqlClient refuses to run a command on a connection with a pending transaction
				' unless the command is enlisted in it, so the caller's transaction is attached
				' here.
				If Trans Is Nothing = False Then oCmd.Transaction = Trans

				oDR = oCmd.ExecuteReader
				' Only the first row is read, because the key is expected to identify one row.
				If oDR.Read Then
					bRet = True
					CarregaDR(oDR, obj, EscalaPai)
				End If
				oDR.Close

			End Using

		Catch ex As Exception
			' The error is stored rather than thrown so that the connection release below still
			' runs. The exception is raised only after that.
			DBControl.FechaDataReader(oDR)
			oAplEx = New ApplicationException(string.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabESCALAS_OBSERVACOESSingular")), ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
		If oAplEx Is Nothing = False Then Throw oAplEx
		Return bRet
	End Function

	''' <summary>
	''' Returns every matching row as a new array, which is empty when nothing matches. An nMaxReg
	''' of zero or less means no row limit. Without Trans it always connects to eDatabases.Producao,
	''' and it uses fixed message text rather than localized strings.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaObservacao, ByRef EscalaPai as  BOEscalaGeracao  , Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaObservacao()
		Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
		Dim Sql As System.Text.StringBuilder
		Dim oAplEx As ApplicationException = Nothing
		Dim oDR As System.Data.SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim alRet As System.Collections.ArrayList = New System.Collections.ArrayList
		Dim obj As BOEscalaObservacao

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch ex As Exception
				Throw New ApplicationException("EscalaObservacao: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand
				Sql = new System.Text.StringBuilder
				Sql.Append(SqlSelect)
				If nMaxReg > 0 Then
					' Rewrites the leading SELECT of the base query. For example, nMaxReg = 50
					' turns "SELECT\tCOD_ESCALA ..." into "SELECT TOP 50\tCOD_ESCALA ...".
					' SqlSelect contains the word once, so only that one occurrence changes.
					Sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				' bWhere starts False, so the first active filter opens with WHERE and each later
				' one adds AND.
				MontaFiltros(Filtro, Sql, oCmd, bWhere)
				oCmd.CommandText = Sql.ToString
				oCmd.Connection = oConn
				If Trans Is Nothing = False Then oCmd.Transaction = Trans

				oDR = oCmd.ExecuteReader
				Do While oDR.Read
					' Each row gets a fresh object built with the parent, so the array never holds
					' the same instance twice.
					obj = new BOEscalaObservacao(EscalaPai)
					CarregaDR(oDR, obj, EscalaPai)
					alRet.Add(obj)
				Loop
				oDR.Close()
				oDR = Nothing
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDR)
			oAplEx = New ApplicationException("Erro durante a carga do array de EscalaObservacao. ", ex)
		End Try

		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)
		If oAplEx Is Nothing = False Then Throw oAplEx
		' ArrayList.ToArray(Type) builds a typed array that is returned as a plain Array, so CType
		' is needed to give the caller BOEscalaObservacao().
		Return CType(alRet.ToArray(GetType(BOEscalaObservacao)), BOEscalaObservacao())
	End Function

	Protected Shared Sub MontaFiltros(ByVal Filtro as FiltroEscalaObservacao, ByRef sb As System.Text.StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If Filtro Is Nothing Then Exit Sub

		If Filtro.CodEscala.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	COD_ESCALA = @CodEscala ")
			oCmd.Parameters.AddWithValue("@CodEscala", Filtro.CodEscala.Value)
		End If

		If Filtro.CodEscalaI.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	COD_ESCALA >= @CodEscalaI ")
			oCmd.Parameters.AddWithValue("@CodEscalaI", Filtro.CodEscalaI.Value)
		End If

		If Filtro.CodEscalaF.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	COD_ESCALA <= @CodEscalaF ")
			oCmd.Parameters.AddWithValue("@CodEscalaF", Filtro.CodEscalaF.Value)
		End If

		If Filtro.CodEscalasObservacoes.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	COD_ESCALAS_OBSERVACOES = @CodEscalasObservacoes ")
			oCmd.Parameters.AddWithValue("@CodEscalasObservacoes", Filtro.CodEscalasObservacoes.Value)
		End If

		If Filtro.CodEscalasObservacoesI.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	COD_ESCALAS_OBSERVACOES >= @CodEscalasObservacoesI ")
			oCmd.Parameters.AddWithValue("@CodEscalasObservacoesI", Filtro.CodEscalasObservacoesI.Value)
		End If

		If Filtro.CodEscalasObservacoesF.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	COD_ESCALAS_OBSERVACOES <= @CodEscalasObservacoesF ")
			oCmd.Parameters.AddWithValue("@CodEscalasObservacoesF", Filtro.CodEscalasObservacoesF.Value)
		End If

		If Filtro.CodObservacaoTipo.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	COD_OBSERVACAO_TIPO = @CodObservacaoTipo ")
			oCmd.Parameters.AddWithValue("@CodObservacaoTipo", Filtro.CodObservacaoTipo.Value)
		End If

		If Filtro.CodObservacaoTipoI.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	COD_OBSERVACAO_TIPO >= @CodObservacaoTipoI ")
			oCmd.Parameters.AddWithValue("@CodObservacaoTipoI", Filtro.CodObservacaoTipoI.Value)
		End If

		If Filtro.CodObservacaoTipoF.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	COD_OBSERVACAO_TIPO <= @CodObservacaoTipoF ")
			oCmd.Parameters.AddWithValue("@CodObservacaoTipoF", Filtro.CodObservacaoTipoF.Value)
		End If

		If Filtro.CodPessoaResponsavel.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	COD_PESSOA_RESPONSAVEL = @CodPessoaResponsavel ")
			oCmd.Parameters.AddWithValue("@CodPessoaResponsavel", Filtro.CodPessoaResponsavel.Value)
		End If

		If Filtro.CodPessoaResponsavelI.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	COD_PESSOA_RESPONSAVEL >= @CodPessoaResponsavelI ")
			oCmd.Parameters.AddWithValue("@CodPessoaResponsavelI", Filtro.CodPessoaResponsavelI.Value)
		End If

		If Filtro.CodPessoaResponsavelF.HasValue Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	COD_PESSOA_RESPONSAVEL <= @CodPessoaResponsavelF ")
			oCmd.Parameters.AddWithValue("@CodPessoaResponsavelF", Filtro.CodPessoaResponsavelF.Value)
		End If

		' In VB, comparing Nothing with String.Empty yields equal, so both a Nothing and an empty
		' Descricao skip this filter. The value is passed to LIKE unchanged, so the caller
		' supplies any wildcards. Without them, the condition matches the whole text.
		If Filtro.Descricao <> String.Empty Then
			If bWhere = False Then
				sb.Append(" WHERE ")
				bWhere = True
			Else
				sb.Append(" AND ")
			End If
			sb.Append("	DESCRICAO LIKE @Descricao ")
			oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
		End If


	End Sub

	''' <summary>
	''' Builds the base query with no WHERE clause. The trailing space lets callers append WHERE,
	''' and its column names must match the ones CarregaDR reads.
	''' </summary>
	Protected Shared Function SqlSelect() as String
		Dim Sql As System.Text.StringBuilder = New System.Text.StringBuilder
		Sql.Append("SELECT	COD_ESCALA ")
		Sql.Append("	,COD_ESCALAS_OBSERVACOES ")
		Sql.Append("	,COD_OBSERVACAO_TIPO ")
		Sql.Append("	,COD_PESSOA_RESPONSAVEL ")
		Sql.Append("	,DESCRICAO ")
		Sql.Append("FROM	ESCALAS_OBSERVACOES ")
		Return Sql.ToString
	End Function

	''' <summary>
	''' Copies each column into obj. A DBNull becomes Nothing for the integer codes and String.Empty
	''' for DESCRICAO. The reference fields are set only when their code is present. When the code
	''' is DBNull, the reference field keeps whatever value it had before.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As System.Data.SqlClient.SqlDataReader, ByRef obj As BOEscalaObservacao, ByRef EscalaPai as BOEscalaGeracao)
		If oDR("COD_ESCALA") Is DBNull.Value = False Then
			obj._CodEscala = CType(oDR("COD_ESCALA"), Integer)
			' The escala object comes from the parent's CacheEscala, keyed by code, so EscalaPai
			' must not be Nothing whenever COD_ESCALA holds a value.
			obj._refCodEscala = EscalaPai.CacheEscala(obj._CodEscala)
		Else
			obj._CodEscala = Nothing
		End If
		If oDR("COD_ESCALAS_OBSERVACOES") Is DBNull.Value = False Then
			obj._CodEscalasObservacoes = CType(oDR("COD_ESCALAS_OBSERVACOES"), Integer)
		Else
			obj._CodEscalasObservacoes = Nothing
		End If
		If oDR("COD_OBSERVACAO_TIPO") Is DBNull.Value = False Then
			obj._CodObservacaoTipo = CType(oDR("COD_OBSERVACAO_TIPO"), Integer)
		Else
			obj._CodObservacaoTipo = Nothing
		End If
		If oDR("COD_PESSOA_RESPONSAVEL") Is DBNull.Value = False Then
			obj._CodPessoaResponsavel = CType(oDR("COD_PESSOA_RESPONSAVEL"), Integer)
			' The same rule applies here: CachePessoas on EscalaPai supplies the referenced person
			' whenever COD_PESSOA_RESPONSAVEL is not null.
			obj._refCodPessoaResponsavel = EscalaPai.CachePessoas(obj._CodPessoaResponsavel)
		Else
			obj._CodPessoaResponsavel = Nothing
		End If
		If oDR("DESCRICAO") Is DBNull.Value = False Then
			obj._Descricao = CType(oDR("DESCRICAO"), String)
		Else
			' A NULL description is loaded as String.Empty, and Salva writes an empty description
			' back as NULL, so the value survives a load-and-save round trip.
			obj._Descricao = String.Empty
		End If

	End Sub

    ''' <summary>
    ''' Inserts when obj has no key and updates by key otherwise. After an insert, it stores the
    ''' generated key in obj._CodEscalasObservacoes.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEscalaObservacao, Optional ByVal Trans As Object = Nothing)
        Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
        Dim Sql As System.Text.StringBuilder
        Dim oAplEx As ApplicationException = Nothing
        Dim bInclusao As Boolean
        Dim bTransExterna As Boolean

        ' bTransExterna is True when the caller passed a transaction. In that case this method never
        ' commits, rolls back or releases the connection; all of that stays with the caller.
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabESCALAS_OBSERVACOESSingular")), ex)
            End Try
        Else
            bTransExterna = True
            oConn = Trans.Connection
        End If

        Try
            If bTransExterna = False Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New System.Data.SqlClient.SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                Sql = New System.Text.StringBuilder
                With oCmd
                    ' A Nothing key is the only signal for an insert. The table generates the key
                    ' itself, so the INSERT leaves out COD_ESCALAS_OBSERVACOES.
                    If obj._CodEscalasObservacoes Is Nothing Then
                        bInclusao = True

                        Sql.Append("INSERT INTO ESCALAS_OBSERVACOES( ")
                        Sql.Append("	COD_ESCALA ")
                        Sql.Append("	,COD_OBSERVACAO_TIPO ")
                        Sql.Append("	,COD_PESSOA_RESPONSAVEL ")
                        Sql.Append("	,DESCRICAO ")
                        Sql.Append(") VALUES ( ")
                        Sql.Append("	@COD_ESCALA ")
                        Sql.Append("	,@COD_OBSERVACAO_TIPO ")
                        Sql.Append("	,@COD_PESSOA_RESPONSAVEL ")
                        Sql.Append("	,@DESCRICAO ")
                        Sql.Append(") ")
                    Else
                        Sql.Append("UPDATE ESCALAS_OBSERVACOES SET ")
                        Sql.Append("	COD_ESCALA = @COD_ESCALA ")
                        Sql.Append("	,COD_OBSERVACAO_TIPO = @COD_OBSERVACAO_TIPO ")
                        Sql.Append("	,COD_PESSOA_RESPONSAVEL = @COD_PESSOA_RESPONSAVEL ")
                        Sql.Append("	,DESCRICAO = @DESCRICAO ")
                        Sql.Append("WHERE	COD_ESCALAS_OBSERVACOES = @COD_ESCALAS_OBSERVACOES ")
                        .Parameters.AddWithValue("@COD_ESCALAS_OBSERVACOES", obj._CodEscalasObservacoes.Value)

                    End If
                    If obj._CodEscala Is Nothing = False Then
                        .Parameters.AddWithValue("@COD_ESCALA", obj._CodEscala.Value)
                    Else
                        ' A null value gets a parameter declared as Int, so the command still
                        ' carries a typed parameter whose value is DBNull.
                        .Parameters.Add("@COD_ESCALA", SqlDbType.Int)
                        .Parameters("@COD_ESCALA").Value = DBNull.Value
                    End If
                    If obj._CodObservacaoTipo Is Nothing = False Then
                        .Parameters.AddWithValue("@COD_OBSERVACAO_TIPO", obj._CodObservacaoTipo.Value)
                    Else
                        .Parameters.Add("@COD_OBSERVACAO_TIPO", SqlDbType.Int)
                        .Parameters("@COD_OBSERVACAO_TIPO").Value = DBNull.Value
                    End If
                    If obj._CodPessoaResponsavel Is Nothing = False Then
                        .Parameters.AddWithValue("@COD_PESSOA_RESPONSAVEL", obj._CodPessoaResponsavel.Value)
                    Else
                        .Parameters.Add("@COD_PESSOA_RESPONSAVEL", SqlDbType.Int)
                        .Parameters("@COD_PESSOA_RESPONSAVEL").Value = DBNull.Value
                    End If
                    ' Nothing and empty both fail this test under VB string comparison, so either
                    ' one is stored as NULL.
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If

                    .CommandText = Sql.ToString
                    ' Zero affected rows means the UPDATE found no row with that key. Exit Try
                    ' then skips the identity read and the commit. Finally still releases the
                    ' connection, and the stored error is thrown at the end of the method. With an
                    ' external transaction, rollback is left to the caller.
                    If .ExecuteNonQuery = 0 Then
                        'Violação de integridade otimista. Registro já foi alterado.
                        oAplEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoF"), TeldeRex.ML.Valor("TabESCALAS_OBSERVACOESSingular")))
                        If bTransExterna = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With


                If bInclusao = True Then
                    oCmd.Parameters.Clear()
                    ' Runs on the same connection and transaction right after the INSERT, so the
                    ' session's last identity value is the new key. The parameters are cleared
                    ' first because this query takes none.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodEscalasObservacoes = CInt(oCmd.ExecuteScalar)
                End If

            End Using

            If bTransExterna = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As System.Data.SqlClient.SqlException
            ' Violação de chave primária ou chave única
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oAplEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoF"), TeldeRex.ML.Valor("TabESCALAS_OBSERVACOESSingular"), ""), ex)
            Else
                oAplEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDa"), TeldeRex.ML.Valor("TabESCALAS_OBSERVACOESSingular")), ex)
            End If
            ' SqlTransaction.Connection is Nothing once the transaction has been completed or
            ' rolled back by the server. In that case calling Rollback would throw, so it is
            ' skipped and the transaction is only disposed.
            If bTransExterna = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing inside the Catch still runs the Finally block below, so the connection is
            ' released before the error reaches the caller.
            Throw oAplEx
        Catch ex As Exception
            oAplEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDa"), TeldeRex.ML.Valor("TabESCALAS_OBSERVACOESSingular")), ex)
            If bTransExterna = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oAplEx
        Finally
            If bTransExterna = False Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try
        ' This line is reached with an error only on the zero-rows path, because the Catch blocks
        ' throw on their own.
        If oAplEx Is Nothing = False Then Throw oAplEx
    End Sub

	''' <summary>
	''' Deletes the ESCALAS_LOG rows whose COD_OBSERVACAO equals the observation's key, then the
	''' observation row itself, both in one transaction. If either delete fails, an owned
	''' transaction rolls back both. obj._CodEscalasObservacoes must hold a value, because reading
	''' Value on an empty nullable throws, and that error comes back as a removal error.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOEscalaObservacao, Optional ByVal Trans As Object = Nothing)
		Dim oConn As System.Data.SqlClient.SqlConnection = Nothing
		Dim Sql As System.Text.StringBuilder
		Dim oAplEx As ApplicationException = Nothing
		Dim bTransExterna As Boolean

		If Trans Is Nothing Then
			bTransExterna = False
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
				Throw New ApplicationException(string.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabESCALAS_OBSERVACOESSingular")), ex)
			End Try
		Else
			bTransExterna = True
			oConn = Trans.Connection
		End If

		Try
			If bTransExterna = False Then
				Trans = oConn.BeginTransaction
			End If

			Using oCmd As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand()
				oCmd.Connection = oConn
				oCmd.Transaction = Trans

				With oCmd
					Sql = New System.Text.StringBuilder
					Sql.Append("DELETE FROM ESCALAS_LOG ")
					Sql.Append("WHERE	COD_OBSERVACAO = @COD_ESCALAS_OBSERVACOES ")
					' This one parameter serves both DELETE statements, since the collection is
					' not cleared between them.
					.Parameters.AddWithValue("@COD_ESCALAS_OBSERVACOES", obj._CodEscalasObservacoes.Value)
					.CommandText = Sql.ToString
					.ExecuteNonQuery()

					Sql = New System.Text.StringBuilder
					Sql.Append("DELETE FROM ESCALAS_OBSERVACOES ")
					Sql.Append("WHERE	COD_ESCALAS_OBSERVACOES = @COD_ESCALAS_OBSERVACOES ")
					.CommandText = Sql.ToString
					' The affected-row count is not checked, so removing a key that no longer
					' exists completes without error.
					.ExecuteNonQuery()

				End With

			End Using

			If bTransExterna = False Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As System.Data.SqlClient.SqlException
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then ' 547 = Violação de constraint de chave estrangeira (integridade referencial)
				oAplEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaF"), TeldeRex.ML.Valor("TabESCALAS_OBSERVACOESSingular")), ex)
			Else
				oAplEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabESCALAS_OBSERVACOESSingular")), ex)
			End If
			If bTransExterna = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oAplEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabESCALAS_OBSERVACOESSingular")), ex)
			If bTransExterna = False AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try

		' Unlike Salva, errors here are stored rather than thrown from the Catch blocks. The owned
		' connection is therefore released first, and the stored exception is raised afterward.
		If bTransExterna = False Then DBControl.ReleaseDBConnection(oConn)
		If oAplEx Is Nothing = False Then Throw oAplEx
	End Sub
#End Region

End Class
