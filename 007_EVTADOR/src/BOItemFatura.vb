' Holds one BOItemFatura record in nullable fields and hands loading, saving, removal and table
' queries to shared DBItemFatura routines. The Fatura property builds a BOFatura on demand from
' _CodFatura and caches it in _refCodFatura. Carrega drops that cache after loading, so the next
' read reloads it against the new code. Salva and Remove check required fields first and throw a
' localized ApplicationException, built from ML.Valor templates, before any database call.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports TeldeRex

Public Class BOItemFatura
	'Variáveis
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Protected Friend _CodChamado As Integer?
	Protected Friend _CodFatura As Integer?
	Protected Friend _refCodFatura As BOFatura
	Protected Friend _CodItFatura As Integer?
	Protected Friend _Datahora As Date?
	Protected Friend _Descricao As String
	Protected Friend _Paciente As String
	Protected Friend _Tstamp As Integer?
	Protected Friend _Valor As Single?

	'Propriedades
	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(value As eDatabases)
			_DefaultDB = value
		End Set
	End Property

	Public Property CodChamado() As Integer?
		Get
			Return _CodChamado
		End Get
		Set(Value As Integer?)
			_CodChamado = Value
		End Set
	End Property

	Public Property CodFatura() As Integer?
		Get
			Return _CodFatura
		End Get
		Set(Value As Integer?)
			_CodFatura = Value
		End Set
	End Property

	''' <summary>
	''' Reloads the cache when there is none, when _CodFatura is empty, when the cached object has
	''' no code, or when the codes differ. For example, with _CodFatura = 7 and a cached invoice
	''' coded 5, the getter calls Carrega(7). A missing CodFatura yields a fresh unloaded BOFatura,
	''' never Nothing.
	''' </summary>
	Public ReadOnly Property Fatura() As BOFatura
		Get
			Dim bCarrega = False
			If _refCodFatura Is Nothing Then
				_refCodFatura = New BOFatura()
				_refCodFatura.CurrentDB = _DefaultDB
				bCarrega = True
			Else
				If Not _CodFatura.HasValue Then
					bCarrega = True
				Else
					If Not _refCodFatura.CodFatura.HasValue Then
						bCarrega = True
					Else
						If _refCodFatura.CodFatura <> _CodFatura Then
							bCarrega = True
						End If
					End If
				End If
			End If
			If bCarrega Then
				If CodFatura Is Nothing Then
					_refCodFatura = New BOFatura()
					_refCodFatura.CurrentDB = _DefaultDB
				Else
					_refCodFatura.CurrentDB = eDatabases.Producao
					_refCodFatura.Carrega(CodFatura, Nothing)
				End If
			End If
			Return _refCodFatura
		End Get
	End Property

	Public Property CodItFatura() As Integer?
		Get
			Return _CodItFatura
		End Get
		Set(Value As Integer?)
			_CodItFatura = Value
		End Set
	End Property

	Public Property Datahora() As Date?
		Get
			Return _Datahora
		End Get
		Set(Value As Date?)
			_Datahora = Value
		End Set
	End Property

	Public Property Descricao() As String
		Get
			Return _Descricao
		End Get
		Set(Value As String)
			_Descricao = Value
		End Set
	End Property

	Public Property Paciente() As String
		Get
			Return _Paciente
		End Get
		Set(Value As String)
			' Lengths above 60 throw with the column label, the limit and the rejected text, so a
			' 60-character name is still stored.
			If Value.Length > 60 Then
				Throw (New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),
															  ML.Valor("frmItensFaturasColPACIENTE"), "60", Value)))
			End If
			_Paciente = Value
		End Set
	End Property

	Public Property Tstamp() As Integer?
		Get
			Return _Tstamp
		End Get
		Set(Value As Integer?)
			_Tstamp = Value
		End Set
	End Property

	Public Property Valor() As Single?
		Get
			Return _Valor
		End Get
		Set(Value As Single?)
			_Valor = Value
		End Set
	End Property

	'Metodos
	Protected Sub ZeraObjeto()
		_CodChamado = Nothing
		_CodFatura = Nothing
		_refCodFatura = Nothing
		_CodItFatura = Nothing
		_Datahora = Nothing
		' Strings reset to String.Empty rather than Nothing, while nullable fields go back to no
		' value.
		_Descricao = String.Empty
		_Paciente = String.Empty
		_Tstamp = Nothing
		_Valor = Nothing
	End Sub

	Public Function Carrega(CodItFatura As Integer, Optional Trans As Object = Nothing) As Boolean
		Carrega = DBItemFatura.Carrega(Me, CodItFatura, Trans)
		' Dropping the cache makes the next Fatura read create and load a BOFatura for whatever
		' _CodFatura the load filled in.
		_refCodFatura = Nothing
	End Function

	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		' Checks run in the order CodChamado, CodFatura, Datahora, Valor, so only the first
		' missing field is reported; CodItFatura and Tstamp are not required here.
		If Not _CodChamado.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),
														  ML.Valor("frmItensFaturasColCOD_CHAMADO"))))
		End If
		If Not _CodFatura.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),
														  ML.Valor("frmItensFaturasColCOD_FATURA"))))
		End If
		If Not _Datahora.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),
														  ML.Valor("frmItensFaturasColDATAHORA"))))
		End If
		If Not _Valor.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),
														  ML.Valor("frmItensFaturasColVALOR"))))
		End If
		DBItemFatura.Salva(Me, Trans)
	End Sub

	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Both the key and Tstamp must be present; either missing gives the same message, built
		' from the lower-cased singular table label.
		If Not _CodItFatura.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"),
														  ML.Valor("TabITENS_FATURASSingular").ToLower)))
		End If
		If Not _Tstamp.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"),
														  ML.Valor("TabITENS_FATURASSingular").ToLower)))
		End If
		DBItemFatura.Remove(Me, Trans)
	End Sub

	Public Shared Function CarregaDT(Filtro As FiltroItemFatura,
									 Optional ByVal nMaxReg As Integer = 0,
									 Optional ByVal Trans As Object = Nothing,
									 Optional UseDB As eDatabases = eDatabases.Producao) As DataTable
		CarregaDT = DBItemFatura.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
	End Function

End Class
