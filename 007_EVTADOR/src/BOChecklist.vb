''' <summary>
''' Represents one checklist row tied to a stock record and a user, and passes itself to DBChecklist
''' for loading, saving and deleting. The Estoque property keeps a cached BOEstoque in
''' _refCodEstoque and reloads it whenever its code no longer matches CodEstoque, so callers can
''' change CodEstoque and read Estoque without handling the cache. Salva needs CodEstoque and
''' Datahora but not CodChecklist, while Remove needs CodChecklist.
''' </summary>
Public Class BOChecklist

	Protected Friend _CodChecklist As Global.System.Nullable(Of Integer)

	Protected Friend _CodEstoque As Global.System.Nullable(Of Integer)
	''' <summary>
	''' Cached stock object behind Estoque; it is only trusted while its own CodEstoque equals
	''' _CodEstoque.
	''' </summary>
	Protected Friend _refCodEstoque As BOEstoque

	Protected Friend _CodUsuario As Global.System.Nullable(Of Integer)

	Protected Friend _Datahora As Global.System.Nullable(Of Date)

	Protected Friend _Tstamp As Global.System.Nullable(Of Integer)


	Public Property CodChecklist() As Global.System.Nullable(Of Integer)

		Get
			Return _CodChecklist
		End Get

		Set(ByVal value As Global.System.Nullable(Of Integer))
			_CodChecklist = value
		End Set
	End Property


	Public Property CodEstoque() As Global.System.Nullable(Of Integer)

		Get
			Return _CodEstoque
		End Get

		Set(ByVal value As Global.System.Nullable(Of Integer))
			_CodEstoque = value
		End Set
	End Property

	''' <summary>
	''' The cache reloads when there is no cached object, when CodEstoque is empty, when the cached
	''' object has no code, or when the two codes differ. Example: with CodEstoque 5 and a cached
	''' BOEstoque holding 5, no query runs; set CodEstoque to 7 and the codes differ, so the same
	''' instance is reloaded with Carrega(7).
	''' </summary>
	Public ReadOnly Property Estoque() As BOEstoque
		Get

			Dim bCarrega As Boolean = False

			If _refCodEstoque Is Nothing Then
				_refCodEstoque = New BOEstoque()
				bCarrega = True
			End If

			If bCarrega = False And Not _CodEstoque.HasValue Then
				bCarrega = True
			End If

			If bCarrega = False And Not _refCodEstoque.CodEstoque.HasValue Then
				bCarrega = True
			End If

			If bCarrega = False Then
				' Both values are present here, because either earlier check would have set
				' bCarrega if one were missing.
				If _refCodEstoque.CodEstoque.Value <> _CodEstoque.Value Then
					bCarrega = True
				End If
			End If

			If bCarrega Then
				' An empty CodEstoque gives a new blank BOEstoque on every read instead of keeping
				' the last loaded one.
				If Not _CodEstoque.HasValue Then
					_refCodEstoque = New BOEstoque()
				Else
					_refCodEstoque.Carrega(_CodEstoque.Value, Nothing)
				End If
			End If

			Return _refCodEstoque
		End Get
	End Property

	Public Property CodUsuario() As Global.System.Nullable(Of Integer)

		Get
			Return _CodUsuario
		End Get

		Set(ByVal value As Global.System.Nullable(Of Integer))
			_CodUsuario = value
		End Set
	End Property


	Public Property Datahora() As Global.System.Nullable(Of Date)

		Get
			Return _Datahora
		End Get

		Set(ByVal value As Global.System.Nullable(Of Date))
			_Datahora = value
		End Set
	End Property


	Public Property Tstamp() As Global.System.Nullable(Of Integer)

		Get
			Return _Tstamp
		End Get

		Set(ByVal value As Global.System.Nullable(Of Integer))
			_Tstamp = value
		End Set
	End Property


	''' <summary>
	''' Also drops the cached stock object, so the next Estoque read builds and loads a fresh one.
	''' </summary>
	Protected Sub ZeraObjeto()

		_CodChecklist = Nothing
		_CodEstoque = Nothing
		_refCodEstoque = Nothing
		_CodUsuario = Nothing
		_Datahora = Nothing
		_Tstamp = Nothing

	End Sub

	Public Function Carrega(ByVal CodChecklist As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

		Return DBChecklist.Carrega(Me, CodChecklist, Opcoes)

	End Function


	Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklist, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOChecklist()

		Return DBChecklist.CarregaArray(Filtro, Opcoes, MaxReg)

	End Function

	Public Shared Function CarregaDT(ByVal Filtro As FiltroChecklist, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable

		Return DBChecklist.CarregaDT(Filtro, Opcoes, MaxReg)

	End Function

	Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)

		' Stock and date must be set before saving; CodChecklist, CodUsuario and Tstamp may be
		' empty.
		If Not _CodEstoque.HasValue Then
			Throw New ApplicationException("Estoque : Campo obrigatório não preenchido.")
		End If

		If Not _Datahora.HasValue Then
			Throw New ApplicationException("Datahora: Campo obrigatório não preenchido.")
		End If

		DBChecklist.Salva(Me, Opcoes)

	End Sub

	Public Overloads Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)

		' Only a record that has a key can be removed.
		If Not _CodChecklist.HasValue Then
			Throw New ApplicationException("Este checklist ainda não foi salvo no banco de dados para poder ser removido.")
		End If

		DBChecklist.Remove(Me, Opcoes)

	End Sub

	Public Sub New()

	End Sub

End Class
