' Reads and writes rows of TIPOS_VEICULOS_TIPOS_EQUIPES, which pair a vehicle type code with a
' team type code under its own COD_TVTE key, and keeps the full set of pairs for one vehicle type
' or one team type in step with a list. Queries are built from SqlSelect or a hand-written column
' list, extended by MontaFiltros and, for row loads, mapped onto the business object by CarregaDR.
' Each method either opens its own connection through DBControl and releases it at the end, or
' runs on the connection of a passed transaction and leaves that connection open for the caller.
' Failures are wrapped in ApplicationException, kept aside and rethrown only after the connection
' has been released.
Imports System
Imports System.Collections
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex

Public Class DBTipoVeiculoTipoEquipe

	Friend BOTipoVeiculoTipoEquipe As Object

	''' <summary>
	''' Loads one row by COD_TVTE into obj and returns True, or returns False and leaves obj
	''' unchanged when no row matches.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOTipoVeiculoTipoEquipe, ByVal CodTipoVeiculoTipoEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim _oConn As SqlConnection
		Dim _sSQL As StringBuilder
		Dim _oApplicationException As ApplicationException = Nothing
		Dim _oDR As SqlDataReader = Nothing
		Dim _bFound As Boolean = False
		_oConn = Nothing
		' With no transaction the connection comes from the database obj points to; with one,
		' Trans is late-bound and its Connection is reused, so the command must also join that
		' transaction.
		If Trans Is Nothing Then
			Try
				_oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch _Ex As Exception
				Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
			End Try
		Else
			_oConn = Trans.Connection()
		End If
		Try
			_sSQL = New StringBuilder
			_sSQL.Append(SqlSelect)
			' SqlSelect ends with the table alias and a space, so the WHERE text can be appended
			' directly; the key goes in as a parameter rather than as literal text.
			_sSQL.Append("WHERE  COD_TVTE = @COD_TVTE ")
			Using _oCmd As New SqlCommand(_sSQL.ToString, _oConn)
				_oCmd.Parameters.AddWithValue("@COD_TVTE", CodTipoVeiculoTipoEquipe)
				If Not Trans Is Nothing Then
					_oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
				End If
				_oDR = _oCmd.ExecuteReader
				' Only the first row is read; COD_TVTE identifies a single row, so further rows
				' are not expected.
				If _oDR.Read Then
					_bFound = True
					CarregaDR(_oDR, obj)
				End If
				_oDR.Close()
			End Using
		Catch _Ex As Exception
			DBControl.FechaDataReader(_oDR)
			_oApplicationException = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
		End Try
		' A connection taken from a caller's transaction is left open because the caller still
		' owns it.
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(_oConn)
		If Not _oApplicationException Is Nothing Then
			Throw _oApplicationException
		End If
		Return _bFound
	End Function

	''' <summary>
	''' Loads a row by its vehicle type and team type pair, the same way Carrega does, and reports
	''' whether a row was found.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOTipoVeiculoTipoEquipe, ByVal CodTipoVeiculo As Nullable(Of System.Int32), ByVal CodTipoEquipe As Nullable(Of System.Int32), Optional ByVal Trans As Object = Nothing)
		Dim _oConn As SqlConnection
		Dim _sSQL As StringBuilder
		Dim _oApplicationException As ApplicationException = Nothing
		Dim _oDR As SqlDataReader = Nothing
		Dim _bFound As Boolean = False
		_oConn = Nothing
		If Trans Is Nothing Then
			Try
				_oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch _Ex As Exception
				Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
			End Try
		Else
			_oConn = Trans.Connection()
		End If
		Try
			Using _oCmd As New SqlCommand
				_sSQL = New StringBuilder
				_sSQL.Append(SqlSelect)
				_sSQL.Append("WHERE  COD_TIPO_VEICULO = @COD_TIPO_VEICULO ")
				' Both codes are unwrapped with .Value, so each must be set; an empty Nullable
				' throws before the query runs and surfaces as the load error below.
				_oCmd.Parameters.AddWithValue("@COD_TIPO_VEICULO", CodTipoVeiculo.Value)
				_sSQL.Append("AND  COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")
				_oCmd.Parameters.AddWithValue("@COD_TIPO_EQUIPE", CodTipoEquipe.Value)
				_oCmd.CommandText = _sSQL.ToString
				_oCmd.Connection = _oConn
				If Not Trans Is Nothing Then
					_oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
				End If
				_oDR = _oCmd.ExecuteReader
				If _oDR.Read Then
					_bFound = True
					CarregaDR(_oDR, obj)
				End If
				_oDR.Close()
				_oDR = Nothing
			End Using
		Catch _Ex As Exception
			DBControl.FechaDataReader(_oDR)
			_oApplicationException = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(_oConn)
		If Not _oApplicationException Is Nothing Then
			Throw _oApplicationException
		End If
		Return _bFound
	End Function

	''' <summary>
	''' Returns every row that passes the filter as a new business object, optionally capped at
	''' nMaxReg rows, in an array that is empty when nothing matches.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroTipoVeiculoTipoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTipoVeiculoTipoEquipe()
		Dim _oConn As SqlConnection
		Dim _sSQL As StringBuilder
		Dim _oApplicationException As ApplicationException = Nothing
		Dim _oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim _alArray As New ArrayList
		Dim _obj As BOTipoVeiculoTipoEquipe
		_oConn = Nothing
		If Trans Is Nothing Then
			Try
				' This method and the list loaders below always open the Producao database, since
				' there is no business object to supply CurrentDB.
				_oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch _Ex As Exception
				Throw New System.ApplicationException("TipoVeiculo Região: Erro durante a conexão com o banco de dados. ", _Ex)
			End Try
		Else
			_oConn = Trans.Connection()
		End If
		Try
			Using _oCmd As New SqlCommand
				_sSQL = New StringBuilder
				_sSQL.Append(SqlSelect)
				' The replacement runs before MontaFiltros, so only the single SELECT from
				' SqlSelect is touched; for example nMaxReg = 50 turns it into SELECT TOP 50
				' followed by the column list. Zero or a negative value means no cap.
				If nMaxReg > 0 Then
					_sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If
				MontaFiltros(Filtro, _sSQL, _oCmd, bWhere)
				_oCmd.CommandText = _sSQL.ToString
				_oCmd.Connection = _oConn
				If Not Trans Is Nothing Then
					_oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
				End If
				_oDR = _oCmd.ExecuteReader
				' A fresh object per row is needed because CarregaDR overwrites all three fields
				' of the object it is given.
				While _oDR.Read
					_obj = New BOTipoVeiculoTipoEquipe
					CarregaDR(_oDR, _obj)
					_alArray.Add(_obj)
				End While
				_oDR.Close()
				_oDR = Nothing
			End Using
		Catch _Ex As Exception
			DBControl.FechaDataReader(_oDR)
			_oApplicationException = New System.ApplicationException("Erro durante a carga do array de TipoVeiculos regioes . ", _Ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(_oConn)
		If Not _oApplicationException Is Nothing Then
			Throw _oApplicationException
		End If
		' ArrayList.ToArray with the element type produces a typed array, which the cast then
		' exposes as BOTipoVeiculoTipoEquipe().
		Return DirectCast(_alArray.ToArray(GetType(BOTipoVeiculoTipoEquipe)), BOTipoVeiculoTipoEquipe())
	End Function

	''' <summary>
	''' Fills oList with one item per pair, labelled as the two codes joined by a comma, skipping
	''' every COD_TVTE that appears as a value in oExceptionList. Any existing items in oList are
	''' cleared first.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoVeiculoTipoEquipe, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		Dim _oConn As SqlConnection
		Dim _sSQL As StringBuilder
		Dim _oApplicationException As ApplicationException = Nothing
		Dim _oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		_oConn = Nothing
		If Trans Is Nothing Then
			Try
				_oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch _Ex As Exception
				Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
			End Try
		Else
			_oConn = Trans.Connection()
		End If
		Try
			Using _oCmd As New SqlCommand
				_sSQL = New StringBuilder
				' The column list is written by hand rather than taken from SqlSelect, so TOP can
				' be placed right after SELECT; the table is aliased P because MontaFiltros writes
				' its conditions against P.
				_sSQL.Append("SELECT" & vbTab)
				If nMaxReg > 0 Then _sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				' Column 0 is the key and column 1 the label; for vehicle type 3 and team type 12
				' the label is "3, 12".
				_sSQL.Append("COD_TVTE, CAST(COD_TIPO_VEICULO AS VARCHAR(10)) + ', ' + CAST(COD_TIPO_EQUIPE AS VARCHAR(10)) ")
				_sSQL.Append("FROM" & vbTab & "TIPOS_VEICULOS_TIPOS_EQUIPES AS P ")
				' MontaFiltros sets bWhere when it writes WHERE, so the exclusion below knows
				' whether to start with WHERE or AND.
				MontaFiltros(Filtro, _sSQL, _oCmd, bWhere)
				' An exception list that is Nothing or empty adds no clause, so all filtered rows
				' are returned.
				If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
					If Not bWhere Then
						_sSQL.Append(" WHERE ")
						bWhere = True
					Else
						_sSQL.Append(" AND ")
					End If
					_sSQL.Append(" COD_TVTE NOT IN ( ")
					Dim _oSQL As New StringBuilder
					Dim _nParam As Integer = 0
					' Each excluded value gets its own numbered parameter; three items give NOT IN
					' ( @EXC0,@EXC1,@EXC2 ), which keeps the values out of the SQL text.
					For Each _oItem As SyleNia.ListItem In oExceptionList.Items
						If _oSQL.Length > 0 Then
							_oSQL.Append(",")
						End If
						_oSQL.Append("@EXC" & _nParam.ToString)
						_oCmd.Parameters.AddWithValue("@EXC" & _nParam.ToString, _oItem.Value)
						_nParam += 1
					Next
					_sSQL.Append(_oSQL.ToString)
					_sSQL.Append(" ) ")
				End If
				' Sorting is by the text label, so "10, 1" comes before "2, 1".
				_sSQL.Append("ORDER BY 2 ")
				_oCmd.CommandText = _sSQL.ToString
				_oCmd.Connection = _oConn
				If Not Trans Is Nothing Then
					_oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
				End If
				_oDR = _oCmd.ExecuteReader
				' The target list is cleared only after the query has run, so a failing query
				' leaves its old items in place.
				oList.Items.Clear()
				While _oDR.Read
					' Each item is built from column 1 (the label) and column 0 (the code), and
					' the save methods read the code back through Value.
					oList.Items.Add(New SyleNia.ListItem(CStr(_oDR.Item(1)), CStr(_oDR.Item(0))))
				End While
				_oDR.Close()
				_oDR = Nothing
			End Using
		Catch _Ex As Exception
			DBControl.FechaDataReader(_oDR)
			_oApplicationException = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESPlural")), _Ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(_oConn)
		If Not _oApplicationException Is Nothing Then
			Throw _oApplicationException
		End If
	End Sub

	''' <summary>
	''' Lists team types from TIPOS_EQUIPES, showing their code and name. When Dentro is True it
	''' lists those linked to CodTipoVeiculo; when False it lists those not linked to it.
	''' SalvaListaCodTipoVeiculo uses the True form to read the current links.
	''' </summary>
	Public Shared Sub CarregaListaFKCodTipoVeiculo(ByVal oList As Object, ByVal CodTipoVeiculo As Nullable(Of System.Int32), ByVal Dentro As Boolean, ByVal Filtro As FiltroTipoVeiculoTipoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		Dim _oConn As SqlConnection
		Dim _sSQL As StringBuilder
		Dim _oApplicationException As ApplicationException = Nothing
		Dim _oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		_oConn = Nothing
		If Trans Is Nothing Then
			Try
				_oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch _Ex As Exception
				Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
			End Try
		Else
			_oConn = Trans.Connection()
		End If
		Try
			Using _oCmd As New SqlCommand
				_sSQL = New StringBuilder
				_sSQL.Append("SELECT" & vbTab)
				If nMaxReg > 0 Then _sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				' The code must stay in column 0 and the name in column 1, because the item
				' builder and ORDER BY 2 rely on those positions.
				_sSQL.Append("P.COD_TIPO_EQUIPE, P.NOME ")
				_sSQL.Append("FROM" & vbTab & "TIPOS_EQUIPES P ")
				' The linked case needs the join so that F can be filtered by vehicle type after
				' MontaFiltros; the excluded case needs no join and uses a subquery on the link
				' table instead.
				If Dentro Then
					_sSQL.Append(" INNER JOIN TIPOS_VEICULOS_TIPOS_EQUIPES F " & _
						"   ON P.COD_TIPO_EQUIPE = F.COD_TIPO_EQUIPE ")
				Else
					' In the excluded case the WHERE is written before the filters and bWhere
					' is set, so MontaFiltros joins its conditions with AND.
					_sSQL.Append(" WHERE   P.COD_TIPO_EQUIPE NOT IN ( ")
					_sSQL.Append("     SELECT  COD_TIPO_EQUIPE ")
					_sSQL.Append("     FROM    TIPOS_VEICULOS_TIPOS_EQUIPES ")
					_sSQL.Append("     WHERE   COD_TIPO_VEICULO = @CodTipoVeiculo ")
					_sSQL.Append(" ) ")
					_oCmd.Parameters.AddWithValue("@CodTipoVeiculo", CodTipoVeiculo)
					bWhere = True
				End If
				MontaFiltros(Filtro, _sSQL, _oCmd, bWhere)
				' The vehicle type condition is added after MontaFiltros and starts with WHERE or
				' AND depending on whether a filter already wrote the WHERE.
				If Dentro Then
					If Not bWhere Then
						_sSQL.Append(" WHERE ")
						bWhere = True
					Else
						_sSQL.Append(" AND ")
					End If
					_sSQL.Append(vbTab & "F.COD_TIPO_VEICULO = @CodTipoVeiculo ")
					_oCmd.Parameters.AddWithValue("@CodTipoVeiculo", CodTipoVeiculo)
				End If
				' Rows are ordered by the second column, the name.
				_sSQL.Append("ORDER BY 2 ")
				_oCmd.CommandText = _sSQL.ToString
				_oCmd.Connection = _oConn
				If Not Trans Is Nothing Then
					_oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
				End If
				_oDR = _oCmd.ExecuteReader
				oList.Items.Clear()
				While _oDR.Read
					oList.Items.Add(New SyleNia.ListItem(CStr(_oDR.Item(1)), CStr(_oDR.Item(0))))
				End While
				_oDR.Close()
				_oDR = Nothing
			End Using
		Catch _Ex As Exception
			DBControl.FechaDataReader(_oDR)
			_oApplicationException = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESPlural")), _Ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(_oConn)
		If Not _oApplicationException Is Nothing Then
			Throw _oApplicationException
		End If
	End Sub

	''' <summary>
	''' Mirrors CarregaListaFKCodTipoVeiculo with the sides swapped: it lists vehicle types from
	''' TIPOS_VEICULOS that are linked (Dentro True) or not linked (Dentro False) to CodTipoEquipe,
	''' for use by SalvaListaCodTipoEquipe.
	''' </summary>
	Public Shared Sub CarregaListaFKCodTipoEquipe(ByVal oList As Object, ByVal CodTipoEquipe As Nullable(Of System.Int32), ByVal Dentro As Boolean, ByVal Filtro As FiltroTipoVeiculoTipoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		Dim _oConn As SqlConnection
		Dim _sSQL As StringBuilder
		Dim _oApplicationException As ApplicationException = Nothing
		Dim _oDR As SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		_oConn = Nothing
		If Trans Is Nothing Then
			Try
				_oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch _Ex As Exception
				Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
			End Try
		Else
			_oConn = Trans.Connection()
		End If
		Try
			Using _oCmd As New SqlCommand
				_sSQL = New StringBuilder
				_sSQL.Append("SELECT" & vbTab)
				If nMaxReg > 0 Then _sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
				_sSQL.Append(" P.COD_TIPO_VEICULO, P.NOME ")
				_sSQL.Append("FROM" & vbTab & "TIPOS_VEICULOS P ")
				' As in the team type version, Dentro picks a join that is filtered later or a NOT
				' IN subquery that opens the WHERE at once.
				If Dentro Then
					_sSQL.Append(" INNER JOIN TIPOS_VEICULOS_TIPOS_EQUIPES F " & _
						"   ON P.COD_TIPO_VEICULO = F.COD_TIPO_VEICULO ")
				Else
					_sSQL.Append(" WHERE   P.COD_TIPO_VEICULO NOT IN ( ")
					_sSQL.Append("     SELECT  COD_TIPO_VEICULO ")
					_sSQL.Append("     FROM    TIPOS_VEICULOS_TIPOS_EQUIPES ")
					_sSQL.Append("     WHERE   COD_TIPO_EQUIPE = @CodTipoEquipe ")
					_sSQL.Append(" ) ")
					_oCmd.Parameters.AddWithValue("@CodTipoEquipe", CodTipoEquipe)
					bWhere = True
				End If
				MontaFiltros(Filtro, _sSQL, _oCmd, bWhere)
				' Only the linked case still needs its team type condition at this point; the
				' excluded case already has its parameter from the subquery.
				If Dentro Then
					If Not bWhere Then
						_sSQL.Append(" WHERE ")
						bWhere = True
					Else
						_sSQL.Append(" AND ")
					End If
					_sSQL.Append(vbTab & "F.COD_TIPO_EQUIPE = @CodTipoEquipe ")
					_oCmd.Parameters.AddWithValue("@CodTipoEquipe", CodTipoEquipe)
				End If
				_sSQL.Append("ORDER BY 2 ")
				_oCmd.CommandText = _sSQL.ToString
				_oCmd.Connection = _oConn
				If Not Trans Is Nothing Then
					_oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
				End If
				_oDR = _oCmd.ExecuteReader
				oList.Items.Clear()
				While _oDR.Read
					oList.Items.Add(New SyleNia.ListItem(CStr(_oDR.Item(1)), CStr(_oDR.Item(0))))
				End While
				_oDR.Close()
				_oDR = Nothing
			End Using
		Catch _Ex As Exception
			DBControl.FechaDataReader(_oDR)
			_oApplicationException = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESPlural")), _Ex)
		End Try
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(_oConn)
		If Not _oApplicationException Is Nothing Then
			Throw _oApplicationException
		End If
	End Sub

	''' <summary>
	''' Makes the stored team types of CodTipoVeiculo match the values in oList inside one
	''' transaction. Links missing from oList are removed, new ones are inserted and shared ones are
	''' left untouched, so their COD_TVTE keys are kept. An empty oList removes every link for the
	''' vehicle type.
	''' </summary>
	Public Shared Sub SalvaListaCodTipoVeiculo(ByVal oList As Object, ByVal CodTipoVeiculo As Nullable(Of System.Int32))
		Dim _oConn As SqlConnection
		Dim _oApplicationException As ApplicationException = Nothing
		' A plain ListBox serves only as a holder for the items CarregaListaFKCodTipoVeiculo adds,
		' since that method fills any object with an Items collection.
		Dim _oListAnterior As New System.Windows.Forms.ListBox
		Dim _oTrans As SqlTransaction = Nothing
		Dim _alValores As ArrayList
		Dim _aAnteriores() As Integer
		Dim _oItem As SyleNia.ListItem
		Dim _aNovos() As Integer
		Dim _nIndNovo As Integer = 0
		Dim _nIndAntigo As Integer = 0
		Dim _bAchou As Boolean = False
		Dim _obj As BOTipoVeiculoTipoEquipe
		_oConn = Nothing
		Try
			_oConn = DBControl.GetDBConnection(eDatabases.Producao)
		Catch _Ex As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
		End Try
		Try
			' The current links are read, compared and changed on the same transaction, so the
			' whole sync commits or rolls back as one unit.
			_oTrans = _oConn.BeginTransaction
			CarregaListaFKCodTipoVeiculo(_oListAnterior, CodTipoVeiculo, True, Nothing, 0, _oTrans)
			_alValores = New ArrayList
			For Each _oItem In _oListAnterior.Items
				_alValores.Add(CInt(_oItem.Value))
			Next
			' Both arrays must be sorted ascending, because the merge below advances through them
			' in step and decides by comparing their current values.
			_alValores.Sort()
			_aAnteriores = DirectCast(_alValores.ToArray(GetType(Integer)), Integer())
			_alValores = New ArrayList
			For Each _oItem In oList.Items
				_alValores.Add(CInt(_oItem.Value))
			Next
			_alValores.Sort()
			_aNovos = DirectCast(_alValores.ToArray(GetType(Integer)), Integer())
			' Worked example: old [2,5,7] and new [3,5,9]. For 3, the old 2 is smaller, so it is
			' removed, then 5 is larger, so 3 is inserted. For 5, it matches and is kept. For 9,
			' the old 7 is smaller and is removed, then the old list is exhausted, so 9 is
			' inserted.
			While _nIndNovo < _aNovos.Length
				_bAchou = False
				' The inner loop moves past every old value below the current new value, removing
				' each one, and stops at a match or at the first larger old value.
				While Not _bAchou And (_nIndAntigo < _aAnteriores.Length)
					If _aNovos(_nIndNovo) < _aAnteriores(_nIndAntigo) Then
						Exit While
					ElseIf _aNovos(_nIndNovo) = _aAnteriores(_nIndAntigo) Then
						_bAchou = True
					Else
						' An old value smaller than the current new value cannot appear later in
						' the sorted new list, so its link row is found by the pair and removed.
						_obj = New BOTipoVeiculoTipoEquipe
						If _obj.CarregaAK1(CodTipoVeiculo, _aAnteriores(_nIndAntigo), _oTrans) Then
							_obj.Remove(_oTrans)
						End If
					End If
					_nIndAntigo += 1
				End While
				' No equal old value was met, so this team type is new for the vehicle type and a
				' link row is inserted with its key left empty, which makes Salva insert.
				If Not _bAchou Then
					_obj = New BOTipoVeiculoTipoEquipe
					_obj.CodTipoVeiculo = CodTipoVeiculo
					_obj.CodTipoEquipe = _aNovos(_nIndNovo)
					_obj.Salva(_oTrans)
				End If
				_nIndNovo += 1
			End While
			' Old values still left after all new values have been handled are larger than every
			' new value, so they are all removed.
			While _nIndAntigo < _aAnteriores.Length
				_obj = New BOTipoVeiculoTipoEquipe
				If _obj.CarregaAK1(CodTipoVeiculo, _aAnteriores(_nIndAntigo), _oTrans) Then
					_obj.Remove(_oTrans)
				End If
				_nIndAntigo += 1
			End While
			_oTrans.Commit()
		Catch _Ex As Exception
			_oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaF"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESPlural")), _Ex)
			' Rollback is skipped when the transaction no longer has a connection; the connection
			' is released in Finally in either case.
			If Not _oTrans Is Nothing Then
				If _oTrans.Connection IsNot Nothing Then _oTrans.Rollback()
				_oTrans.Dispose()
				_oTrans = Nothing
			End If
		Finally
			DBControl.ReleaseDBConnection(_oConn)
		End Try
		If Not _oApplicationException Is Nothing Then
			Throw _oApplicationException
		End If
	End Sub

	''' <summary>
	''' Same sorted merge as SalvaListaCodTipoVeiculo, but it makes the vehicle types linked to
	''' CodTipoEquipe match oList.
	''' </summary>
	Public Shared Sub SalvaListaCodTipoEquipe(ByVal oList As Object, ByVal CodTipoEquipe As Nullable(Of System.Int32))
		Dim _oConn As SqlConnection
		Dim _oApplicationException As ApplicationException = Nothing
		Dim _oListAnterior As New System.Windows.Forms.ListBox
		Dim _oTrans As SqlTransaction = Nothing
		Dim _alValores As ArrayList
		Dim _aAnteriores() As Integer
		Dim _oItem As SyleNia.ListItem
		Dim _aNovos() As Integer
		Dim _nIndNovo As Integer = 0
		Dim _nIndAntigo As Integer = 0
		Dim _bAchou As Boolean = False
		Dim _obj As BOTipoVeiculoTipoEquipe
		_oConn = Nothing
		Try
			_oConn = DBControl.GetDBConnection(eDatabases.Producao)
		Catch _Ex As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
		End Try
		Try
			_oTrans = _oConn.BeginTransaction
			' Here the old values are vehicle type codes, so the argument order of CarregaAK1 is
			' swapped below: the list value goes first and the fixed team type goes second.
			CarregaListaFKCodTipoEquipe(_oListAnterior, CodTipoEquipe, True, Nothing, 0, _oTrans)
			_alValores = New ArrayList
			For Each _oItem In _oListAnterior.Items
				_alValores.Add(CInt(_oItem.Value))
			Next
			_alValores.Sort()
			_aAnteriores = DirectCast(_alValores.ToArray(GetType(Integer)), Integer())
			_alValores = New ArrayList
			For Each _oItem In oList.Items
				_alValores.Add(CInt(_oItem.Value))
			Next
			_alValores.Sort()
			_aNovos = DirectCast(_alValores.ToArray(GetType(Integer)), Integer())
			While _nIndNovo < _aNovos.Length
				_bAchou = False
				While Not _bAchou And (_nIndAntigo < _aAnteriores.Length)
					If _aNovos(_nIndNovo) < _aAnteriores(_nIndAntigo) Then
						Exit While
					ElseIf _aNovos(_nIndNovo) = _aAnteriores(_nIndAntigo) Then
						_bAchou = True
					Else
						_obj = New BOTipoVeiculoTipoEquipe
						If _obj.CarregaAK1(_aAnteriores(_nIndAntigo), CodTipoEquipe, _oTrans) Then
							_obj.Remove(_oTrans)
						End If
					End If
					_nIndAntigo += 1
				End While
				If Not _bAchou Then
					_obj = New BOTipoVeiculoTipoEquipe
					_obj.CodTipoEquipe = CodTipoEquipe
					' The fixed side is the team type; each list value supplies the vehicle type
					' of the new link.
					_obj.CodTipoVeiculo = _aNovos(_nIndNovo)
					_obj.Salva(_oTrans)
				End If
				_nIndNovo += 1
			End While
			While _nIndAntigo < _aAnteriores.Length
				_obj = New BOTipoVeiculoTipoEquipe
				If _obj.CarregaAK1(_aAnteriores(_nIndAntigo), CodTipoEquipe, _oTrans) Then
					_obj.Remove(_oTrans)
				End If
				_nIndAntigo += 1
			End While
			_oTrans.Commit()
		Catch _Ex As Exception
			_oApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaF"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESPlural")), _Ex)
			If Not _oTrans Is Nothing Then
				If _oTrans.Connection IsNot Nothing Then _oTrans.Rollback()
				_oTrans.Dispose()
				_oTrans = Nothing
			End If
		Finally
			DBControl.ReleaseDBConnection(_oConn)
		End Try
		If Not _oApplicationException Is Nothing Then
			Throw _oApplicationException
		End If
	End Sub

	''' <summary>
	''' Appends one condition per filter field that has a value, all joined by AND, and adds a
	''' matching parameter for each. bWhere is ByRef: it tells the method whether a WHERE already
	''' exists and reports back whether one was written. A Nothing filter adds nothing.
	''' </summary>
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTipoVeiculoTipoEquipe, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
		If Not Filtro Is Nothing Then
			' Every condition refers to alias P, so the query being extended must name its main
			' table P.
			If Filtro.CodTipoVeiculo.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_TIPO_VEICULO = @CodTipoVeiculo ")
				oCmd.Parameters.AddWithValue("@CodTipoVeiculo", Filtro.CodTipoVeiculo.Value)
			End If
			If Filtro.CodTipoVeiculoI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_TIPO_VEICULO >= @CodTipoVeiculoI ")
				oCmd.Parameters.AddWithValue("@CodTipoVeiculoI", Filtro.CodTipoVeiculoI.Value)
			End If
			If Filtro.CodTipoVeiculoF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_TIPO_VEICULO <= @CodTipoVeiculoF ")
				oCmd.Parameters.AddWithValue("@CodTipoVeiculoF", Filtro.CodTipoVeiculoF.Value)
			End If
			If Filtro.CodTipoVeiculoTipoEquipe.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_TVTE = @CodTipoVeiculoTipoEquipe ")
				oCmd.Parameters.AddWithValue("@CodTipoVeiculoTipoEquipe", Filtro.CodTipoVeiculoTipoEquipe.Value)
			End If
			If Filtro.CodTipoVeiculoTipoEquipeI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_TVTE >= @CodTipoVeiculoTipoEquipeI ")
				oCmd.Parameters.AddWithValue("@CodTipoVeiculoTipoEquipeI", Filtro.CodTipoVeiculoTipoEquipeI.Value)
			End If
			If Filtro.CodTipoVeiculoTipoEquipeF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_TVTE <= @CodTipoVeiculoTipoEquipeF ")
				oCmd.Parameters.AddWithValue("@CodTipoVeiculoTipoEquipeF", Filtro.CodTipoVeiculoTipoEquipeF.Value)
			End If
			If Filtro.CodTipoEquipe.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_TIPO_EQUIPE = @CodTipoEquipe ")
				oCmd.Parameters.AddWithValue("@CodTipoEquipe", Filtro.CodTipoEquipe.Value)
			End If
			If Filtro.CodTipoEquipeI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_TIPO_EQUIPE >= @CodTipoEquipeI ")
				oCmd.Parameters.AddWithValue("@CodTipoEquipeI", Filtro.CodTipoEquipeI.Value)
			End If
			If Filtro.CodTipoEquipeF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append(vbTab & "P.COD_TIPO_EQUIPE <= @CodTipoEquipeF ")
				oCmd.Parameters.AddWithValue("@CodTipoEquipeF", Filtro.CodTipoEquipeF.Value)
			End If
		End If
	End Sub

	''' <summary>
	''' Returns the shared column list and FROM clause. The column names must match what CarregaDR
	''' reads, and the text ends with a space so callers can append WHERE directly.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New StringBuilder
		sb.Append("SELECT" & vbTab & "COD_TIPO_VEICULO ")
		sb.Append(vbTab & ",COD_TVTE ")
		sb.Append(vbTab & ",COD_TIPO_EQUIPE ")
		sb.Append("FROM" & vbTab & "TIPOS_VEICULOS_TIPOS_EQUIPES P ")
		Return sb.ToString
	End Function

	''' <summary>
	''' Copies the three columns into obj's backing fields, turning DBNull into an empty Nullable.
	''' DirectCast unboxes the stored Int32, so a database value of 12 becomes 12; a column of any
	''' other type would throw InvalidCastException.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTipoVeiculoTipoEquipe)
		If Not oDR.Item("COD_TIPO_VEICULO") Is DBNull.Value Then
			obj._CodTipoVeiculo = DirectCast(oDR.Item("COD_TIPO_VEICULO"), Nullable(Of System.Int32))
		Else
			obj._CodTipoVeiculo = Nothing
		End If
		If Not oDR.Item("COD_TVTE") Is DBNull.Value Then
			obj._CodTipoVeiculoTipoEquipe = DirectCast(oDR.Item("COD_TVTE"), Nullable(Of System.Int32))
		Else
			obj._CodTipoVeiculoTipoEquipe = Nothing
		End If
		If Not oDR.Item("COD_TIPO_EQUIPE") Is DBNull.Value Then
			obj._CodTipoEquipe = DirectCast(oDR.Item("COD_TIPO_EQUIPE"), Nullable(Of System.Int32))
		Else
			obj._CodTipoEquipe = Nothing
		End If
	End Sub

	''' <summary>
	''' Inserts obj when COD_TVTE is empty and otherwise updates the row with that key; on insert it
	''' writes the new identity value back into obj. A missing Trans makes it open and own a
	''' transaction; a passed one is used but never committed or rolled back here.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOTipoVeiculoTipoEquipe, Optional ByVal Trans As Object = Nothing)
		Dim _oConn As SqlConnection
		Dim _bTransExterno As Boolean
		Dim _sSQL As StringBuilder
		Dim _oApplicationException As ApplicationException = Nothing
		Dim _bInsert As Boolean
		_oConn = Nothing
		If Trans Is Nothing Then
			_bTransExterno = False
			Try
				_oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch _Ex As Exception
				Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
			End Try
		Else
			_bTransExterno = True
			_oConn = Trans.Connection()
		End If
		Try
			' An own transaction keeps the insert and the identity read below on the same
			' transaction.
			If Not _bTransExterno Then
				Trans = _oConn.BeginTransaction
			End If
			Using _oCmd As New SqlCommand
				_oCmd.Connection = _oConn
				_oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
				_sSQL = New StringBuilder
				With _oCmd
					' An empty key marks a new row; the key column is left out of the INSERT, so
					' the database assigns it.
					If Not obj._CodTipoVeiculoTipoEquipe.HasValue Then
						_bInsert = True
						_sSQL.Append("INSERT INTO TIPOS_VEICULOS_TIPOS_EQUIPES( ")
						_sSQL.Append(vbTab & "COD_TIPO_VEICULO ")
						_sSQL.Append(vbTab & ",COD_TIPO_EQUIPE ")
						_sSQL.Append(") VALUES ( ")
						_sSQL.Append(vbTab & "@COD_TIPO_VEICULO ")
						_sSQL.Append(vbTab & ",@COD_TIPO_EQUIPE ")
						_sSQL.Append(") ")
					Else
						_sSQL.Append("UPDATE TIPOS_VEICULOS_TIPOS_EQUIPES SET ")
						_sSQL.Append(vbTab & "COD_TIPO_VEICULO = @COD_TIPO_VEICULO ")
						_sSQL.Append(vbTab & ",COD_TIPO_EQUIPE = @COD_TIPO_EQUIPE ")
						_sSQL.Append("WHERE" & vbTab & "COD_TVTE = @COD_TVTE ")
						.Parameters.AddWithValue("@COD_TVTE", obj._CodTipoVeiculoTipoEquipe.Value)
					End If
					' An empty code is sent as a typed Int DBNull, because AddWithValue has no
					' type to infer from a null.
					If obj._CodTipoVeiculo.HasValue Then
						.Parameters.AddWithValue("@COD_TIPO_VEICULO", obj._CodTipoVeiculo.Value)
					Else
						.Parameters.Add("@COD_TIPO_VEICULO", SqlDbType.Int)
						.Parameters("@COD_TIPO_VEICULO").Value = System.DBNull.Value
					End If
					If obj._CodTipoEquipe.HasValue Then
						.Parameters.AddWithValue("@COD_TIPO_EQUIPE", obj._CodTipoEquipe.Value)
					Else
						.Parameters.Add("@COD_TIPO_EQUIPE", SqlDbType.Int)
						.Parameters("@COD_TIPO_EQUIPE").Value = System.DBNull.Value
					End If
					.CommandText = _sSQL.ToString
					' Zero affected rows means the update found no row with this key. The error is
					' kept, an own transaction is rolled back, and Exit Try leads through Finally
					' to the throw after the Try block.
					If .ExecuteNonQuery = 0 Then
						_oApplicationException = New System.ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")))
						If Not _bTransExterno Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
				End With
				If _bInsert Then
					'Não há possibilidade neste caso de usar SCOPE_IDENTITY()
					_oCmd.Parameters.Clear()
					' @@IDENTITY returns the last identity value made on this connection's
					' session, and it is read before any other statement runs on the connection.
					_oCmd.CommandText = "SELECT @@IDENTITY"
					obj._CodTipoVeiculoTipoEquipe = CInt(_oCmd.ExecuteScalar)
				End If
			End Using
			If Not _bTransExterno Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch _ex As SqlException
			' The two duplicate-key error numbers get a message naming the vehicle type and team
			' type columns; any other SQL error gets the generic save message.
			If _ex.Number = SQL_CHAVE_DUPLICADA Or _ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
				_oApplicationException = New System.ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTipoVeiculosRegioesColCOD_TIPO_VEICULO"), ML.Valor("frmTipoVeiculosRegioesColCOD_TIPO_EQUIPE"))), _ex)
			Else
				_oApplicationException = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _ex)
			End If
			If Not _bTransExterno AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' The throw happens inside the Catch, so Finally still runs: it clears the key of a
			' failed insert and releases an own connection.
			Throw _oApplicationException
		Catch _Ex As Exception
			_oApplicationException = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
			If Not _bTransExterno AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw _oApplicationException
		Finally
			' A failed insert leaves no row behind, so the object goes back to having no code.
			If _bInsert AndAlso _oApplicationException IsNot Nothing Then obj._CodTipoVeiculoTipoEquipe = Nothing
			If Not _bTransExterno Then
				DBControl.ReleaseDBConnection(_oConn)
			End If
		End Try
		' Only reached through the Exit Try path, where the error was stored rather than thrown.
		If Not _oApplicationException Is Nothing Then
			Throw _oApplicationException
		End If
	End Sub

	''' <summary>
	''' Deletes the row whose COD_TVTE is in obj, using its own transaction when none is passed, as
	''' Salva does.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOTipoVeiculoTipoEquipe, Optional ByVal Trans As Object = Nothing)
		Dim _oConn As SqlConnection
		Dim _bTransExterno As Boolean
		Dim _sSQL As StringBuilder
		Dim _oApplicationException As ApplicationException = Nothing
		_oConn = Nothing
		If Trans Is Nothing Then
			_bTransExterno = False
			Try
				_oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch _Ex As Exception
				Throw New System.ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
			End Try
		Else
			_bTransExterno = True
			_oConn = Trans.Connection()
		End If
		Try
			If Not _bTransExterno Then
				Trans = _oConn.BeginTransaction
			End If
			Using _oCmd As New SqlCommand
				_oCmd.Connection = _oConn
				_oCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
				With _oCmd
					_sSQL = New StringBuilder
					_sSQL.Append("DELETE FROM TIPOS_VEICULOS_TIPOS_EQUIPES ")
					_sSQL.Append("WHERE" & vbTab & "COD_TVTE = @COD_TVTE ")
					' An empty key throws here, inside the Try, and is reported as a removal
					' error.
					.Parameters.AddWithValue("@COD_TVTE", obj._CodTipoVeiculoTipoEquipe.Value)
					.CommandText = _sSQL.ToString
					' The affected row count is ignored, so deleting a row that is already gone is
					' not an error.
					.ExecuteNonQuery()
				End With
			End Using
			If Not _bTransExterno Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch _ex As SqlException
			' A dependency violation gets its own message; any other SQL error gets the generic
			' removal message.
			If _ex.Number = SQL_POSSUI_DEPENDENCIAS Then
				_oApplicationException = New System.ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _ex)
			Else
				_oApplicationException = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _ex)
			End If
			If Not _bTransExterno AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch _Ex As Exception
			_oApplicationException = New System.ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular")), _Ex)
			If Not _bTransExterno AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' The connection is released before the stored error is thrown, and only when this method
		' opened it.
		If Not _bTransExterno Then
			DBControl.ReleaseDBConnection(_oConn)
		End If
		If Not _oApplicationException Is Nothing Then
			Throw _oApplicationException
		End If
	End Sub

End Class
