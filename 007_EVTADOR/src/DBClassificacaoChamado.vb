#Region "Imports"

Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms
Imports TeldeRex.ML
Imports SyleNia
Imports EVTADOR.DBControl
#End Region

''' <summary>
''' Classe de acesso a dados da tabela CLASSIFICACOES_CHAMADOS. 
''' </summary>
''' <remarks>Não altere esta classe. Se tiver necessidade crie uma classe derivada.</remarks>
Public Class DBClassificacaoChamado

	Friend BOClassificacaoChamado As Object

	''' <summary>
	''' Carrega um objeto da classe BOClassificacaoChamado a partir da base de dados. 
	''' </summary>
	''' <param name="obj">Objeto a ser carregado.</param>
	''' <param name="CodClassChamado">Chave primária.</param>
	''' <param name="Trans">IDbTransaction a ser utilizada na conexão com a base de dados.</param>
	''' <returns>True se carregou com sucesso.</returns>
	''' <remarks></remarks>
	Public Shared Function Carrega(ByRef obj As BOClassificacaoChamado, ByVal CodClassChamado As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

		' With a Trans, its connection is reused and the command enlisted in it. Without one, a
		' connection is opened for obj.CurrentDB and released here.
		Dim cn As SqlConnection = Nothing, sql As StringBuilder, excp As ApplicationException = Nothing, dr As SqlDataReader = Nothing, bFound As Boolean = False
		If Trans Is Nothing Then
			Try : cn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception : Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
			End Try
		Else : cn = Trans.Connection
		End If

		Try
			sql = New StringBuilder()
			'Campos a serem retornados. Não altere o T1 e a quebra de linha.
			sql.Append(SqlSelect())
			' COD_CLASS_CHAMADO is the primary key, so at most one row is read. A row locked by
			' another transaction is skipped by READPAST, and the method then returns False.
			sql.Append("WHERE  COD_CLASS_CHAMADO = @COD_CLASS_CHAMADO ")
			Using Cmd As New SqlCommand(sql.ToString, cn)
				Cmd.Parameters.AddWithValue("@COD_CLASS_CHAMADO", CodClassChamado)
				If Not Trans Is Nothing Then Cmd.Transaction = CType(Trans, SqlTransaction)
				dr = Cmd.ExecuteReader
				If dr.Read Then
					bFound = True
					CarregaDR(dr, obj)
				End If
				dr.Close()
			End Using
		Catch ex As Exception
			FechaDataReader(dr)
			' The error is held rather than thrown so that the connection opened here is released
			' first. A caller's connection is never released here.
			excp = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
		End Try

		If Trans Is Nothing Then ReleaseDBConnection(cn)
		If Not excp Is Nothing Then Throw excp
		Return bFound

	End Function

	''' <summary>
	''' Retorna um DataTable com os objetos da base. 
	''' </summary>
	''' <param name="Filtro">Arguemtno do tipo FiltroClassificacaoChamado</param>
	''' <param name="nMaxReg">Número máximo de registros a serem retornados.</param>
	''' <param name="Trans">IDbTransaction a ser utilizada na conexão com a base de dados.</param>
	''' <returns>DataTable com os objetos da base.</returns>
	''' <remarks></remarks>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroClassificacaoChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable

		Dim cn As SqlConnection = Nothing, sql As StringBuilder, excp As ApplicationException = Nothing, bWhere As Boolean = False, dt As New DataTable
		If Trans Is Nothing Then
			Try : cn = GetDBConnection()
			Catch ex As Exception : Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLASSIFICACOESCHAMADOSSingular")), ex)
			End Try
		Else : cn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand
				sql = New StringBuilder
				'Campos a serem retornados. Não altere o T1 e a quebra de linha.
				sql.Append("SELECT	")
				' TOP is added only for nMaxReg > 0, so 0 or a negative value returns every row.
				' The value is formatted into the text, not passed as a parameter.
				If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)

				sql.Append("  COD_CHAMADO ")
				sql.Append("	,COD_CLASS_CHAMADO ")
				sql.Append("	,COD_CLASSIFICACAO ")

				'Tabelas
				sql.Append("FROM	CLASSIFICACOES_CHAMADOS P WITH(READPAST) ")
				' MontaFiltros writes its conditions against the alias P, so the table must keep
				' that alias.
				MontaFiltros(Filtro, sql, Cmd, bWhere)
				' Sorts by COD_CLASSIFICACAO, then COD_CLASS_CHAMADO (columns 3 and 2 of the
				' select list).
				sql.Append(" ORDER BY 3,2 ")
				Cmd.CommandText = sql.ToString
				Cmd.Connection = cn
				If Not Trans Is Nothing Then Cmd.Transaction = CType(Trans, SqlTransaction)
				dt = New DataTable
				Using da As New SqlDataAdapter(Cmd)
					da.Fill(dt)
					da.Dispose()
				End Using
			End Using
		Catch ex As Exception
			excp = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabCLASSIFICACOESCHAMADOSSingular")), ex)
		End Try
		If Trans Is Nothing Then ReleaseDBConnection(cn)
		If Not excp Is Nothing Then Throw excp
		Return dt

	End Function

	''' <summary>
	''' Carrega um objeto da classe BOClassificacaoChamado a partir da base de dados. 
	''' </summary>
	''' <param name="obj">Objeto a ser carregado.</param>
	''' <param name="CodChamado">Primeiro campo da chave AK1.</param>
	''' <param name="CodClassificacao">Segundo campo da chave AK1.</param>
	''' <param name="Trans">IDbTransaction a ser utilizada na conexão com a base de dados.</param>
	''' <returns>True se carregou com sucesso.</returns>
	''' <remarks></remarks>
	Public Shared Function CarregaAK1(ByRef obj As BOClassificacaoChamado, ByVal CodChamado As Nullable(Of Integer), ByVal CodClassificacao As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Object

		Dim cn As SqlConnection = Nothing, sql As StringBuilder, excp As ApplicationException = Nothing, dr As SqlDataReader = Nothing, bFound As Boolean = False
		If Trans Is Nothing Then
			Try : cn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception : Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
			End Try
		Else : cn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlCommand
				sql = New StringBuilder()
				'Campos a serem retornados. Não altere o T1 e a quebra de linha.
				sql.Append(SqlSelect())
				'Campos da Chave
				sql.Append("WHERE  COD_CHAMADO = @COD_CHAMADO ")
				' A CodChamado or CodClassificacao without a value throws on .Value. The catch
				' below wraps that as a load error.
				oCmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado.Value)
				sql.Append("AND  COD_CLASSIFICACAO = @COD_CLASSIFICACAO ")
				oCmd.Parameters.AddWithValue("@COD_CLASSIFICACAO", CodClassificacao.Value)
				oCmd.CommandText = sql.ToString
				oCmd.Connection = cn
				If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlTransaction)
				dr = oCmd.ExecuteReader
				If dr.Read Then
					bFound = True
					CarregaDR(dr, obj)
				End If
				dr.Close() : dr = Nothing
			End Using
		Catch ex As Exception
			FechaDataReader(dr)
			excp = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
		End Try

		If Trans Is Nothing Then ReleaseDBConnection(cn)
		If Not excp Is Nothing Then Throw excp
		Return bFound

	End Function

	''' <summary>
	''' Carrega uma lista de objetos da classe BOClassificacaoChamado a partir da base de dados. 
	''' </summary>
	''' <param name="oList">Referência a uma instância da classe ListBox.</param>
	''' <param name="Filtro">Arguemtno do tipo FiltroClassificacaoChamado</param>
	''' <param name="oExceptionList">Lista com os CodClaccChamado a serem ignorados.</param>
	''' <param name="nMaxReg">Número máximo de registros a serem retornados.</param>
	''' <param name="Trans">IDbTransaction a ser utilizada na conexão com a base de dados.</param>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroClassificacaoChamado, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

		' Fills oList with links matching Filtro and leaves out every COD_CLASS_CHAMADO whose
		' value is an item of oExceptionList. A Nothing or empty exception list adds no condition.
		Dim cn As SqlConnection = Nothing, sql As StringBuilder, excp As ApplicationException = Nothing, dr As SqlDataReader = Nothing, bWhere As Boolean = False
		If Trans Is Nothing Then
			Try : cn = GetDBConnection()
			Catch ex As Exception : Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
			End Try
		Else : cn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand
				sql = New StringBuilder
				'Campos a serem retornados. Não altere o T1 e a quebra de linha.
				sql.Append("SELECT	")
				If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)

				sql.Append("COD_CLASS_CHAMADO, CAST(COD_CHAMADO AS VARCHAR(11)) + ' - ' + CAST(COD_CLASSIFICACAO AS VARCHAR(11)) ")

				'Tabelas
				sql.Append("FROM	CLASSIFICACOES_CHAMADOS AS P ")
				MontaFiltros(Filtro, sql, Cmd, bWhere)

				'SQL com lista de exceção.
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						sql.Append(" WHERE ") : bWhere = True
					Else
						sql.Append(" AND ")
					End If
					' Each excluded item gets its own parameter. For three items the text is "NOT
					' IN ( @Excecao0,@Excecao1,@Excecao2 )". SQL Server allows at most 2100
					' parameters per command, which bounds the list together with the filter
					' parameters.
					sql.Append(" COD_CLASS_CHAMADO NOT IN ( ")
					Dim item As ListItem, sb As New StringBuilder, nExcecao As Integer = 0
					For Each item In oExceptionList.Items
						If sb.Length > 0 Then sb.Append(",")
						sb.Append("@Excecao" & nExcecao)
						Cmd.Parameters.AddWithValue("@Excecao" & nExcecao, item.Value)
						nExcecao += 1
					Next
					sql.Append(sb.ToString)
					sql.Append(" ) ")
				End If
				sql.Append("ORDER BY 2 ")
				Cmd.CommandText = sql.ToString
				Cmd.Connection = cn
				If Not Trans Is Nothing Then Cmd.Transaction = CType(Trans, SqlTransaction)
				dr = Cmd.ExecuteReader
				' The list is cleared only once the reader is open, so a failed query leaves the
				' previous items in place.
				oList.Items.Clear()
				While dr.Read
					oList.Items.Add(New ListItem(Convert.ToString(dr(1)), dr(0)))
				End While
				dr.Close() : dr = Nothing
			End Using
		Catch ex As Exception
			FechaDataReader(dr)
			excp = New ApplicationException(String.Format(Valor("WErroDuranteCargaListaM"), Valor("TabCLASSIFICACOES_CHAMADOSPlural")), ex)
		End Try

		If Trans Is Nothing Then ReleaseDBConnection(cn)
		If Not excp Is Nothing Then Throw excp

	End Sub

	''' <summary>
	''' Carrega uma lista de objetos da classe BOClassificacaoChamado a partir da base de dados. 
	''' </summary>
	''' <param name="oList">Referência a uma instância da classe ListBox.</param>
	''' <param name="CodChamado">Chave composta.</param>
	''' <param name="Filtro">Arguemtno do tipo FiltroClassificacaoChamado</param>
	''' <param name="nMaxReg">Número máximo de registros a serem retornados.</param>
	''' <param name="Trans">IDbTransaction a ser utilizada na conexão com a base de dados.</param>
	''' <param name="UseDB">Identifica qual banco de dados usar.</param>
	Public Shared Sub CarregaListaFKCodChamado(ByVal oList As Object, ByVal CodChamado As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroClassificacaoChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

		' Dentro True lists the classifications linked to CodChamado. Dentro False lists those not
		' linked to it, which are the ones still available to add.
		Dim cn As SqlConnection = Nothing, sql As StringBuilder, excp As ApplicationException = Nothing, dr As SqlDataReader = Nothing, bWhere As Boolean = False
		If Trans Is Nothing Then
			Try : cn = GetDBConnection(UseDB)
			Catch ex As Exception : Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
			End Try
		Else : cn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand
				sql = New StringBuilder
				'Campos a serem retornados. Não altere o T1 e a quebra de linha.
				sql.Append("SELECT	")
				If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)

				sql.Append("P.COD_CLASSIFICACAO, P.NOME ")

				'Tabelas
				sql.Append("FROM	CLASSIFICACOES P ")
				If Dentro Then
					sql.Append(" INNER JOIN CLASSIFICACOES_CHAMADOS F ")
					sql.Append("   ON P.COD_CLASSIFICACAO = F.COD_CLASSIFICACAO ")
				Else
					' The NOT IN subquery opens the WHERE, so bWhere is set and the filters that
					' follow are joined with AND.
					sql.Append(" WHERE   P.COD_CLASSIFICACAO NOT IN ( ")
					sql.Append("     SELECT  COD_CLASSIFICACAO ")
					sql.Append("     FROM    CLASSIFICACOES_CHAMADOS ")
					sql.Append("     WHERE   COD_CHAMADO = @CodChamado ")
					sql.Append(" ) ")
					Cmd.Parameters.AddWithValue("@CodChamado", CodChamado)
					bWhere = True
				End If
				MontaFiltros(Filtro, sql, Cmd, bWhere)

				' The condition on F goes after MontaFiltros because the join must come before any
				' WHERE. It then extends whatever WHERE the filters built.
				If Dentro Then
					If Not bWhere Then
						sql.Append(" WHERE ") : bWhere = True
					Else
						sql.Append(" AND ")
					End If
					sql.Append("	F.COD_CHAMADO = @CodChamado ")
					Cmd.Parameters.AddWithValue("@CodChamado", CodChamado)
				End If

				sql.Append("ORDER BY 2 ")
				Cmd.CommandText = sql.ToString
				Cmd.Connection = cn
				If Not Trans Is Nothing Then Cmd.Transaction = CType(Trans, SqlTransaction)
				dr = Cmd.ExecuteReader
				oList.Items.Clear()
				While dr.Read
					' dr(0), the code, becomes the item's Value. SalvaListaCodChamado reads it
					' back with CInt.
					oList.Items.Add(New ListItem(dr(1), dr(0)))
				End While
				dr.Close() : dr = Nothing
			End Using
		Catch ex As Exception
			FechaDataReader(dr)
			excp = New ApplicationException(String.Format(Valor("WErroDuranteCargaListaM"), Valor("TabCLASSIFICACOES_CHAMADOSPlural")), ex)
		End Try

		If Trans Is Nothing Then ReleaseDBConnection(cn)
		If Not excp Is Nothing Then Throw excp

	End Sub

	''' <summary>
	''' Carrega uma lista de objetos da classe BOClassificacaoChamado a partir da base de dados. 
	''' </summary>
	''' <param name="oList">Referência a uma instância da classe ListBox.</param>
	''' <param name="CodClassificacao">Chave composta.</param>
	''' <param name="Filtro">Arguemtno do tipo FiltroClassificacaoChamado</param>
	''' <param name="nMaxReg">Número máximo de registros a serem retornados.</param>
	''' <param name="Trans">IDbTransaction a ser utilizada na conexão com a base de dados.</param>
	Public Shared Sub CarregaListaFKCodClassificacao(ByVal oList As Object, ByVal CodClassificacao As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroClassificacaoChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

		Dim cn As SqlConnection = Nothing, sql As StringBuilder, excp As ApplicationException = Nothing, dr As SqlDataReader = Nothing, bWhere As Boolean = False
		If Trans Is Nothing Then
			Try : cn = GetDBConnection()
			Catch ex As Exception : Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
			End Try
		Else : cn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand
				sql = New StringBuilder
				'Campos a serem retornados. Não altere o T1 e a quebra de linha.
				sql.Append("SELECT	")
				If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)

				sql.Append("P.COD_CHAMADO, P.COD_CHAMADO ")

				'Tabelas
				sql.Append("FROM	CHAMADOS P ")
				' Dentro True lists the calls linked to CodClassificacao through the join.
				If Dentro Then
					sql.Append(" INNER JOIN CLASSIFICACOES_CHAMADOS F ")
					sql.Append("   ON P.COD_CHAMADO = F.COD_CHAMADO ")
				Else
					sql.Append(" WHERE   P.COD_CHAMADO NOT IN ( ")
					sql.Append("     SELECT  COD_CHAMADO ")
					sql.Append("     FROM    CLASSIFICACOES_CHAMADOS ")
					sql.Append("     WHERE   COD_CLASSIFICACAO = @CodClassificacao ")
					sql.Append(" ) ")
					Cmd.Parameters.AddWithValue("@CodClassificacao", CodClassificacao)
					bWhere = True
				End If
				MontaFiltros(Filtro, sql, Cmd, bWhere)

				If Dentro Then
					If Not bWhere Then
						sql.Append(" WHERE ") : bWhere = True
					Else
						sql.Append(" AND ")
					End If
					sql.Append("	F.COD_CLASSIFICACAO = @CodClassificacao ")
					Cmd.Parameters.AddWithValue("@CodClassificacao", CodClassificacao)
				End If

				sql.Append("ORDER BY 2 ")
				Cmd.CommandText = sql.ToString
				Cmd.Connection = cn
				If Not Trans Is Nothing Then Cmd.Transaction = CType(Trans, SqlTransaction)
				dr = Cmd.ExecuteReader
				oList.Items.Clear()
				While dr.Read
					oList.Items.Add(New ListItem(dr(1), dr(0)))
				End While
				dr.Close() : dr = Nothing
			End Using
		Catch ex As Exception
			FechaDataReader(dr)
			excp = New ApplicationException(String.Format(Valor("WErroDuranteCargaListaM"), Valor("TabCLASSIFICACOES_CHAMADOSPlural")), ex)
		End Try

		If Trans Is Nothing Then ReleaseDBConnection(cn)
		If Not excp Is Nothing Then Throw excp

	End Sub

