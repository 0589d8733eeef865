' Represents one parameter row that belongs to a BOEscalaRegraEntidade through CodFk, with its own
' key CodEscalasRegrasFk and a Parametro text of up to 100 characters. Loading, saving and
' deleting go to DBEscalaRegraFk, and the owning entity can be read lazily through
' EscalaRegraEntidade, which is built against this object's CurrentDB. BOEscalaRegraEntidade
' drives these objects: it sets CodFk and calls Salva on each entry of its Parameters, and deletes
' them through Remove before it rewrites or removes itself.
Imports TeldeRex

Public Class BOEscalaRegraFk

	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

	'PROPRIEDADES ATÔMICAS


	Protected Friend _CodEscalasRegrasFk As Global.System.Nullable(Of Integer)

	Protected Friend _CodFk As Global.System.Nullable(Of Integer)
	''' <summary>
	''' Cached owner behind EscalaRegraEntidade, cleared by Carrega and ZeraObjeto.
	''' </summary>
	Protected Friend _refCodFk As BOEscalaRegraEntidade


	Protected Friend _Parametro As String


	Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaRegraFk, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaRegraFk()
		Return DBEscalaRegraFk.CarregaArray(Filtro, nMaxReg, Trans)
	End Function

	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal value As eDatabases)
			_DefaultDB = value
		End Set
	End Property


	Public Property CodEscalasRegrasFk() As Global.System.Nullable(Of Integer)

	 Get
		  Return _CodEscalasRegrasFk
	 End Get

	 Set (ByVal value As Global.System.Nullable(Of Integer))

		  _CodEscalasRegrasFk = value
	 End Set

	End Property


	Public Property CodFk() As Global.System.Nullable(Of Integer)

	 Get
		  Return _CodFk
	 End Get

	 Set (ByVal value As Global.System.Nullable(Of Integer))

		  _CodFk = value
	 End Set

	End Property


	''' <summary>
	''' Once built, the cached entity is returned until Carrega or ZeraObjeto clears it. Setting
	''' CodFk does not clear it, so after a read with CodFk 3, changing CodFk to 4 still returns the
	''' entity loaded for 3. An empty CodFk gives a fresh blank entity on each read.
	''' </summary>
	Public ReadOnly Property EscalaRegraEntidade() As BOEscalaRegraEntidade
		Get

			Dim bCarrega As Boolean = False

			If _refCodFk Is Nothing Then
				_refCodFk = New BOEscalaRegraEntidade()
				_refCodFk.CurrentDB = _DefaultDB
				bCarrega = True
			End If

			If bCarrega = False And Not _CodFk.HasValue Then
				bCarrega = True
			End If

			If bCarrega Then
				If Not _CodFk.HasValue Then
					_refCodFk = New BOEscalaRegraEntidade()
					_refCodFk.CurrentDB = _DefaultDB
				Else
					_refCodFk.CurrentDB = _DefaultDB
					_refCodFk.Carrega(_CodFk.Value, Nothing)
				End If
			End If

			Return _refCodFk
		End Get
	End Property

	Public Property Parametro() As String

	 Get
		  Return _Parametro
	 End Get

	 Set (ByVal value As String)

		  ' Values over 100 characters throw a localized error, and Nothing fails on .Length
		  ' first; the owning entity's CarregaFilhos uses this value as the Parameters key.
		  If value.Length > 100 Then

				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasRegrasFkColPARAMETRO"), "100", value))

		  End If

		  _Parametro = value
	 End Set

	End Property


	Protected Sub ZeraObjeto()

		_CodEscalasRegrasFk = Nothing

		_CodFk = Nothing
		_refCodFk = Nothing

		_Parametro = String.empty

	End Sub

	''' <summary>
	''' Drops the cached owner after loading, so EscalaRegraEntidade loads again using the new
	''' CodFk.
	''' </summary>
	Public Function Carrega(ByVal CodEscalasRegrasFk As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

		Dim ret As Boolean = DBEscalaRegraFk.Carrega(Me, CodEscalasRegrasFk, Trans)

		_refCodFk = Nothing

		Return ret
	End Function

	Public Overloads Sub Salva(Optional ByVal Trans As Object = Nothing)

		' A child must name its owner; BOEscalaRegraEntidade.Salva fills CodFk before calling
		' this.
		If Not _CodFk.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasRegrasFkColCOD_FK")))
		End If

		DBEscalaRegraFk.Salva(Me, Trans)

	End Sub

	Public overloads Sub Remove(Optional ByVal Trans As Object = Nothing)

	 ' Only rows with their own key can be deleted; children whose key was cleared by the owning
	 ' entity's CodEscalasEntidade setter throw here.
	 If Not _CodEscalasRegrasFk.HasValue Then
		  Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabESCALAS_REGRAS_FKSingular").ToLower()))
	 End If

	 DBEscalaRegraFk.Remove(Me, Trans)

	End Sub

	Public Sub New()
	End Sub

End Class
