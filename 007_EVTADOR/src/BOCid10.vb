' Holds one Cid10 record as a business object whose loading, saving and removal are handed to
' DBCid10, with the setters and Salva checking lengths and required fields first. The parent entry
' is exposed through Cid10Pai, a lazily loaded BOCid10 kept in step with CodPai. AtualizaCache
' builds an in-memory DataTable of the whole table with accent-free, upper-case copies of code and
' description. It can also cut that table down to the entries matching a term plus all their
' ancestors. FiltraDT turns a FiltroCid10 into a DataTable.Select expression over that table, and
' CarregaNodoAK1Cache uses it to fill tree nodes, so AtualizaCache must run first.
Imports System.Drawing
Imports SyleNia
Imports TeldeRex
Imports System.Text
<System.Serializable()> _
Public Class BOCid10
	''' <summary>
	''' Database handed to the BOCid10 that Cid10Pai creates or reloads; it defaults to Producao.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Public Property CurrentDB() As eDatabases
		Get
			Return Me._DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			Me._DefaultDB = Value
		End Set
	End Property

#Region "campos"	
	Protected Friend _CodCid10 As System.Nullable(Of Integer)
	Public Property CodCid10() As System.Nullable(Of Integer)
		Get
			Return Me._CodCid10
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))
			Me._CodCid10 = Value
		End Set
	End Property

	Protected Friend _CodPai As System.Nullable(Of Integer)
	Public Property CodPai() As System.Nullable(Of Integer)
		Get
			Return Me._CodPai
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))
			Me._CodPai = Value
		End Set
	End Property

	Protected Friend _refCodPai As BOCid10
	''' <summary>
	''' Reuses the cached parent only while it exists, CodPai has a value and the cached CodCid10
	''' equals CodPai; otherwise it reloads. For example, with a cached parent of code 10, setting
	''' CodPai to 12 makes the codes differ, and the same object is reloaded with Carrega(12). With
	''' no CodPai, each access returns a fresh empty BOCid10 that carries only this object's
	''' database.
	''' </summary>
	Public ReadOnly Property Cid10Pai() As BOCid10
		Get
			Dim bLoad As Boolean = False
			If Me._refCodPai Is Nothing Then
				Me._refCodPai = New BOCid10
				Me._refCodPai.CurrentDB = Me._DefaultDB
				bLoad = True
			End If
			If (Not bLoad) And Not Me._CodPai.HasValue Then
				bLoad = True
			End If
			If (Not bLoad) And Not Me._refCodPai.CodCid10.HasValue Then
				bLoad = True
			End If
			If Not bLoad Then
				If Not Me._refCodPai.CodCid10.Value = Me._CodPai.Value Then bLoad = True
			End If
			If bLoad Then
				If Not (Me._CodPai.HasValue) Then
					Me._refCodPai = New BOCid10
					Me._refCodPai.CurrentDB = Me._DefaultDB
				Else
					' The database is copied again before loading, so a CurrentDB change made
					' after the reference was created still applies.
					Me._refCodPai.CurrentDB = Me._DefaultDB
					Me._refCodPai.Carrega(Me._CodPai)
				End If
			End If
			Return Me._refCodPai
		End Get
	End Property

	Protected Friend _Codigo As String
	Public Property Codigo() As String
		Get
			Return Me._Codigo
		End Get
		Set(ByVal Value As String)
			' Codes longer than 8 characters are rejected with a localized message naming the
			' column, the limit and the value, and the field keeps its previous value.
			If Value.Length > 8 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmCid10ColCODIGO"), "8", Value))
			End If
			Me._Codigo = Value
		End Set
	End Property

	Protected Friend _Descricao As String
	Public Property Descricao() As String
		Get
			Return Me._Descricao
		End Get
		Set(ByVal Value As String)
			If Value.Length > 300 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmCid10ColDESCRICAO"), "300", Value))
			End If
			Me._Descricao = Value
		End Set
	End Property

	Protected Friend _SelecionarRegLocal As System.Nullable(Of Boolean)
	Public Property SelecionarRegLocal() As System.Nullable(Of Boolean)
		Get
			Return Me._SelecionarRegLocal
		End Get
		Set(ByVal Value As System.Nullable(Of Boolean))
			Me._SelecionarRegLocal = Value
		End Set
	End Property

	Protected Friend _SelecionarRegTelefone As System.Nullable(Of Boolean)
	Public Property SelecionarRegTelefone() As System.Nullable(Of Boolean)
		Get
			Return Me._SelecionarRegTelefone
		End Get
		Set(ByVal Value As System.Nullable(Of Boolean))
			Me._SelecionarRegTelefone = Value
		End Set
	End Property

	Protected Friend _SelecionarTransporte As System.Nullable(Of Boolean)
	Public Property SelecionarTransporte() As System.Nullable(Of Boolean)
		Get
			Return Me._SelecionarTransporte
		End Get
		Set(ByVal Value As System.Nullable(Of Boolean))
			Me._SelecionarTransporte = Value
		End Set
	End Property

	Protected Friend _SistemaCruz As String
	Public Property SistemaCruz() As String
		Get
			Return Me._SistemaCruz
		End Get
		Set(ByVal Value As String)
			Me._SistemaCruz = Value
		End Set
	End Property

	Protected Friend _VisualizarRegLocal As System.Nullable(Of Boolean)
	Public Property VisualizarRegLocal() As System.Nullable(Of Boolean)
		Get
			Return Me._VisualizarRegLocal
		End Get
		Set(ByVal Value As System.Nullable(Of Boolean))
			Me._VisualizarRegLocal = Value
		End Set
	End Property

	Protected Friend _VisualizarRegTelefone As System.Nullable(Of Boolean)
	Public Property VisualizarRegTelefone() As System.Nullable(Of Boolean)
		Get
			Return Me._VisualizarRegTelefone
		End Get
		Set(ByVal Value As System.Nullable(Of Boolean))
			Me._VisualizarRegTelefone = Value
		End Set
	End Property

	Protected Friend _VisualizarTransporte As System.Nullable(Of Boolean)
	Public Property VisualizarTransporte() As System.Nullable(Of Boolean)
		Get
			Return Me._VisualizarTransporte
		End Get
		Set(ByVal Value As System.Nullable(Of Boolean))
			Me._VisualizarTransporte = Value
		End Set
	End Property

#End Region
	''' <summary>
	''' Resets every data field: text fields become String.Empty rather than Nothing, nullable
	''' fields lose their value and the cached parent is dropped, while the chosen database is left
	''' as it is.
	''' </summary>
	Protected Sub ZeraObjeto()
		Me._CodCid10 = Nothing
		Me._CodPai = Nothing
		Me._refCodPai = Nothing
		Me._Codigo = String.Empty
		Me._Descricao = String.Empty
		Me._SelecionarRegLocal = Nothing
		Me._SelecionarRegTelefone = Nothing
		Me._SelecionarTransporte = Nothing
		Me._SistemaCruz = String.Empty
		Me._VisualizarRegLocal = Nothing
		Me._VisualizarRegTelefone = Nothing
		Me._VisualizarTransporte = Nothing
	End Sub

	''' <summary>
	''' Dropping the cached parent after DBCid10 fills this object makes the next Cid10Pai access
	''' build it afresh for the reloaded CodPai, even when the code is unchanged.
	''' </summary>
	Public Function Carrega(ByVal CodCid10 As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim bRet As Boolean = DBCid10.Carrega(Me, CodCid10, Trans)
		Me._refCodPai = Nothing
		Return bRet
	End Function

	Public Function CarregaAK1(ByVal FiltroCodigo As String, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBCid10.CarregaAK1(Me, FiltroCodigo, Trans)
	End Function

	''' <summary>
	''' Same as CarregaListaAK1Excecao with no exception list.
	''' </summary>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroCid10, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBCid10.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroCid10, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBCid10.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	Public Shared Sub CarregaListaAK1ExcecaoListBox(ByVal oList As Object, ByVal Filtro As FiltroCid10, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBCid10.CarregaListaAK1ExcecaoListBox(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	Public Shared Function CarregaArray(ByVal Filtro As FiltroCid10, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOCid10()
		Return DBCid10.CarregaArray(Filtro, nMaxReg, Trans)
	End Function

	''' <summary>
	''' Unlike the other loaders, this one lets the caller choose the database.
	''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroCid10, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
		Return DBCid10.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
	End Function

	Public Shared Sub CarregaNodoAK1(ByVal oNodoPai As Object, ByVal CodPai As System.Nullable(Of Integer), Optional ByVal Local As eLocalCID = eLocalCID.Cadastro)
		DBCid10.CarregaNodoAK1(oNodoPai, CodPai, Local)
	End Sub

	''' <summary>
	''' Required fields are checked in a fixed order and the first missing one throws, so nothing
	''' reaches DBCid10 unless all eight are set. Because VB treats Nothing as equal to
	''' String.Empty, an unset Codigo or Descricao also counts as missing.
	''' </summary>
	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		If Me._Codigo = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCid10ColCODIGO")))
		If Me._Descricao = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCid10ColDESCRICAO")))

		If Not Me._SelecionarRegLocal.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCid10ColSELECIONAR_REG_LOCAL")))
		If Not Me._SelecionarRegTelefone.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCid10ColSELECIONAR_REG_TELEFONE")))
		If Not Me._SelecionarTransporte.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCid10ColSELECIONAR_TRANSPORTE")))

		If Not Me._VisualizarRegLocal.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCid10ColVISUALIZAR_REG_LOCAL")))
		If Not Me._VisualizarRegTelefone.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCid10ColVISUALIZAR_REG_TELEFONE")))
		If Not Me._VisualizarTransporte.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCid10ColVISUALIZAR_TRANSPORTE")))
		DBCid10.Salva(Me, Trans)
	End Sub

	''' <summary>
	''' Only a record that has a CodCid10, meaning one that was loaded or saved, can be removed.
	''' </summary>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		If Not Me._CodCid10.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabCID10Singular").ToLower))
		DBCid10.Remove(Me, Trans)
	End Sub

	Public Overrides Function ToString() As String
		Return String.Format("{0} - {1}", Me.Codigo, Me.Descricao)
	End Function
	''' <summary>
	''' Filled by AtualizaCache and read by CarregaNodoAK1Cache; it stays Nothing until
	''' AtualizaCache runs.
	''' </summary>
	Private _Cache As DataTable
	Public Sub AtualizaCache(ByVal Filtro As String)
		' Loads every row with no filter from the default database, then adds CODIGO_LIMPO and
		' DESCRICAO_LIMPA holding the normalized text that FiltraDT compares against.
		Dim dt As DataTable = BOCid10.CarregaDT(Nothing)
		dt.Columns.Add("CODIGO_LIMPO", GetType(String))
		dt.Columns.Add("DESCRICAO_LIMPA", GetType(String))
		For Each row As DataRow In dt.Rows
			row("CODIGO_LIMPO") = Me.PadronizaTexto(CStr(row("CODIGO")))
			row("DESCRICAO_LIMPA") = Me.PadronizaTexto(CStr(row("DESCRICAO")))
		Next
		' With an empty term, the whole table becomes the cache.
		If String.IsNullOrEmpty(Filtro) Then
			_Cache = dt
		Else
			' Clone copies only the schema, including the two added columns, so the chosen rows
			' can be imported into an empty table.
			_Cache = dt.Clone
			Dim rows() As DataRow = FiltraDT(dt, New FiltroCid10 With {.DescricaoOuCodigo = Filtro})
			' Keyed by COD_CID10, so each entry enters the cache once even when several matches
			' share ancestors, and an ancestor already present is not walked again.
			Dim ImportedPais As New Dictionary(Of Integer, DataRow)
			For Each row As DataRow In rows
				If Not ImportedPais.ContainsKey(row("COD_CID10")) Then
					ImportedPais.Add(row("COD_CID10"), row)
					' Pulls in each match's chain of parents, so that a tree filled level by level
					' through COD_PAI can reach the match.
					If Not (row("COD_PAI") Is DBNull.Value) Then
						ImportaPais(dt, ImportedPais, New FiltroCid10 With {.CodCid10 = CType(row("COD_PAI"), Integer?)})
					End If
				End If
			Next
			For Each row As DataRow In ImportedPais.Values
				_Cache.ImportRow(row)
			Next
		End If
	End Sub

	''' <summary>
	''' Upper-cases the text, then replaces each accented capital in origem with the letter at the
	''' same position in destino; both strings are 16 characters long. For example, "ação" becomes
	''' "AÇÃO" and then "ACAO". Upper-casing first is what lets origem list capitals only.
	''' </summary>
	Public Function PadronizaTexto(ByVal valor As String)
		valor = valor.ToUpper()
		Dim origem As String = "ÃÁÀÂÉÈÊÍÕÓÔÚÙÑÜÇ"
		Dim destino As String = "AAAAEEEIOOOUUNUC"
		Dim aO As String, aD As String
		For i As Integer = 1 To Len(origem)
			aO = Mid(origem, i, 1)
			aD = Mid(destino, i, 1)
			valor = valor.Replace(aO, aD)
		Next
		Return valor
	End Function

	''' <summary>
	''' Adds the rows matching Filtro to dic and recurses through each one's COD_PAI, stopping at a
	''' row with no parent or one already in dic. For example, starting at 10, where 10's parent is
	''' 1 and 1 has none, dic gains 10 and then 1.
	''' </summary>
	Public Sub ImportaPais(ByVal dt As DataTable, ByVal dic As Dictionary(Of Integer, DataRow), ByVal Filtro As FiltroCid10)
		Dim row As DataRow
		For Each row In Me.FiltraDT(dt, Filtro)
			If Not dic.ContainsKey(row("COD_CID10")) Then
				dic.Add(row("COD_CID10"), row)
				If Not (row("COD_PAI") Is DBNull.Value) Then
					Me.ImportaPais(dt, dic, New FiltroCid10 With {.CodCid10 = CType(row("COD_PAI"), Integer?)})
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' Every active criterion becomes a clause starting with AND, so all given criteria must hold;
	''' a Nothing filter matches every row.
	''' </summary>
	Public Function FiltraDT(ByVal dt As DataTable, ByVal Filtro As FiltroCid10) As DataRow()
		Dim DvSb As New System.Text.StringBuilder
		If Filtro Is Nothing Then Filtro = New FiltroCid10
		If Filtro.CodCid10.HasValue Then
			DvSb.AppendFormat("AND COD_CID10 = {0} ", Filtro.CodCid10.Value.ToString())
		End If
		If Not String.IsNullOrEmpty(Filtro.Codigo) Then
			If Filtro.Codigo.Contains("%") Or Filtro.Codigo.Contains("_") Then
				DvSb.AppendFormat("AND CODIGO LIKE '{0}' ", System.Text.RegularExpressions.Regex.Replace(Me.PadronizaTexto(Filtro.Codigo), "(?<=.)[%*](?=.)", "[$0]").Replace("'", "''"))
			Else
				DvSb.AppendFormat("AND CODIGO = '{0}' ", Me.PadronizaTexto(Filtro.Codigo).Replace("'", "''"))
			End If
		End If
		If Filtro.CodPai.HasValue Then
			DvSb.AppendFormat("AND COD_PAI = {0} ", Filtro.CodPai.Value.ToString())
		End If
		' Only a non-zero CodPaiNull limits the result to rows without a parent; zero adds no
		' clause.
		If Filtro.CodPaiNull.HasValue Then
			If Filtro.CodPaiNull.Value <> 0 Then
				DvSb.Append("AND COD_PAI IS NULL ")
			End If
		End If
		If Not String.IsNullOrEmpty(Filtro.Descricao) Then
			If Filtro.Descricao.Contains("%") Or Filtro.Descricao.Contains("_") Then
				DvSb.AppendFormat("AND DESCRICAO_LIMPA LIKE '{0}' ", System.Text.RegularExpressions.Regex.Replace(Me.PadronizaTexto(Filtro.Descricao), "(?<=.)[%*](?=.)", "[$0]").Replace("'", "''"))
			Else
				DvSb.AppendFormat("AND DESCRICAO_LIMPA = '{0}' ", Me.PadronizaTexto(Filtro.Descricao).Replace("'", "''"))
			End If
		End If
		' The term is normalized the same way as the cached columns, so accents and case do not
		' affect the match. A % or _ in it switches from equality to LIKE, and single quotes are
		' doubled for the expression literal. Select takes % or * as a wildcard only at the start
		' or the end, so one between them is bracketed and matched as typed: "%19% DA%" gives
		' '%19[%] DA%'.
		If Not String.IsNullOrEmpty(Filtro.DescricaoOuCodigo) Then
			If Filtro.DescricaoOuCodigo.Contains("%") Or Filtro.DescricaoOuCodigo.Contains("_") Then
				DvSb.AppendFormat("AND ( CODIGO_LIMPO LIKE '{0}' OR DESCRICAO_LIMPA LIKE '{0}' ) ", System.Text.RegularExpressions.Regex.Replace(Me.PadronizaTexto(Filtro.DescricaoOuCodigo), "(?<=.)[%*](?=.)", "[$0]").Replace("'", "''"))
			Else
				DvSb.AppendFormat("AND ( CODIGO_LIMPO = '{0}' OR DESCRICAO_LIMPA = '{0}' ) ", Me.PadronizaTexto(Filtro.DescricaoOuCodigo).Replace("'", "''"))
			End If
		End If

		' Substring(3) removes the leading "AND" of the first clause. With no clauses, Select gets
		' an empty expression and returns all rows.
		If DvSb.Length > 0 Then
			FiltraDT = dt.Select(DvSb.ToString().Substring(3))
		Else
			FiltraDT = dt.Select(String.Empty)
		End If
	End Function

	''' <summary>
	''' Replaces oNodoPai's children with one node per cached row matching Filtro. oNodoPai is
	''' called late-bound through Object, so it needs a Nodes collection such as a TreeView or
	''' TreeNode has.
	''' </summary>
	Public Sub CarregaNodoAK1Cache(ByVal oNodoPai As Object, ByVal Filtro As FiltroCid10)
		oNodoPai.Nodes.Clear()
		For Each row As DataRow In FiltraDT(Me._Cache, Filtro)
			' The node key is COD_CID10, and the text is "CODIGO - DESCRICAO" with SISTEMA_CRUZ
			' appended right after the description.
			Dim nod As System.Windows.Forms.TreeNode = oNodoPai.Nodes.Add(row("COD_CID10"), String.Format("{0} - {1}{2}", row("CODIGO"), row("DESCRICAO"), row("SISTEMA_CRUZ")))

			' A SISTEMA_CRUZ that is neither null nor a single space selects the SistemaCruz
			' colour.
			If Not (row("SISTEMA_CRUZ") Is DBNull.Value) AndAlso row("SISTEMA_CRUZ") <> " " Then
				nod.ForeColor = SyleNia.Estilo.cNodoCIDSistemaCruz
			Else
				nod.ForeColor = SyleNia.Estilo.cNodoCIDNormal
			End If
			nod.Tag = row("COD_CID10")
			' Adds a "..." placeholder child when the row has children in the cache, so the node
			' shows as expandable. A later call of this method on the node clears the placeholder
			' along with any other children.
			If FiltraDT(Me._Cache, New FiltroCid10 With {.CodPai = CType(row("COD_CID10"), Integer?)}).Length > 0 Then
				nod.Nodes.Add("...")
			End If
		Next
	End Sub
End Class
