' Holds a reference record with address, name, number, city and Bairro codes, an optional
' BOInfoGPS, and routes each load, save, removal and GPS update to DBReferencia. The Bairro and
' Cidade objects are cached in the _ref fields and reloaded on read whenever the cached code no
' longer matches the stored one. Carrega clears both caches after loading. Salva validates the
' required fields and any attached GPS info before persisting, and Remove needs both code and
' timestamp. The IGeo and IInfoGPS members expose the GPS info set through SetInfoGPS.
Imports SyleNia
Imports SAPHHBO
Imports TeldeRex


Public Class BOReferencia

	Implements IGeo, IInfoGPS

	Protected Friend _CodBairro As Nullable(Of Int32)
	Protected Friend _refCodBairro As BOBairro
	Property CodBairro() As Nullable(Of Int32)
		Get
			Return _CodBairro
		End Get
		Set(ByVal vData As Nullable(Of Int32))
			_CodBairro = vData
		End Set
	End Property
	''' <summary>
	''' Reloads when there is no cache, when either code is empty, or when the codes differ. For
	''' example, _CodBairro 5 with a cached object for 3 calls Carrega(5) into that object. The
	''' earlier checks ensure both codes have values before .Value is compared, and an empty
	''' _CodBairro yields a fresh empty BOBairro rather than Nothing.
	''' </summary>
	ReadOnly Property Bairro() As BOBairro Implements IInfoGPS.Bairro
		Get
			Dim vLimpa As Boolean = False
			If _refCodBairro Is Nothing Then
				_refCodBairro = New BOBairro
				vLimpa = True
			End If
			If Not vLimpa And Not _CodBairro.HasValue Then
				vLimpa = True
			End If
			If Not vLimpa And Not _refCodBairro.CodBairro.HasValue Then
				vLimpa = True
			End If
			If Not vLimpa Then
				If _refCodBairro.CodBairro.Value <> _CodBairro.Value Then
					vLimpa = True
				End If
			End If
			If vLimpa Then
				If Not _CodBairro.HasValue Then
					_refCodBairro = New BOBairro
				Else
					_refCodBairro.Carrega(_CodBairro.Value, Nothing)
				End If
			End If
			Return _refCodBairro
		End Get
	End Property

	Protected Friend _CodReferencia As Nullable(Of Int32)
	Property CodReferencia() As Nullable(Of Int32)
		Get
			Return _CodReferencia
		End Get
		Set(ByVal vData As Nullable(Of Int32))
			_CodReferencia = vData
		End Set
	End Property


	Protected Friend _CodCidade As Nullable(Of Int32)
	Protected Friend _refCodCidade As BOCidade
	Property CodCidade() As Nullable(Of Int32)
		Get
			Return _CodCidade
		End Get
		Set(ByVal vData As Nullable(Of Int32))
			_CodCidade = vData
		End Set
	End Property
	''' <summary>
	''' Uses the same reconciliation as Bairro: a missing cache, an empty code on either side or
	''' differing codes cause a reload through Carrega, or a fresh empty BOCidade when _CodCidade
	''' has no value.
	''' </summary>
	ReadOnly Property Cidade() As BOCidade
		Get
			Dim vLimpa As Boolean = False
			If _refCodCidade Is Nothing Then
				_refCodCidade = New BOCidade
				vLimpa = True
			End If
			If Not vLimpa And Not _CodCidade.HasValue Then
				vLimpa = True
			End If
			If Not vLimpa And Not _refCodCidade.CodCidade.HasValue Then
				vLimpa = True
			End If
			If Not vLimpa Then
				If _refCodCidade.CodCidade.Value <> _CodCidade.Value Then
					vLimpa = True
				End If
			End If
			If vLimpa Then
				If Not _CodCidade.HasValue Then
					_refCodCidade = New BOCidade
				Else
					_refCodCidade.Carrega(_CodCidade.Value, Nothing)
				End If
			End If
			Return _refCodCidade
		End Get
	End Property

	Protected Friend _Endereco As String
	Property Endereco() As String Implements IInfoGPS.Endereco
		Get
			Return _Endereco
		End Get
		Set(ByVal vData As String)
			' Values longer than 100 characters throw an ApplicationException and leave the stored
			' address unchanged. Nome uses the same 100 limit and Numeral a limit of 10.
			If vData.Length > 100 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmReferenciasColENDERECO"), "100", vData))
			End If
			_Endereco = vData
		End Set
	End Property

	Protected Friend _Nome As String
	Property Nome() As String
		Get
			Return _Nome
		End Get
		Set(ByVal vData As String)
			If vData.Length > 100 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmReferenciasColNOME"), "100", vData))
			End If
			_Nome = vData
		End Set
	End Property

	Protected Friend _Numeral As String
	Property Numeral() As String Implements IInfoGPS.Numeral
		Get
			Return _Numeral
		End Get
		Set(ByVal vData As String)
			If vData.Length > 10 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmReferenciasColNUMERAL"), "10", vData))
			End If
			_Numeral = vData
		End Set
	End Property

	Protected Friend _Tstamp As Nullable(Of Int32)
	Property Tstamp() As Nullable(Of Int32)
		Get
			Return _Tstamp
		End Get
		Set(ByVal vData As Nullable(Of Int32))
			_Tstamp = vData
		End Set
	End Property

	Protected Friend _InfoGPS As BOInfoGPS
	Protected Friend _Ativo As Nullable(Of Boolean)

	''' <summary>
	''' Strings become String.Empty, which Salva treats as not filled, and clearing the _ref caches
	''' makes Bairro and Cidade rebuild on the next read.
	''' </summary>
	Protected Sub ZeraObjeto()
		_CodBairro = Nothing ' Int32
		_refCodBairro = Nothing
		_CodReferencia = Nothing ' Int32
		_CodCidade = Nothing ' Int32
		_refCodCidade = Nothing
		_Endereco = String.Empty
		_Nome = String.Empty
		_Numeral = String.Empty
		_Tstamp = Nothing ' Int32
		_InfoGPS = Nothing
		_Ativo = Nothing
	End Sub

	Public Shared Function CarregaArray(ByVal Filtro As FiltroReferencia, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOReferencia()
		CarregaArray = DBReferencia.CarregaArray(Filtro, nMaxReg, Trans)
	End Function

	''' <summary>
	''' Copies only the InfoGPS part of the given filter into a FiltroReferencia, passes 0 for
	''' nMaxReg and no transaction, and returns the BOReferencia array typed as IInfoGPS().
	''' </summary>
	Public Shared Function CarregaArrayInfoGPS(ByVal Filtro As FiltroInfoGPS) As IInfoGPS()
		Return DBReferencia.CarregaArray(New FiltroReferencia With {.InfoGPS = Filtro.InfoGPS}, 0, Nothing)
	End Function

	Public Function Carrega(ByVal CodReferencia As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim Retorno As Boolean = DBReferencia.Carrega(Me, CodReferencia, Trans)
		' Dropping the cached objects makes the next Bairro or Cidade read fetch them for the
		' newly loaded codes. The load result is kept in Retorno first so it is returned after
		' this cleanup.
		_refCodBairro = Nothing
		_refCodCidade = Nothing
		Carrega = Retorno
	End Function

	Public Function CarregaAK1(ByVal CodCidade As Int32, ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
		CarregaAK1 = DBReferencia.CarregaAK1(Me, CodCidade, FiltroNome, Trans)
	End Function

	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroReferencia, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
		DBReferencia.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroReferencia, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
		DBReferencia.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

	Public Sub Salva(Optional ByVal Trans As Object = Nothing) Implements IInfoGPS.Salva
		' Checks run in the order name, address, number, city, Bairro, and the first missing one
		' throws. VB string equality treats Nothing as equal to String.Empty, so an unset string
		' also fails.
		If _Nome = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmReferenciasColNOME")))
		End If
		If _Endereco = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmReferenciasColENDERECO")))
		End If
		If _Numeral = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmReferenciasColNUMERAL")))
		End If
		If _CodCidade Is Nothing Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmReferenciasColCOD_Cidade")))
		End If
		If _CodBairro Is Nothing Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmReferenciasColCOD_BAIRRO")))
		End If
		' GPS info is optional: Nothing passes, but an attached BOInfoGPS whose Valido is false
		' blocks the save.
		If _InfoGPS IsNot Nothing AndAlso Not _InfoGPS.Valido Then
			Throw New ApplicationException(ML.Valor("WGeorreferenciaInvalida"))
		End If
		DBReferencia.Salva(Me, Trans)
	End Sub

	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Code and timestamp are both required and both failures raise the same message, so only a
		' saved or loaded record can be removed.
		If _CodReferencia Is Nothing Then
			Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabReferenciasSingular").ToLower))
		End If
		If _Tstamp Is Nothing Then
			Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabReferenciasSingular").ToLower))
		End If
		DBReferencia.Remove(Me, Trans)
	End Sub

	Public Shared Sub UpdateGPS(ByVal CodReferencia As Integer, ByVal geocode As GeocoderResposta, Optional ByVal Trans As Object = Nothing)
		' Writes GPS data only when the geocoder returned no error text and a latitude; otherwise
		' nothing happens. The radius comes from Geocoder.Raio applied to the result's quality.
		If String.IsNullOrWhiteSpace(geocode.Erro) And geocode.Latitude IsNot Nothing Then
			Dim info As New BOInfoGPS With {
				.Marcador = New BOGPSCoordenada(geocode.Latitude.Value, geocode.Longitude.Value),
				.raio = Geocoder.Raio(geocode.Qualidade.Value)
			}
			DBReferencia.UpdateGPS(CodReferencia, info, Trans)
		End If
	End Sub


	'#CUSTOM_CODE_AREA_BEGIN:BOReferencia:Properties
	'#CUSTOM_CODE_AREA_END
	Public ReadOnly Property InfoGPS As BOInfoGPS
		Get
			Return _InfoGPS
		End Get
	End Property

	Public ReadOnly Property EhHospital As Boolean Implements IGeo.EhHospital
		Get
			Return False
		End Get
	End Property

	''' <summary>
	''' IGeo identifies the record by CodReferencia. EhHospital, EhBase and EhRegiao return False,
	''' and CodHospital always reads Nothing because its setter discards values.
	''' </summary>
	Public ReadOnly Property Cod As Integer? Implements IGeo.Cod
		Get
			Return CodReferencia
		End Get
	End Property

	Public Property CodHospital As Integer? Implements IGeo.CodHospital
		Get
			Return Nothing
		End Get
		Set(value As Integer?)
			'noop
		End Set
	End Property
	Public ReadOnly Property GeoReferenciado As Boolean Implements IGeo.GeoReferenciado
		Get
			' Counts as georeferenced only when GPS info is attached and carries a marker
			' coordinate.
			Return InfoGPS IsNot Nothing AndAlso InfoGPS.Marcador IsNot Nothing
		End Get
	End Property


	Public Property Ativo As Boolean?
		Get
			Return _Ativo
		End Get
		Set(value As Boolean?)
			_Ativo = value
		End Set
	End Property

	Public ReadOnly Property EhBase As Boolean Implements IGeo.EhBase
		Get
			Return False
		End Get
	End Property

	Public ReadOnly Property EhRegiao As Boolean Implements IGeo.EhRegiao
		Get
			Return False
		End Get
	End Property


	''' <summary>
	''' One method fulfils both interfaces and replaces the GPS info without checking it; validity
	''' is checked only in Salva.
	''' </summary>
	Public Sub SetInfoGPS(info As BOInfoGPS) Implements IGeo.SetInfoGPS, IInfoGPS.SetInfoGPS
		_InfoGPS = info
	End Sub


	Public Function Dentro(ponto As BOGPSCoordenada) As Boolean Implements IGeo.Dentro
		' Without GPS info no point is inside; otherwise the test is delegated to
		' BOInfoGPS.Dentro.
		If InfoGPS IsNot Nothing Then
			Return InfoGPS.Dentro(ponto)
		Else
			Return False
		End If

	End Function

	Public Sub New()
	End Sub
End Class
