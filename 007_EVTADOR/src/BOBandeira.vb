' Holds one BOBandeira record, checks lengths and required fields locally, and delegates every
' load, save, remove and list query to DBBandeira. Ativo decides whether the record applies to a
' given client at a given moment by reading the client's inclusion and exclusion date pair chosen
' by Posicao. Salva keeps Posicao within the range that Ativo understands. The related
' BOCategoriaAtencao is built lazily and dropped after each single-record load, and
' CarregaDicionario indexes the full list by position.
Imports System
Imports System.Data.SqlClient
Imports TeldeRex


Public Class BOBandeira

#Region "Atributos"
	''' <summary>
	''' Database selector passed to the BOCategoriaAtencao that CategoriaAtencao creates or reloads.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Protected Friend _CodBand As Nullable(Of Integer)
	Protected Friend _CodCa As Nullable(Of Integer)
	Protected Friend _refCodCa As BOCategoriaAtencao
	Protected Friend _Descricao As String
	Protected Friend _FlagOff As Byte()
	Protected Friend _FlagOn As Byte()
	Protected Friend _Nome As String
	Protected Friend _SQLBandeira As String
	''' <summary>
	''' Index from 1 to 10 of the client date pair that Ativo reads; it is also the key in
	''' CarregaDicionario.
	''' </summary>
	Protected Friend _Posicao As Nullable(Of Integer)
#End Region

