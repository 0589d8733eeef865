' Holds one BOLigacao record in nullable fields and sends loading, saving, removal, stamp updates
' and table queries to shared DBLigacao routines. String setters reject text longer than fixed
' column sizes, and setting Classificacao can also stamp HoraClassificacao. The Bairro, Chamado,
' Usuario and Servico properties each build their related object on demand from its code field and
' cache it. Both load methods clear those caches, so they are rebuilt from the freshly loaded
' codes. Clone copies a record while blanking its key, stamp, classification and times.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports TeldeRex

Public Class BOLigacao
	'Variáveis
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Protected Friend _Assinante As String
	Protected Friend _Classificacao As Integer?
	Protected Friend _CodBairro As Integer?
	Protected Friend _refCodBairro As BOBairro
	Protected Friend _CodChamado As Integer?
	Protected Friend _refCodChamado As BOChamado
	Protected Friend _CodLigacao As Integer?
	Protected Friend _CodUsuario As Integer?
	Protected Friend _refCodUsuario As BOUsuario
	Protected Friend _Endereco As String
	Protected Friend _HoraClassificacao As Date?
	Protected Friend _HoraFim As Date?
	Protected Friend _HoraInicio As Date?
	Protected Friend _Numeral As String
	Protected Friend _PrvCnn As String
	Protected Friend _Ramal As String
	Protected Friend _Sentido As Integer?
	Protected Friend _Telefone As String
	Protected Friend _TempoEspera As Single?
	Protected Friend _Tstamp As Integer?

	Protected Friend _CodServico As Integer?
	Protected Friend _refCodServico As BOServicoApoio

	'Auxiliares
	Public SaveAs As Boolean = False

	'Propriedades
	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(value As eDatabases)
			_DefaultDB = value
		End Set
	End Property

	Public Property Assinante() As String
		Get
			Return _Assinante
		End Get
		Set(Value As String)
			' Lengths above 50 throw with the localized column label, the limit and the rejected
			' text; each string setter below follows this pattern with its own limit.
			If Value.Length > 50 Then
				Throw (New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),
															  ML.Valor("frmLigacoesColASSINANTE"), "50", Value)))
			End If
			_Assinante = Value
		End Set
	End Property

	Public Property Classificacao() As Integer?
		Get
			Return _Classificacao
		End Get
		Set(Value As Integer?)
			' Only when BOMisc.Mudou returns True are both the value and HoraClassificacao
			' updated, the latter to BOMisc.DataHoraAtual; otherwise the setter leaves both fields
			' untouched.
			If BOMisc.Mudou(Value, _Classificacao) Then
				_HoraClassificacao = BOMisc.DataHoraAtual(Nothing, Nothing)
				_Classificacao = Value
			End If
		End Set
	End Property

	Public Property CodBairro() As Integer?
		Get
			Return _CodBairro
		End Get
		Set(Value As Integer?)
			_CodBairro = Value
		End Set
	End Property

	''' <summary>
	''' Rebuilds the cache when it is empty, when _CodBairro has no value, when the cached object
	''' has no code, or when the codes differ. For example, with _CodBairro = 3 and a cached
	''' BOBairro coded 8, it calls Carrega(3). A missing CodBairro yields a fresh unloaded BOBairro,
	''' never Nothing.
	''' </summary>
	Public ReadOnly Property Bairro() As BOBairro
		Get
			Dim bCarrega = False
			If _refCodBairro Is Nothing Then
				_refCodBairro = New BOBairro()
				_refCodBairro.CurrentDB = _DefaultDB
				bCarrega = True
			Else
				If Not _CodBairro.HasValue Then
					bCarrega = True
				Else
					If Not _refCodBairro.CodBairro.HasValue Then
						bCarrega = True
					Else
						If _refCodBairro.CodBairro <> _CodBairro Then
							bCarrega = True
						End If
					End If
				End If
			End If
			If bCarrega Then
				If CodBairro Is Nothing Then
					_refCodBairro = New BOBairro()
					_refCodBairro.CurrentDB = _DefaultDB
				Else
					_refCodBairro.CurrentDB = _DefaultDB
					_refCodBairro.Carrega(CodBairro, Nothing)
				End If
			End If
			Return _refCodBairro
		End Get
	End Property

	Public Property CodChamado() As Integer?
		Get
			Return _CodChamado
		End Get
		Set(Value As Integer?)
			_CodChamado = Value
		End Set
	End Property

	''' <summary>
	''' Same caching rule as Bairro, keyed on _CodChamado; BOChamado.Carrega takes a third argument,
	''' passed as Nothing.
	''' </summary>
	Public ReadOnly Property Chamado() As BOChamado
		Get
			Dim bCarrega = False
			If _refCodChamado Is Nothing Then
				_refCodChamado = New BOChamado()
				_refCodChamado.CurrentDB = _DefaultDB
				bCarrega = True
			Else
				If Not _CodChamado.HasValue Then
					bCarrega = True
				Else
					If Not _refCodChamado.CodChamado.HasValue Then
						bCarrega = True
					Else
						If _refCodChamado.CodChamado <> _CodChamado Then
							bCarrega = True
						End If
					End If
				End If
			End If
			If bCarrega Then
				If CodChamado Is Nothing Then
					_refCodChamado = New BOChamado()
					_refCodChamado.CurrentDB = _DefaultDB
				Else
					_refCodChamado.CurrentDB = _DefaultDB
					_refCodChamado.Carrega(CodChamado, Nothing, Nothing)
				End If
			End If
			Return _refCodChamado
		End Get
	End Property

	Public Property CodLigacao() As Integer?
		Get
			Return _CodLigacao
		End Get
		Set(Value As Integer?)
			_CodLigacao = Value
		End Set
	End Property

	Public Property CodUsuario() As Integer?
		Get
			Return _CodUsuario
		End Get
		Set(Value As Integer?)
			_CodUsuario = Value
		End Set
	End Property

	''' <summary>
	''' Same caching rule as Bairro, keyed on _CodUsuario.
	''' </summary>
	Public ReadOnly Property Usuario() As BOUsuario
		Get
			Dim bCarrega = False
			If _refCodUsuario Is Nothing Then
				_refCodUsuario = New BOUsuario()
				_refCodUsuario.CurrentDB = _DefaultDB
				bCarrega = True
			Else
				If Not _CodUsuario.HasValue Then
					bCarrega = True
				Else
					If Not _refCodUsuario.CodUsuario.HasValue Then
						bCarrega = True
					Else
						If _refCodUsuario.CodUsuario <> _CodUsuario Then
							bCarrega = True
						End If
					End If
				End If
			End If
			If bCarrega Then
				If CodUsuario Is Nothing Then
					_refCodUsuario = New BOUsuario()
					_refCodUsuario.CurrentDB = _DefaultDB
				Else
					_refCodUsuario.CurrentDB = _DefaultDB
					_refCodUsuario.Carrega(CodUsuario, Nothing)
				End If
			End If
			Return _refCodUsuario
		End Get
	End Property

	Public Property Endereco() As String
		Get
			Return _Endereco
		End Get
		Set(Value As String)
			If Value.Length > 100 Then
				Throw (New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),
															  ML.Valor("frmLigacoesColENDERECO"), "100", Value)))
			End If
			_Endereco = Value
		End Set
	End Property

	Public Property HoraClassificacao() As Date?
		Get
			Return _HoraClassificacao
		End Get
		Set(Value As Date?)
			_HoraClassificacao = Value
		End Set
	End Property

	Public Property HoraFim() As Date?
		Get
			Return _HoraFim
		End Get
		Set(Value As Date?)
			_HoraFim = Value
		End Set
	End Property

	Public Property HoraInicio() As Date?
		Get
			Return _HoraInicio
		End Get
		Set(Value As Date?)
			_HoraInicio = Value
		End Set
	End Property

	Public Property Numeral() As String
		Get
			Return _Numeral
		End Get
		Set(Value As String)
			If Value.Length > 10 Then
				Throw (New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),
															  ML.Valor("frmLigacoesColNUMERAL"), "10", Value)))
			End If
			_Numeral = Value
		End Set
	End Property

	Public Property PrvCnn() As String
		Get
			Return _PrvCnn
		End Get
		Set(Value As String)
			If Value.Length > 20 Then
				Throw (New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),
															  ML.Valor("frmLigacoesColPRV_CNN"), "20", Value)))
			End If
			_PrvCnn = Value
		End Set
	End Property

	Public Property Ramal() As String
		Get
			Return _Ramal
		End Get
		Set(Value As String)
			' Ramal accepts at most 4 characters, so "1234" is stored and "12345" throws.
			If Value.Length > 4 Then
				Throw (New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),
															  ML.Valor("frmLigacoesColRAMAL"), "4", Value)))
			End If
			_Ramal = Value
		End Set
	End Property

	Public Property Sentido() As Integer?
		Get
			Return _Sentido
		End Get
		Set(Value As Integer?)
			_Sentido = Value
		End Set
	End Property

	Public Property Telefone() As String
		Get
			Return _Telefone
		End Get
		Set(Value As String)
			If Value.Length > 20 Then
				Throw (New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),
															  ML.Valor("frmLigacoesColTELEFONE"), "20", Value)))
			End If
			_Telefone = Value
		End Set
	End Property

	Public Property TempoEspera() As Single?
		Get
			Return _TempoEspera
		End Get
		Set(Value As Single?)
			_TempoEspera = Value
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

	Public Property CodServico() As Integer?
		Get
			Return _CodServico
		End Get
		Set(Value As Integer?)
			_CodServico = Value
		End Set
	End Property

	''' <summary>
	''' Same caching rule as Bairro, keyed on _CodServico, and reset by ZeraObjeto, Carrega and
	''' CarregaPrvCNN like the other caches.
	''' </summary>
	Public ReadOnly Property Servico() As BOServicoApoio
		Get
			Dim bCarrega = False
			If _refCodServico Is Nothing Then
				_refCodServico = New BOServicoApoio()
				_refCodServico.CurrentDB = _DefaultDB
				bCarrega = True
			Else
				If Not _CodServico.HasValue Then
					bCarrega = True
				Else
					If Not _refCodServico.CodServico.HasValue Then
						bCarrega = True
					Else
						If _refCodServico.CodServico <> _CodServico Then
							bCarrega = True
						End If
					End If
				End If
			End If
			If bCarrega Then
				If CodServico Is Nothing Then
					_refCodServico = New BOServicoApoio()
					_refCodServico.CurrentDB = _DefaultDB
				Else
					_refCodServico.CurrentDB = _DefaultDB
					_refCodServico.Carrega(CodServico, Nothing)
				End If
			End If
			Return _refCodServico
		End Get
	End Property

	'Metodos
	Protected Sub ZeraObjeto()
		' Strings reset to String.Empty and nullable fields to no value, so the required-field
		' checks in Salva reject a zeroed object.
		_Assinante = String.Empty
		_Classificacao = Nothing
		_CodBairro = Nothing
		_refCodBairro = Nothing
		_CodChamado = Nothing
		_refCodChamado = Nothing
		_CodLigacao = Nothing
		_CodUsuario = Nothing
		_refCodUsuario = Nothing
		_Endereco = String.Empty
		_HoraClassificacao = Nothing
		_HoraFim = Nothing
		_HoraInicio = Nothing
		_Numeral = String.Empty
		_PrvCnn = String.Empty
		_Ramal = String.Empty
		_Sentido = Nothing
		_Telefone = String.Empty
		_TempoEspera = Nothing
		_Tstamp = Nothing

		_CodServico = Nothing
		_refCodServico = Nothing

	End Sub

	Public Function Carrega(CodLigacao As Integer, Optional Trans As Object = Nothing) As Boolean
		Carrega = DBLigacao.Carrega(Me, CodLigacao, Trans)
		' Clearing every cached related object after the load means the next Bairro, Chamado,
		' Usuario or Servico read rebuilds it from the codes just loaded.
		_refCodBairro = Nothing
		_refCodChamado = Nothing
		_refCodUsuario = Nothing
		_refCodServico = Nothing
	End Function

	''' <summary>
	''' Loads by the PrvCNN key, passed as a Long even though the PrvCnn property is a string; the
	''' caches are then cleared for the same reason as in Carrega.
	''' </summary>
	Public Function CarregaPrvCNN(PrvCNN as Long, Optional Trans As Object = Nothing) As Boolean
		CarregaPrvCNN = DBLigacao.CarregaPrvCNN(Me, PrvCNN, Trans)
		_refCodBairro = Nothing
		_refCodChamado = Nothing
		_refCodUsuario = Nothing
		_refCodServico = Nothing
	End Function

	Public Sub Salva(Optional ByVal Trans As Object = Nothing, Optional ByVal Force as Boolean = false)
		' Required fields are checked in the order Classificacao, HoraInicio, Ramal, Sentido,
		' Telefone, and the first missing one throws. CodLigacao and Tstamp are not checked, and
		' Force is only passed on to DBLigacao.Salva.
		If Not _Classificacao.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),
														  ML.Valor("frmLigacoesColCLASSIFICACAO"))))
		End If
		If Not _HoraInicio.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),
														  ML.Valor("frmLigacoesColHORA_INICIO"))))
		End If
		' VB string equality treats Nothing as equal to String.Empty, so this rejects both an
		' unset Ramal and an empty one.
		If _Ramal = String.Empty Then
			Throw (New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),
														  ML.Valor("frmLigacoesColRAMAL"))))
		End If
		If Not _Sentido.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),
														  ML.Valor("frmLigacoesColSENTIDO"))))
		End If
		If _Telefone = String.Empty Then
			Throw (New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"),
														  ML.Valor("frmLigacoesColTELEFONE"))))
		End If
		DBLigacao.Salva(Me, Trans, Force)
	End Sub

	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Removal needs both the key and Tstamp; either missing raises the same message, using the
		' lower-cased singular table label.
		If Not _CodLigacao.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"),
														  ML.Valor("TabLIGACOESSingular").ToLower)))
		End If
		If Not _Tstamp.HasValue Then
			Throw (New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"),
														  ML.Valor("TabLIGACOESSingular").ToLower)))
		End If
		DBLigacao.Remove(Me, Trans)
	End Sub

	Public Shared Function CarregaDT(Filtro As FiltroLigacao,
									 Optional ByVal nMaxReg As Integer = 0,
									 Optional ByVal Trans As Object = Nothing,
									 Optional ByVal IncluiChamado As Boolean = False,
									 Optional ByVal UseDB As eDatabases = eDatabases.Producao,
									 Optional sFiltroServicos as String = "") As DataTable
		CarregaDT = DBLigacao.CarregaDT(Filtro, nMaxReg, Trans, IncluiChamado, UseDB, sFiltroServicos)
	End Function

	Public Shared Function CarregaDTAbertura(Filtro As FiltroLigacao,
									 Optional ByVal nMaxReg As Integer = 0,
									 Optional ByVal Trans As Object = Nothing,
									 Optional ByVal IncluiChamado As Boolean = False,
									 Optional ByVal UseDB As eDatabases = eDatabases.Producao,
									 Optional sFiltroServicos As String = "") As DataTable
		CarregaDTAbertura = DBLigacao.CarregaDTAbertura(Filtro, nMaxReg, Trans, IncluiChamado, UseDB, sFiltroServicos)
	End Function

	Public Shared Function CarregaArray(Filtro As FiltroLigacao,
										Optional ByVal nMaxReg As Integer = 0,
										Optional ByVal Trans As Object = Nothing,
										Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOLigacao()
		CarregaArray = DBLigacao.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
	End Function

	Public Shared Function CarregaDTEndereco(Filtro As FiltroLigacao,
											 Optional ByVal nMaxReg As Integer = 0,
											 Optional ByVal Trans As Object = Nothing,
											 Optional ByVal oDataBase As eDatabases? = Nothing) As DataTable
		' A Nothing oDataBase falls back to eDatabases.Producao through the If operator, matching
		' the default the other query methods use.
		CarregaDTEndereco = DBLigacao.CarregaDTEndereco(Filtro, nMaxReg, Trans, If(oDataBase, eDatabases.Producao))
	End Function

	Public Function Clone() As BOLigacao
		' MemberwiseClone makes a shallow copy, so the clone shares the cached BOBairro,
		' BOChamado, BOUsuario and BOServicoApoio instances and keeps the codes, strings,
		' CurrentDB and SaveAs.
		Clone = MemberwiseClone()
		' With the key and Tstamp blanked, Remove on the copy throws. Classificacao and HoraInicio
		' are cleared as well, so Salva throws until the caller sets them again. Writing the
		' fields directly bypasses the Classificacao setter, so no time stamp is taken here.
		Clone._CodLigacao = Nothing
		Clone._Tstamp = Nothing
		Clone._Classificacao = Nothing
		Clone._HoraInicio = Nothing
		Clone._HoraFim = Nothing
		Clone._HoraClassificacao = Nothing
	End Function

	''' <summary>
	''' Passes the optional filter, which may be Nothing, straight to DBLigacao.MaiorHoraInicio and
	''' returns its nullable date.
	''' </summary>
	Public Shared Function MaiorHoraInicio(Optional Filtro As FiltroLigacao = Nothing, Optional Trans As Object = Nothing) As Date?
		MaiorHoraInicio = DBLigacao.MaiorHoraInicio(Filtro, Trans)
	End Function

	''' <summary>
	''' Hands this object and the optional transaction to DBLigacao.UpdateStamp.
	''' </summary>
	Public Sub UpdateStamp(Optional ByVal Trans As Object = Nothing)
		DBLigacao.UpdateStamp(Me, Trans)
	End Sub

End Class
