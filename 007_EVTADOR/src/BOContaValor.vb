'Tabela CONTAS_VALORES
Imports System.Collections.Generic
''' <summary>
''' Holds one value record as nullable fields. Each foreign code is paired with a cached referenced
''' object that a read-only navigation property loads on demand. Loading, listing, saving and
''' removal are all handed to DBContaValor. This class adds only the length checks in two setters
''' and the required-field checks before saving and removing.
''' </summary>
Public Class BOContaValor
	''' <summary>
	''' Database selection exposed through CurrentDB. It starts at DataWarehouse, and neither
	''' ZeraObjeto nor Carrega touches it.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.DataWarehouse
	''' <summary>
	''' Each nullable code that has a _ref field beside it forms a pair: the code is the stored
	''' value, and the _ref object is a cache that the matching navigation property rebuilds
	''' whenever it no longer matches the code.
	''' </summary>
	Protected Friend _CodCentral As Integer?
	Protected Friend _refCodCentral As BOCentral
	Protected Friend _CodMaterial As Integer?
	Protected Friend _refCodMaterial As BOMaterial
	Protected Friend _CodProcedimento As Integer?
	Protected Friend _refCodProcedimento As BOProcedimento
	Protected Friend _CodTipoCl As Integer?
	Protected Friend _refCodTipoCl As BOTipoCliente
	Protected Friend _CodTipoEquipe As Integer?
	Protected Friend _refCodTipoEquipe As BOTipoEquipe
	Protected Friend _CodUsuario As Integer?
	Protected Friend _refCodUsuario As BOUsuario
	Protected Friend _CodValor As Integer?
	Protected Friend _DataAtualizacao As Date?
	Protected Friend _Descricao As String
	Protected Friend _TipoInsumo As Integer?
	Protected Friend _Tstamp As Integer?
	Protected Friend _Valor As Decimal?
	Protected Friend _CodInsumo As String

	Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property

	Property CodCentral() As Integer?
		Get
			Return _CodCentral
		End Get
		Set(ByVal Value As Integer?)
			_CodCentral = Value
		End Set
	End Property
	''' <summary>
	''' Returns the cached central only when it exists, CodCentral has a value, and the cached
	''' object's own code equals it; otherwise it reloads. Example: with _CodCentral = 5 and a
	''' cached object whose code is 3, the mismatch sets bCarrega and the same object is refilled by
	''' Carrega(5). When _CodCentral is empty, the cache is replaced by a fresh, unloaded BOCentral
	''' instead, so the property returns an object rather than Nothing.
	''' </summary>
	Public ReadOnly Property Central() As BOCentral
		Get
			Dim bCarrega As Boolean = False
			If _refCodCentral Is Nothing Then
				_refCodCentral = New BOCentral
				bCarrega = True
			End If
			If Not bCarrega And Not _CodCentral.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega And Not _refCodCentral.CodCentral.HasValue Then
				bCarrega = True
			End If
			' Reached only when both codes have values, so the .Value reads below cannot throw on
			' an empty nullable.
			If Not bCarrega Then
				If _refCodCentral.CodCentral.Value <> _CodCentral.Value Then
					bCarrega = True
				End If
			End If
			If bCarrega Then
				If Not _CodCentral.HasValue Then
					_refCodCentral = New BOCentral
				Else
                    ' A reload refills the existing object instead of creating a new one. Nothing
                    ' is passed for the transaction argument, so a transaction the caller holds is
                    ' not handed on.
                    _refCodCentral.Carrega(_CodCentral.Value, Nothing)
				End If
			End If
			Return _refCodCentral
		End Get
	End Property

	Property CodMaterial() As Integer?
		Get
			Return _CodMaterial
		End Get
		Set(ByVal Value As Integer?)
			_CodMaterial = Value
		End Set
	End Property
	''' <summary>
	''' Same reload rule as Central, keyed on CodMaterial: the cached BOMaterial is kept only while
	''' its own code equals _CodMaterial.
	''' </summary>
	Public ReadOnly Property Material() As BOMaterial
		Get
			Dim bCarrega As Boolean = False
			If _refCodMaterial Is Nothing Then
				_refCodMaterial = New BOMaterial
				bCarrega = True
			End If
			If Not bCarrega And Not _CodMaterial.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega And Not _refCodMaterial.CodMaterial.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega Then
				If _refCodMaterial.CodMaterial.Value <> _CodMaterial.Value Then
					bCarrega = True
				End If
			End If
			If bCarrega Then
				If Not _CodMaterial.HasValue Then
					_refCodMaterial = New BOMaterial
				Else
                    _refCodMaterial.Carrega(_CodMaterial.Value, Nothing)
				End If
			End If
			Return _refCodMaterial
		End Get
	End Property

	Property CodProcedimento() As Integer?
		Get
			Return _CodProcedimento
		End Get
		Set(ByVal Value As Integer?)
			_CodProcedimento = Value
		End Set
	End Property
	''' <summary>
	''' Same reload rule as Central, keyed on CodProcedimento.
	''' </summary>
	Public ReadOnly Property Procedimento() As BOProcedimento
		Get
			Dim bCarrega As Boolean = False
			If _refCodProcedimento Is Nothing Then
				_refCodProcedimento = New BOProcedimento
				bCarrega = True
			End If
			If Not bCarrega And Not _CodProcedimento.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega And Not _refCodProcedimento.CodProcedimento.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega Then
				If _refCodProcedimento.CodProcedimento.Value <> _CodProcedimento.Value Then
					bCarrega = True
				End If
			End If
			If bCarrega Then
				If Not _CodProcedimento.HasValue Then
					_refCodProcedimento = New BOProcedimento
				Else
                    _refCodProcedimento.Carrega(_CodProcedimento.Value, Nothing)
				End If
			End If
			Return _refCodProcedimento
		End Get
	End Property

	Property CodTipoCl() As Integer?
		Get
			Return _CodTipoCl
		End Get
		Set(ByVal Value As Integer?)
			_CodTipoCl = Value
		End Set
	End Property
	''' <summary>
	''' Same reload rule as Central, keyed on CodTipoCl, returning a BOTipoCliente.
	''' </summary>
	Public ReadOnly Property TipoCliente() As BOTipoCliente
		Get
			Dim bCarrega As Boolean = False
			If _refCodTipoCl Is Nothing Then
				_refCodTipoCl = New BOTipoCliente
				bCarrega = True
			End If
			If Not bCarrega And Not _CodTipoCl.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega And Not _refCodTipoCl.CodTipoCl.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega Then
				If _refCodTipoCl.CodTipoCl.Value <> _CodTipoCl.Value Then
					bCarrega = True
				End If
			End If
			If bCarrega Then
				If Not _CodTipoCl.HasValue Then
					_refCodTipoCl = New BOTipoCliente
				Else
                    _refCodTipoCl.Carrega(_CodTipoCl.Value, Nothing)
				End If
			End If
			Return _refCodTipoCl
		End Get
	End Property

	Property CodTipoEquipe() As Integer?
		Get
			Return _CodTipoEquipe
		End Get
		Set(ByVal Value As Integer?)
			_CodTipoEquipe = Value
		End Set
	End Property
	''' <summary>
	''' Same reload rule as Central, keyed on CodTipoEquipe.
	''' </summary>
	Public ReadOnly Property TipoEquipe() As BOTipoEquipe
		Get
			Dim bCarrega As Boolean = False
			If _refCodTipoEquipe Is Nothing Then
				_refCodTipoEquipe = New BOTipoEquipe
				bCarrega = True
			End If
			If Not bCarrega And Not _CodTipoEquipe.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega And Not _refCodTipoEquipe.CodTipoEquipe.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega Then
				If _refCodTipoEquipe.CodTipoEquipe.Value <> _CodTipoEquipe.Value Then
					bCarrega = True
				End If
			End If
			If bCarrega Then
				If Not _CodTipoEquipe.HasValue Then
					_refCodTipoEquipe = New BOTipoEquipe
				Else
                    _refCodTipoEquipe.Carrega(_CodTipoEquipe.Value, Nothing)
				End If
			End If
			Return _refCodTipoEquipe
		End Get
	End Property

	Property CodUsuario() As Integer?
		Get
			Return _CodUsuario
		End Get
		Set(ByVal Value As Integer?)
			_CodUsuario = Value
		End Set
	End Property
	''' <summary>
	''' Same reload rule as Central, keyed on CodUsuario; an empty code yields a fresh, unloaded
	''' BOUsuario.
	''' </summary>
	Public ReadOnly Property Usuario() As BOUsuario
		Get
			Dim bCarrega As Boolean = False
			If _refCodUsuario Is Nothing Then
				_refCodUsuario = New BOUsuario
				bCarrega = True
			End If
			If Not bCarrega And Not _CodUsuario.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega And Not _refCodUsuario.CodUsuario.HasValue Then
				bCarrega = True
			End If
			If Not bCarrega Then
				If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then
					bCarrega = True
				End If
			End If
			If bCarrega Then
				If Not _CodUsuario.HasValue Then
					_refCodUsuario = New BOUsuario
				Else
                    _refCodUsuario.Carrega(_CodUsuario.Value, Nothing)
				End If
			End If
			Return _refCodUsuario
		End Get
	End Property

	Property CodValor() As Integer?
		Get
			Return _CodValor
		End Get
		Set(ByVal Value As Integer?)
			_CodValor = Value
		End Set
	End Property

	Property DataAtualizacao() As Date?
		Get
			Return _DataAtualizacao
		End Get
		Set(ByVal Value As Date?)
			_DataAtualizacao = Value
		End Set
	End Property

	Property Descricao() As String
		Get
			Return _Descricao
		End Get
		Set(ByVal Value As String)
            ' The limit is 100 characters: a 101-character value throws and leaves _Descricao
            ' unchanged, while exactly 100 is accepted. The message is built from the localized
            ' format text using the column label, the limit and the rejected value.
            If Value.Length > 100 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmContasValoresColDescricao"), "100", Value))
            End If
			_Descricao = Value
		End Set
	End Property

	Property TipoInsumo() As Integer?
		Get
			Return _TipoInsumo
		End Get
		Set(ByVal Value As Integer?)
			_TipoInsumo = Value
		End Set
	End Property

	Property Tstamp() As Integer?
		Get
			Return _Tstamp
		End Get
		Set(ByVal Value As Integer?)
			_Tstamp = Value
		End Set
	End Property

	Property Valor() As Decimal?
		Get
			Return _Valor
		End Get
		Set(ByVal Value As Decimal?)
			_Valor = Value
		End Set
	End Property

	Property CodInsumo() As String
		Get
			Return _CodInsumo
		End Get
		Set(ByVal Value As String)
            ' Same check with a 12-character limit; for example, a 13-character code throws before
            ' anything is assigned.
            If Value.Length > 12 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmEquipesCodInsumo"), "12", Value))
            End If
			_CodInsumo = Value
		End Set
	End Property

	''' <summary>
	''' Resets every data field and cached reference. The two strings become String.Empty rather
	''' than Nothing, and _DefaultDB keeps its current value.
	''' </summary>
	Protected Sub ZeraObjeto()
		_CodCentral = Nothing
		_refCodCentral = Nothing
		_CodMaterial = Nothing
		_refCodMaterial = Nothing
		_CodProcedimento = Nothing
		_refCodProcedimento = Nothing
		_CodTipoCl = Nothing
		_refCodTipoCl = Nothing
		_CodTipoEquipe = Nothing
		_refCodTipoEquipe = Nothing
		_CodUsuario = Nothing
		_refCodUsuario = Nothing
		_CodValor = Nothing
		_DataAtualizacao = Nothing
		_Descricao = String.Empty
		_TipoInsumo = Nothing
		_Tstamp = Nothing
		_Valor = Nothing
		_CodInsumo = String.Empty
	End Sub

	''' <summary>
	''' Fills this instance by primary key through DBContaValor and returns that call's result
	''' unchanged. All cached references are then dropped whatever the result, so each navigation
	''' property reloads on its next access even when its code is the same as before.
	''' </summary>
	Function Carrega(ByVal CodValor As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim Retorno As Boolean
		Retorno = DBContaValor.Carrega(Me, CodValor, Trans)
		_refCodCentral = Nothing
		_refCodMaterial = Nothing
		_refCodProcedimento = Nothing
		_refCodTipoCl = Nothing
		_refCodTipoEquipe = Nothing
		_refCodUsuario = Nothing
		Return Retorno
	End Function
	''' <summary>
	''' Loads by the four-column alternate key. Cached references are not cleared here. The
	''' navigation properties still reload any reference whose cached code differs from the newly
	''' loaded one, but one whose code matches keeps its earlier data.
	''' </summary>
	Function CarregaAK1(ByVal CodTipoCl As Integer?, ByVal CodTipoEquipe As Integer?, ByVal CodProcedimento As Integer?, ByVal CodMaterial As Integer?, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBContaValor.CarregaAK1(Me, CodTipoCl, CodTipoEquipe, CodProcedimento, CodMaterial, Trans)
	End Function
	''' <summary>
	''' Same as CarregaListaAK1Excecao with Nothing as the exception list; results go into the
	''' caller-supplied oList rather than a returned collection.
	''' </summary>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroContaValor, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBContaValor.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroContaValor, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBContaValor.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	''' <summary>
	''' CarregaArray and CarregaDT pass the filter, record limit and transaction straight through,
	''' returning the rows as a BOContaValor array or as a DataTable.
	''' </summary>
	Shared Function CarregaArray(ByVal Filtro As FiltroContaValor, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOContaValor()
		Return DBContaValor.CarregaArray(Filtro, nMaxReg, Trans)
	End Function
	Shared Function CarregaDT(ByVal Filtro As FiltroContaValor, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
		Return DBContaValor.CarregaDT(Filtro, nMaxReg, Trans)
	End Function
	''' <summary>
	''' Validation runs in a fixed order and stops at the first missing field, so the message names
	''' only that field. Client type and input type come first, then the field tied to the input
	''' type: APHMovel needs a team type, Materiais a material, and Procedimentos a procedure.
	''' Example: TipoInsumo = Materiais with no CodMaterial throws the material message before
	''' central or user are checked.
	''' </summary>
	Sub Salva(Optional ByVal Trans As Object = Nothing)
		If Not _CodTipoCl.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmContasValoresColTipoCliente")))
		If Not _TipoInsumo.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmContasValoresColTipoInsumo")))
		If _TipoInsumo.HasValue AndAlso _TipoInsumo.Value = eTiposInsumos.APHMovel AndAlso Not _CodTipoEquipe.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmContasValoresColTipoEquipe")))
		If _TipoInsumo.HasValue AndAlso _TipoInsumo.Value = eTiposInsumos.Materiais AndAlso Not _CodMaterial.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmContasValoresColMaterial")))
		If _TipoInsumo.HasValue AndAlso _TipoInsumo.Value = eTiposInsumos.Procedimentos AndAlso Not _CodProcedimento.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmContasValoresColProcedimento")))
		' Whatever the input type, at least one of team type, material or procedure must be set.
		If Not _CodTipoEquipe.HasValue AndAlso Not _CodMaterial.HasValue AndAlso Not _CodProcedimento.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("WSelecioneUmDosInsumos")))
		If Not _CodCentral.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmContasValoresColCentral")))
		If Not _CodUsuario.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmContasValoresColUsuario")))
		' In Visual Basic a Nothing string compares equal to String.Empty, so an unset description
		' fails here too.
		If _Descricao = String.Empty Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmContasValoresColDescricao")))
		' Only a missing value is rejected; zero is accepted.
		If Not _Valor.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmContasValoresColValor")))
		DBContaValor.Salva(Me, Trans)
	End Sub
	''' <summary>
	''' Both the key and Tstamp must be present. If either is missing, the same not-yet-saved
	''' message is shown, built with the lower-cased singular table label.
	''' </summary>
	Sub Remove(Optional ByVal Trans As Object = Nothing)
		If Not _CodValor.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabCONTASVALORESSingular").ToLower))
		If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabCONTASVALORESSingular").ToLower))
		DBContaValor.Remove(Me, Trans)
	End Sub

End Class