#Region "Relacionamento"
	''' <summary>
	''' Makes the stored classifications of CodChamado equal the Values in oList: missing ones are
	''' inserted and extra ones deleted. All reads and writes run in one transaction, so any failure
	''' rolls back every change.
	''' </summary>
	Public Shared Sub SalvaListaCodChamado(ByVal oList As Object, ByVal CodChamado As Nullable(Of Integer))

		Dim cn As SqlConnection = Nothing, excp As ApplicationException = Nothing,
		 oListBox As New ListBox, aItem As ListItem, aDestino() As Integer,
		 aOrigem() As Integer, i As Integer = 0, j As Integer = 0, bFound As Boolean = False,
		 aTemp As ArrayList, Trans As SqlTransaction = Nothing

		Try : cn = GetDBConnection()
		Catch ex As Exception : Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
		End Try

		Try
			'### Cria Transacao
			Trans = cn.BeginTransaction
			'### Guarda original e destino
			'### CodClassificacao
			CarregaListaFKCodChamado(oListBox, CodChamado, True, Nothing, 0, Trans)
			' The current links are read through Trans, so they are read on the same connection
			' and transaction that is about to change them.
			aTemp = New ArrayList
			For Each aItem In oListBox.Items
				aTemp.Add(CInt(aItem.Value))
			Next
			' Both arrays must be in ascending order for the merge below. Without sorting,
			' matching links would be deleted and inserted again.
			aTemp.Sort()
			aOrigem = aTemp.ToArray(GetType(Integer))
			aTemp = New ArrayList
			' Every chosen Value must convert with CInt. A non-numeric Value throws and rolls back
			' the whole list.
			For Each aItem In oList.Items
				aTemp.Add(CInt(aItem.Value))
			Next
			aTemp.Sort()
			aDestino = aTemp.ToArray(GetType(Integer))
			'### Verifica diferença
			While i < aDestino.Length
				' Two-pointer merge over sorted arrays. Example: aOrigem {2,5,7}, aDestino {5,9}.
				' 2 < 5 is deleted, 5 matches, 7 < 9 is deleted, and 9 is inserted. The result is
				' {5,9}.
				bFound = False
				While Not bFound And j < aOrigem.Length
					' The chosen value is smaller than the current stored one, so it is not
					' stored. j stays put so the same stored value is compared with the next
					' chosen one.
					If aDestino(i) < aOrigem(j) Then
						Exit While
					ElseIf aDestino(i) = aOrigem(j) Then
						bFound = True
					Else
						' The stored value is smaller than every remaining chosen value, so it is
						' no longer wanted and is deleted.
						Dim aDados As New BOClassificacaoChamado
						If aDados.CarregaAK1(CodChamado, aOrigem(j), Trans) Then
							aDados.Remove(Trans)
						End If
					End If
					' j also moves past a match. A value repeated in oList therefore finds no
					' stored match the second time and is inserted again.
					j += 1
				End While
				' No stored value matched, so the link is inserted. Salva gets Trans and does not
				' commit on its own.
				If Not bFound Then
					Dim aDados As New BOClassificacaoChamado
					aDados.CodChamado = CodChamado
					aDados.CodClassificacao = aDestino(i)
					aDados.Salva(Trans)
				End If
				i += 1
			End While
			'### Tem mais registros na lista original
			While j < aOrigem.Length
				' Stored values beyond the last chosen one were not chosen and are deleted.
				Dim aDados As New BOClassificacaoChamado
				If aDados.CarregaAK1(CodChamado, aOrigem(j), Trans) Then
					aDados.Remove(Trans)
				End If
				j += 1
			End While
			'### Finaliza Transacao
			Trans.Commit()
		Catch ex As Exception
			excp = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoListaM"), Valor("TabCLASSIFICACOES_CHAMADOSPlural")), ex)
			' In a single-line If, every statement after Then, joined by colons, runs only when
			' Trans exists.
			If Not Trans Is Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
		Finally
			ReleaseDBConnection(cn)
		End Try
		If Not excp Is Nothing Then Throw excp

	End Sub

	''' <summary>
	''' Same merge as SalvaListaCodChamado with the roles swapped: the list holds call codes and
	''' CodClassificacao is fixed.
	''' </summary>
	Public Shared Sub SalvaListaCodClassificacao(ByVal oList As Object, ByVal CodClassificacao As Nullable(Of Integer))

		Dim cn As SqlConnection = Nothing, excp As ApplicationException = Nothing,
		 oListBox As New ListBox, aItem As ListItem, aDestino() As Integer,
		 aOrigem() As Integer, i As Integer = 0, j As Integer = 0, bFound As Boolean = False,
		 aTemp As ArrayList, Trans As SqlTransaction = Nothing

		Try : cn = GetDBConnection()
		Catch ex As Exception : Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
		End Try

		Try
			'### Cria Transacao
			Trans = cn.BeginTransaction
			'### Guarda original e destino
			'### CodChamado
			CarregaListaFKCodClassificacao(oListBox, CodClassificacao, True, Nothing, 0, Trans)
			aTemp = New ArrayList
			For Each aItem In oListBox.Items
				aTemp.Add(CInt(aItem.Value))
			Next
			aTemp.Sort()
			aOrigem = aTemp.ToArray(GetType(Integer))
			aTemp = New ArrayList
			For Each aItem In oList.Items
				aTemp.Add(CInt(aItem.Value))
			Next
			aTemp.Sort()
			aDestino = aTemp.ToArray(GetType(Integer))
			'### Verifica diferença
			While i < aDestino.Length
				bFound = False
				While Not bFound And j < aOrigem.Length
					If aDestino(i) < aOrigem(j) Then
						Exit While
					ElseIf aDestino(i) = aOrigem(j) Then
						bFound = True
					Else
						Dim aDados As New BOClassificacaoChamado
						' CarregaAK1 takes the call first, so the stored code goes in the first
						' argument here.
						If aDados.CarregaAK1(aOrigem(j), CodClassificacao, Trans) Then
							aDados.Remove(Trans)
						End If
					End If
					j += 1
				End While
				If Not bFound Then
					Dim aDados As New BOClassificacaoChamado
					aDados.CodClassificacao = CodClassificacao
					aDados.CodChamado = aDestino(i)
					aDados.Salva(Trans)
				End If
				i += 1
			End While
			'### Tem mais registros na lista original
			While j < aOrigem.Length
				Dim aDados As New BOClassificacaoChamado
				If aDados.CarregaAK1(aOrigem(j), CodClassificacao, Trans) Then
					aDados.Remove(Trans)
				End If
				j += 1
			End While
			'### Finaliza Transacao
			Trans.Commit()
		Catch ex As Exception
			excp = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoListaM"), Valor("TabCLASSIFICACOES_CHAMADOSPlural")), ex)
			If Not Trans Is Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
		Finally
			ReleaseDBConnection(cn)
		End Try
		If Not excp Is Nothing Then Throw excp

	End Sub

#End Region

	''' <summary>
	''' Insere parâmetros de filtro ao comando SQL.
	''' </summary>
	''' <param name="Filtro">Arguemtno do tipo FiltroClassificacaoChamado</param>
	''' <param name="sb">Comando SQL</param>
	''' <param name="oCmd">Objeto SqlCommand</param>
	''' <param name="bWhere">True se já houve cláusula WHERE no comando.</param>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroClassificacaoChamado, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

		' A Nothing filter adds no condition. Each value that is set adds one AND-joined
		' condition, and the I/F pairs are inclusive bounds. Example: CodChamadoI 10 and
		' CodChamadoF 20 keep calls 10 to 20.
		If Not Filtro Is Nothing Then
			If Filtro.CodChamado.HasValue Then
				' bWhere is ByRef, so the caller learns whether a WHERE now exists. Callers that
				' already wrote a WHERE pass True.
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHAMADO = @CodChamado ")
				oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
			End If
			If Filtro.CodChamadoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
				oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
			End If
			If Filtro.CodChamadoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
				oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
			End If
			If Filtro.CodClassChamado.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CLASS_CHAMADO = @CodClassChamado ")
				oCmd.Parameters.AddWithValue("@CodClassChamado", Filtro.CodClassChamado.Value)
			End If
			If Filtro.CodClassChamadoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CLASS_CHAMADO >= @CodClassChamadoI ")
				oCmd.Parameters.AddWithValue("@CodClassChamadoI", Filtro.CodClassChamadoI.Value)
			End If
			If Filtro.CodClassChamadoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CLASS_CHAMADO <= @CodClassChamadoF ")
				oCmd.Parameters.AddWithValue("@CodClassChamadoF", Filtro.CodClassChamadoF.Value)
			End If
			If Filtro.CodClassificacao.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CLASSIFICACAO = @CodClassificacao ")
				oCmd.Parameters.AddWithValue("@CodClassificacao", Filtro.CodClassificacao.Value)
			End If
			If Filtro.CodClassificacaoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CLASSIFICACAO >= @CodClassificacaoI ")
				oCmd.Parameters.AddWithValue("@CodClassificacaoI", Filtro.CodClassificacaoI.Value)
			End If
			If Filtro.CodClassificacaoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ") : bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_CLASSIFICACAO <= @CodClassificacaoF ")
				oCmd.Parameters.AddWithValue("@CodClassificacaoF", Filtro.CodClassificacaoF.Value)
			End If
		End If

	End Sub

	''' <summary>
	''' Retorna o comando SQL do Select a ser utilizado.
	''' </summary>
	''' <returns>String contendo o inicio do comando SQL.</returns>
	Protected Shared Function SqlSelect() As String

		' READPAST skips rows locked by other transactions instead of waiting for them, so rows
		' being changed elsewhere are absent from the result.
		Dim sql As New StringBuilder
		'Campos a serem retornados. Não altere o T1 e a quebra de linha.
		sql.Append("SELECT	COD_CHAMADO ")
		sql.Append("	,COD_CLASS_CHAMADO ")
		sql.Append("	,COD_CLASSIFICACAO ")

		'Tabelas
		sql.Append("FROM	CLASSIFICACOES_CHAMADOS P WITH(READPAST) ")
		Return sql.ToString

	End Function

	''' <summary>
	''' Preenche os dados de um objeto com os dados retornados do banco de dados.
	''' </summary>
	''' <param name="oDR">SqlDataReader posicionado na linha a ser carregada.</param>
	''' <param name="obj">Instância da classe BOClassificacaoChamado.</param>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOClassificacaoChamado)

		If oDR("COD_CHAMADO") IsNot System.DBNull.Value Then
			' DirectCast unboxes the column straight into Integer?, so it works only while the
			' column is an SQL int.
			obj._CodChamado = DirectCast(oDR("COD_CHAMADO"), Integer?)
		Else
			obj._CodChamado = Nothing
		End If
		If oDR("COD_CLASS_CHAMADO") IsNot System.DBNull.Value Then
			obj._CodClassChamado = DirectCast(oDR("COD_CLASS_CHAMADO"), Integer?)
		Else
			obj._CodClassChamado = Nothing
		End If
		If oDR("COD_CLASSIFICACAO") IsNot System.DBNull.Value Then
			obj._CodClassificacao = DirectCast(oDR("COD_CLASSIFICACAO"), Integer?)
		Else
			obj._CodClassificacao = Nothing
		End If

	End Sub

	''' <summary>
	''' Salva dados de um objeto na base de dados.
	''' </summary>
	''' <param name="obj">Instância da classe BOClassificacaoChamado.</param>
	''' <param name="Trans">IDbTransaction a ser usada na conexão com a base</param>
	''' <remarks></remarks>
	Public Shared Sub Salva(ByRef obj As BOClassificacaoChamado, Optional ByVal Trans As Object = Nothing)

		' bExternalTrans is True when the caller passed a transaction. Then this method neither commits,
		' rolls back nor releases the connection; the caller owns all three.
		Dim cn As SqlConnection = Nothing, sql As StringBuilder, excp As ApplicationException = Nothing, bExternalTrans As Boolean
		If Trans Is Nothing Then
			bExternalTrans = False
			Try : cn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception : Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
			End Try
		Else
			bExternalTrans = True
			cn = Trans.Connection
		End If
		Try
			If Not bExternalTrans Then Trans = cn.BeginTransaction
			Using oCmd As New SqlCommand
				oCmd.Connection = cn
				oCmd.Transaction = CType(Trans, SqlTransaction)
				sql = New StringBuilder
				Dim bInsert As Boolean
				' A missing key means a new row. SaveAs also inserts, even when a key is present.
				If Not obj._CodClassChamado.HasValue Or (obj.SaveAs And obj._CodClassChamado.HasValue) Then
					bInsert = True
					sql.Append("INSERT INTO CLASSIFICACOES_CHAMADOS( ")
					sql.Append("	COD_CHAMADO ")
					sql.Append("	,COD_CLASSIFICACAO ")
					sql.Append(") VALUES ( ")
					sql.Append("	@COD_CHAMADO ")
					sql.Append("	,@COD_CLASSIFICACAO ")
					sql.Append(") ")
					'### Clonagem
					If obj.SaveAs AndAlso obj._CodClassChamado.HasValue Then
						' A clone with a code inserts with its existing COD_CLASS_CHAMADO, so the
						' identity is not read back afterwards. With no code it stays a plain insert.
						bInsert = False
						' ",COD_CLASSIFICACAO" does not occur inside ",@COD_CLASSIFICACAO" because
						' of the @. Each Replace therefore changes only its own list.
						sql.Replace(",COD_CLASSIFICACAO", ",COD_CLASSIFICACAO ,COD_CLASS_CHAMADO ")
						sql.Replace(",@COD_CLASSIFICACAO", ",@COD_CLASSIFICACAO ,@COD_CLASS_CHAMADO ")
					End If
				Else
					bInsert = False
					sql.Append("UPDATE CLASSIFICACOES_CHAMADOS SET ")
					sql.Append("	COD_CHAMADO = @COD_CHAMADO ")
					sql.Append("	,COD_CLASSIFICACAO = @COD_CLASSIFICACAO ")
					sql.Append("WHERE	COD_CLASS_CHAMADO = @COD_CLASS_CHAMADO ")
					oCmd.Parameters.AddWithValue("@COD_CLASS_CHAMADO", obj._CodClassChamado.Value)
				End If

				'#### Clonagem com PK
				If obj.SaveAs Then
					If obj._CodClassChamado.HasValue Then
						oCmd.Parameters.AddWithValue("@COD_CLASS_CHAMADO", obj._CodClassChamado.Value)
					End If
				End If
				If obj._CodChamado.HasValue Then
					oCmd.Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
				Else
					' Typed as Int so a missing value is sent as an int NULL.
					oCmd.Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
					oCmd.Parameters("@COD_CHAMADO").Value = System.DBNull.Value
				End If
				If obj._CodClassificacao.HasValue Then
					oCmd.Parameters.AddWithValue("@COD_CLASSIFICACAO", obj._CodClassificacao.Value)
				Else
					oCmd.Parameters.Add("@COD_CLASSIFICACAO", SqlDbType.Int)
					oCmd.Parameters("@COD_CLASSIFICACAO").Value = System.DBNull.Value
				End If
				oCmd.CommandText = sql.ToString
				' Zero rows affected means no row had this COD_CLASS_CHAMADO, and this is reported
				' as data changed elsewhere.
				If oCmd.ExecuteNonQuery = 0 Then
					excp = New ApplicationException(String.Format(Valor("WDadoAlteradoM"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")))
					If Not bExternalTrans Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
					' Leaving the Try with GoTo still runs Finally, so the connection is released
					' before the exception is thrown at Final.
					GoTo Final
				End If
				If bInsert Then
					oCmd.Parameters.Clear()
					' @@IDENTITY is read on the same connection, right after the insert, before
					' any other insert on it.
					oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodClassChamado = CInt(oCmd.ExecuteScalar)
				End If
			End Using
			If Not bExternalTrans Then Trans.Commit() : Trans.Dispose() : Trans = Nothing
		Catch ex As SqlException
			' 2601 and 2627 are SQL Server duplicate-key errors. They are reported as a repeated
			' call and classification pair.
			If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				excp = New ApplicationException(String.Format(Valor("WErroJaCadastradoM"), Valor("TabCLASSIFICACOES_CHAMADOSSingular"), String.Format("{0} {1},{2}.", Valor("WNaoPodeHaverRepeticaoEntre"), Valor("frmClassificacoesChamadosColCOD_CHAMADO"), Valor("frmClassificacoesChamadosColCOD_CLASSIFICACAO"))), ex)
			Else
				excp = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDo"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
			End If
			If Not bExternalTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
			' Throwing here still runs Finally, which releases a connection this method opened.
			Throw excp
		Catch ex As Exception
			excp = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDo"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
			If Not bExternalTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
			Throw excp
		Finally
			If Not bExternalTrans Then
				ReleaseDBConnection(cn)
			End If
		End Try
Final:
		If Not excp Is Nothing Then Throw excp

	End Sub

	''' <summary>
	''' Remove um objeto da classe BOClassificacaoChamado a partir da base de dados. 
	''' </summary>
	''' <param name="obj">Objeto a ser removido.</param>
	Public Shared Sub Remove(ByRef obj As BOClassificacaoChamado, Optional ByVal Trans As Object = Nothing)

		' Deletes by COD_CLASS_CHAMADO. An object without a key throws on .Value and is reported
		' as a removal error.
		Dim cn As SqlConnection = Nothing, sql As StringBuilder, excp As ApplicationException = Nothing, bExternalTrans As Boolean
		If Trans Is Nothing Then
			bExternalTrans = False
			Try : cn = GetDBConnection(obj.CurrentDB)
			Catch ex As Exception : Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
			End Try
		Else
			bExternalTrans = True
			cn = Trans.Connection
		End If
		Try
			If Not bExternalTrans Then Trans = cn.BeginTransaction
			Using oCmd As New SqlCommand
				oCmd.Connection = cn
				oCmd.Transaction = CType(Trans, SqlTransaction)
				sql = New StringBuilder
				sql.Append("DELETE FROM CLASSIFICACOES_CHAMADOS ")
				sql.Append("WHERE	COD_CLASS_CHAMADO = @COD_CLASS_CHAMADO ")
				oCmd.Parameters.AddWithValue("@COD_CLASS_CHAMADO", obj._CodClassChamado.Value)
				oCmd.CommandText = sql.ToString
				' The affected row count is not checked, so removing a row that no longer exists
				' gives no error.
				oCmd.ExecuteNonQuery()
			End Using
			If Not bExternalTrans Then Trans.Commit() : Trans.Dispose() : Trans = Nothing
		Catch ex As SqlException
			' 547 is the SQL Server constraint-conflict error. It is reported as a dependency that
			' blocks the removal.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				excp = New ApplicationException(String.Format(Valor("WErroDependenciaM"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
			Else
				excp = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDo"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
			End If
			If Not bExternalTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
		Catch ex As Exception
			excp = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDo"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
			If Not bExternalTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
		End Try
		If Not bExternalTrans Then
			ReleaseDBConnection(cn)
		End If
		If Not excp Is Nothing Then Throw excp

	End Sub

	''' <summary>
	''' Retorna o último identity gerado. 
	''' </summary>
	''' <returns>Último identity gerado.</returns>
	''' <remarks></remarks>
	Public Shared Function GetIdentity() As Integer
		' Inserts one sample row inside a transaction, reads the identity it got, and then always
		' rolls back. No row remains.
		Dim cn As SqlConnection = Nothing, sql As StringBuilder, excp As ApplicationException = Nothing,
		 Trans As Object = Nothing, nRet As Integer = 0

		Try : cn = GetDBConnection()
		Catch ex As Exception : Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
		End Try
		Try
			Trans = cn.BeginTransaction
			sql = New StringBuilder
			sql.Append("insert into CLASSIFICACOES_CHAMADOS (COD_CHAMADO, cod_classificacao) ")
			sql.Append("select top 1 c.cod_chamado, cl.cod_classificacao from chamados c, CLASSIFICACOES cl ")
			sql.Append("where not exists (select 1 from CLASSIFICACOES_CHAMADOS x where x.cod_chamado = c.cod_chamado and x.cod_classificacao = cl.cod_classificacao) ")
			Using oCmd As New SqlCommand
				oCmd.Connection = cn
				oCmd.Transaction = CType(Trans, SqlTransaction)
				oCmd.CommandText = sql.ToString
				With oCmd
					.ExecuteNonQuery()
					.Parameters.Clear()
					.CommandText = "SELECT @@IDENTITY"
					nRet = CInt(oCmd.ExecuteScalar)
				End With
			End Using
		Catch ex As Exception
			excp = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDo"), Valor("TabCLASSIFICACOES_CHAMADOSSingular")), ex)
		End Try
		' SQL Server does not roll back identity values, so each call uses up the value it
		' returns.
		Trans.Rollback() : Trans.Dispose() : ReleaseDBConnection(cn)
		If Not excp Is Nothing Then Throw excp
		Return nRet
	End Function

	''' <summary>
	''' Retorna um array de BOClassificacaoChamado de objetos a partir da base de dados obedecendo ao filtro especificado. 
	''' </summary>
	''' <param name="Filtro">Arguemtno do tipo FiltroClassificacaoChamado</param>
	''' <param name="nMaxReg">Número máximo de registros a serem retornados.</param>
	''' <param name="UseDB">Identifica qual banco de dados usar.</param>
	''' <returns>Array de BOClassificacaoChamado.</returns>
	''' <remarks></remarks>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroClassificacaoChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOClassificacaoChamado()

		' The query has no ORDER BY, so row order is not guaranteed.
		Dim cn As SqlConnection = Nothing, sql As StringBuilder, excp As ApplicationException = Nothing, dr As SqlDataReader = Nothing, bWhere As Boolean = False, aList As New ArrayList
		If Trans Is Nothing Then
			Try : cn = GetDBConnection(UseDB)
			Catch ex As Exception : Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCHAMADOSSingular")), ex)
			End Try
		Else : cn = Trans.Connection
		End If

		Try
			Using Cmd As New SqlCommand
				sql = New StringBuilder
				sql.Append(SqlSelect)
				If nMaxReg > 0 Then sql.Insert(7, String.Format("TOP {0} ", nMaxReg))
				MontaFiltros(Filtro, sql, Cmd, bWhere)
				Cmd.CommandText = sql.ToString
				Cmd.Connection = cn
				If Not Trans Is Nothing Then Cmd.Transaction = CType(Trans, SqlTransaction)
				dr = Cmd.ExecuteReader
				While dr.Read
					Dim oObj As New BOClassificacaoChamado
					CarregaDR(dr, oObj)
					aList.Add(oObj)
				End While
				dr.Close() : dr = Nothing
			End Using
		Catch ex As Exception
			FechaDataReader(dr)
			excp = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabCHAMADOSSingular")), ex)
		End Try

		If Trans Is Nothing Then ReleaseDBConnection(cn)
		If Not excp Is Nothing Then Throw excp
		' No matching rows gives an empty array, never Nothing.
		Return aList.ToArray(GetType(BOClassificacaoChamado))

	End Function

End Class