#Region "Propriedades"
	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal value As eDatabases)
			_DefaultDB = value
		End Set
	End Property

	Public Property CodBand() As Nullable(Of Integer)
		Get
			Return _CodBand
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_CodBand = Value
		End Set
	End Property

	Public Property CodCa() As Nullable(Of Integer)
		Get
			Return _CodCa
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_CodCa = Value
		End Set
	End Property

	''' <summary>
	''' Resolves the category for _CodCa lazily and reloads when nothing is cached, when either code
	''' is missing, or when the codes differ. With _CodCa = 4 and a cached CodCA of 4, the cached
	''' object is returned without a query. With no _CodCa, a new, unloaded object is returned.
	''' </summary>
	Public ReadOnly Property CategoriaAtencao() As BOCategoriaAtencao
		Get
			Dim bRecarrega As Boolean = False
			If _refCodCa Is Nothing Then
				_refCodCa = New BOCategoriaAtencao()
				_refCodCa.CurrentDB = _DefaultDB
				bRecarrega = True
			End If
			If Not bRecarrega And Not _CodCa.HasValue Then bRecarrega = True
			If Not bRecarrega And Not _refCodCa.CodCA.HasValue Then bRecarrega = True
			If Not bRecarrega Then
				If _refCodCa.CodCA.Value <> _CodCa.Value Then bRecarrega = True
			End If
			If bRecarrega Then
				If Not _CodCa.HasValue Then
					_refCodCa = New BOCategoriaAtencao()
					_refCodCa.CurrentDB = _DefaultDB
				Else
					_refCodCa.CurrentDB = _DefaultDB
					_refCodCa.Carrega(_CodCa.Value, Nothing)
				End If
			End If
			Return _refCodCa
		End Get
	End Property

	Public Property Descricao() As String
		Get
			Return _Descricao
		End Get
		Set(ByVal Value As String)
			' Passing Nothing fails at Value.Length, and more than 100 characters raises
			' ApplicationException.
			If Value.Length > 100 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmBandeirasColDESCRICAO"), "100", Value))
			End If
			_Descricao = Value
		End Set
	End Property

	''' <summary>
	''' FlagOff and FlagOn keep the very array the caller assigns, not a copy, so later changes to
	''' that array show through the object.
	''' </summary>
	Public Property FlagOff() As Byte()
		Get
			Return _FlagOff
		End Get
		Set(ByVal Value As Byte())
			_FlagOff = Value
		End Set
	End Property

	Public Property FlagOn() As Byte()
		Get
			Return _FlagOn
		End Get
		Set(ByVal Value As Byte())
			_FlagOn = Value
		End Set
	End Property

	Public Property Nome() As String
		Get
			Return _Nome
		End Get
		Set(ByVal Value As String)
			' The limit is 30 characters, so a 31-character name is rejected before assignment.
			If Value.Length > 30 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmBandeirasColNOME"), "30", Value))
			End If
			_Nome = Value
		End Set
	End Property

	Public Property SQLBandeira() As String
		Get
			Return _SQLBandeira
		End Get
		Set(ByVal Value As String)
			If Value.Length > 8000 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmBandeirasColNOME"), "8000", Value))
			End If
			_SQLBandeira = Value
		End Set
	End Property

	Public Property Posicao() As Nullable(Of Integer)
		Get
			Return _Posicao
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_Posicao = Value
		End Set
	End Property
#End Region

#Region "Métodos Públicos"
	''' <summary>
	''' Resets the record fields but not CurrentDB. Strings become String.Empty, which Salva treats
	''' as missing for Nome.
	''' </summary>
	Protected Sub ZeraObjeto()
		_CodBand = Nothing
		_CodCa = Nothing
		_refCodCa = Nothing
		_Descricao = String.Empty
		_FlagOff = Nothing
		_FlagOn = Nothing
		_Nome = String.Empty
		_SQLBandeira = String.Empty
		_Posicao = Nothing
	End Sub

	''' <summary>
	''' Identifica se uma bandeira está ativa para um determinado cliente em uma determinada data.
	''' </summary>
	Public Function Ativo(cliente As BOCliente, Optional data As Nullable(Of Date) = Nothing) As Boolean
		' When no moment is given, the check uses the value BOMisc.DataHoraAtual returns.
		If Not data.HasValue Then
			data = BOMisc.DataHoraAtual(Nothing, Nothing)
		End If
		' Posicao picks which of the client's ten inclusion and exclusion date pairs applies.
		' Any other position is never active.
		Select Case Posicao
			Case 1
				' A pair with either date missing counts as active. In that case OrElse skips the
				' range test, so .Value is read only when both dates exist. Both bounds are
				' inclusive: with inclusion on day 10 and exclusion on day 20, day 20 is active
				' and day 21 is not.
				Return (Not cliente.DataInclusao_Band1.HasValue) Or (Not cliente.DataExclusao_Band1.HasValue) OrElse
						(cliente.DataInclusao_Band1.Value <= data.Value) And (cliente.DataExclusao_Band1.Value >= data.Value)
			Case 2
				Return (Not cliente.DataInclusao_Band2.HasValue) Or (Not cliente.DataExclusao_Band2.HasValue) OrElse
						(cliente.DataInclusao_Band2.Value <= data.Value) And (cliente.DataExclusao_Band2.Value >= data.Value)
			Case 3
				Return (Not cliente.DataInclusao_Band3.HasValue) Or (Not cliente.DataExclusao_Band3.HasValue) OrElse
						(cliente.DataInclusao_Band3.Value <= data.Value) And (cliente.DataExclusao_Band3.Value >= data.Value)
			Case 4
				Return (Not cliente.DataInclusao_Band4.HasValue) Or (Not cliente.DataExclusao_Band4.HasValue) OrElse
						(cliente.DataInclusao_Band4.Value <= data.Value) And (cliente.DataExclusao_Band4.Value >= data.Value)
			Case 5
				Return (Not cliente.DataInclusao_Band5.HasValue) Or (Not cliente.DataExclusao_Band5.HasValue) OrElse
						(cliente.DataInclusao_Band5.Value <= data.Value) And (cliente.DataExclusao_Band5.Value >= data.Value)
			Case 6
				Return (Not cliente.DataInclusao_Band6.HasValue) Or (Not cliente.DataExclusao_Band6.HasValue) OrElse
						(cliente.DataInclusao_Band6.Value <= data.Value) And (cliente.DataExclusao_Band6.Value >= data.Value)
			Case 7
				Return (Not cliente.DataInclusao_Band7.HasValue) Or (Not cliente.DataExclusao_Band7.HasValue) OrElse
						(cliente.DataInclusao_Band7.Value <= data.Value) And (cliente.DataExclusao_Band7.Value >= data.Value)
			Case 8
				Return (Not cliente.DataInclusao_Band8.HasValue) Or (Not cliente.DataExclusao_Band8.HasValue) OrElse
						(cliente.DataInclusao_Band8.Value <= data.Value) And (cliente.DataExclusao_Band8.Value >= data.Value)
			Case 9
				Return (Not cliente.DataInclusao_Band9.HasValue) Or (Not cliente.DataExclusao_Band9.HasValue) OrElse
						(cliente.DataInclusao_Band9.Value <= data.Value) And (cliente.DataExclusao_Band9.Value >= data.Value)
			Case 10
				Return (Not cliente.DataInclusao_Band10.HasValue) Or (Not cliente.DataExclusao_Band10.HasValue) OrElse
						(cliente.DataInclusao_Band10.Value <= data.Value) And (cliente.DataExclusao_Band10.Value >= data.Value)
			Case Else
				Return False
		End Select
	End Function

	Public Function Carrega(ByVal CodBand As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Carrega = DBBandeira.Carrega(Me, CodBand, Trans)
		' Clearing the cached category makes CategoriaAtencao reload it from the code just read.
		_refCodCa = Nothing
	End Function

	''' <summary>
	''' Passes the position as given, including Nothing, straight to DBBandeira.CarregaAK1.
	''' </summary>
	Public Function CarregaAK1(ByVal Posicao As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean
		Dim Ok As Boolean
		Ok = DBBandeira.CarregaAK1(Me, Posicao, Trans)
		' As with Carrega, the cached category is dropped whatever the load returned.
		_refCodCa = Nothing
		Return Ok
	End Function

	Public Function CarregaAK2(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim Ok As Boolean
		Ok = DBBandeira.CarregaAK2(Me, FiltroNome, Trans)
		_refCodCa = Nothing
		Return Ok
	End Function

	Public Overloads Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroBandeira, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		' Delegates to the exception variant with Nothing as the exception list; CarregaListaAK2
		' follows the same pattern.
		DBBandeira.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroBandeira, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBBandeira.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	Public Overloads Shared Sub CarregaListaAK2(ByVal oList As Object, ByVal Filtro As FiltroBandeira, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBBandeira.CarregaListaAK2Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	Public Overloads Shared Sub CarregaListaAK2Excecao(ByVal oList As Object, ByVal Filtro As FiltroBandeira, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		DBBandeira.CarregaListaAK2Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroBandeira, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOBandeira()
		CarregaArray = DBBandeira.CarregaArray(Filtro, nMaxReg, Trans)
	End Function

	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		' FlagOn, Nome and Posicao are required; FlagOff, Descricao, SQLBandeira and CodCa are not
		' checked before DBBandeira.Salva.
		If _FlagOn Is Nothing Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmBandeirasColFLAG_ON")))
		End If
		' A Nothing Nome also equals String.Empty in Visual Basic, so it is rejected.
		If _Nome = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmBandeirasColNOME")))
		End If
		If Not _Posicao.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmBandeirasColPOSICAO")))
		End If
		' Accepts 1 through 10, the positions Ativo recognises.
		If _Posicao.Value < 1 Or _Posicao.Value > 10 Then
			' Both 0 and 11 are rejected, with one message that takes no arguments.
			Throw New ApplicationException(ML.Valor("BOBandeira.msg.01"))
		End If
		DBBandeira.Salva(Me, Trans)
	End Sub

	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Only CodBand is checked; no other field must be set for removal.
		If Not _CodBand.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabBANDEIRASSingular").ToLower))
		End If
		DBBandeira.Remove(Me, Trans)
	End Sub

	Public Shared Function CarregaDicionario() As Dictionary(Of Integer, BOBandeira)
		' Passes Nothing as the filter and 0 as the row limit, then keys each record by
		' Posicao.Value. A record without a position makes .Value throw, and two records sharing a
		' position make ToDictionary throw ArgumentException.
		Return CarregaArray(Nothing, 0, Nothing).ToDictionary(Function(x) x.Posicao.Value)
	End Function

#End Region

End Class
