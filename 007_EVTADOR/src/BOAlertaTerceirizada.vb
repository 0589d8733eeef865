' Holds one BOAlertaTerceirizada row for a chamado and hands loading, listing, saving and removal
' to DBAlertaTerceirizada. The data layer receives the object itself (Me) and works with its
' Protected Friend fields. The Chamado property loads the related BOChamado from _CodChamado on
' first read and caches it. Carrega and CarregaAK1 drop that cache so the next read matches the
' newly loaded key. Salva checks the required fields before any database call. The shared
' SalvaNaoPerturbar writes the NaoPerturbar flag for a whole chamado after confirming that the
' chamado exists.
Imports SyleNia

Public Class BOAlertaTerceirizada
       ''' <summary>
       ''' Per-instance database selector; it is Producao unless a caller sets CurrentDB.
       ''' </summary>
       Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
       Public Property CurrentDB() As eDatabases
		Get
           	Return _DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property

	Protected Friend _CodAlertaTerceirizada As Integer?
	Public Property CodAlertaTerceirizada() As Integer?
		Get
			Return _CodAlertaTerceirizada
		End Get
		Set(ByVal Value As Integer?)
			_CodAlertaTerceirizada = Value
		End Set
	End Property

	Protected Friend _CodChamado As Integer?
	Public Property CodChamado() As Integer?
		Get
			Return _CodChamado
		End Get
		Set(ByVal Value As Integer?)
			_CodChamado = Value
		End Set
	End Property

	''' <summary>
	''' Cached BOChamado for _CodChamado, where Nothing means it is not loaded yet; ZeraObjeto,
	''' Carrega and CarregaAK1 reset it so the getter loads again.
	''' </summary>
	Protected Friend _refCodChamado As BOChamado
	Public ReadOnly Property Chamado() As BOChamado
		Get
			' The getter reloads when nothing is cached, when _CodChamado is empty, when the
			' cached call has no key, or when the cached key differs. For example, _CodChamado = 5
			' with a cached CodChamado of 3 reloads call 5, while a cached 5 is returned as it is.
			Dim reload As Boolean = False
			If _refCodChamado Is Nothing Then
				_refCodChamado = New BOChamado
				reload = True
			End If
			If Not reload And Not _CodChamado.HasValue Then
				reload = True
			End If
			If Not reload And Not _refCodChamado.CodChamado.HasValue Then
				reload = True
			End If
			' AndAlso is needed here because both .Value reads must run only when the earlier
			' checks left reload False, and that guarantees both keys have values.
			If Not reload AndAlso _refCodChamado.CodChamado.Value <> _CodChamado.Value Then
				reload = True
			End If
			If reload Then
				' With no key the caller gets a new empty BOChamado rather than Nothing; with a
				' key, the existing instance is reloaded in place.
				If Not _CodChamado.HasValue Then
					_refCodChamado = New BOChamado
				Else
					_refCodChamado.Carrega(_CodChamado.Value)
				End If
			End If
			Return _refCodChamado
		End Get
	End Property

	Protected Friend _Datahora As DateTime?
	Public Property Datahora() As DateTime?
		Get
			Return _Datahora
		End Get
		Set(ByVal Value As DateTime?)
			_Datahora = Value
		End Set
	End Property

	Protected Friend _DatahoraFim As DateTime?
	Public Property DatahoraFim() As DateTime?
		Get
			Return _DatahoraFim
		End Get
		Set(ByVal Value As DateTime?)
			_DatahoraFim = Value
		End Set
	End Property

	Protected Friend _NaoPerturbar As Boolean?
	Public Property NaoPerturbar() As Boolean?
		Get
			Return _NaoPerturbar
		End Get
		Set(ByVal Value As Boolean?)
			_NaoPerturbar = Value
		End Set
	End Property

	Protected Friend _Status As Integer?
	Public Property Status() As Integer?
		Get
			Return _Status
		End Get
		Set(ByVal Value As Integer?)
			_Status = Value
		End Set
	End Property

	Protected Friend _TipoAlerta As Integer?
	Public Property TipoAlerta() As Integer?
		Get
			Return _TipoAlerta
		End Get
		Set(ByVal Value As Integer?)
			_TipoAlerta = Value
		End Set
	End Property

       ''' <summary>
       ''' Clears every field, including the cached call; CurrentDB is left as it was.
       ''' </summary>
       Protected Sub ZeraObjeto()
		_CodAlertaTerceirizada = Nothing
		_CodChamado = Nothing
		_refCodChamado = Nothing
		_Datahora = Nothing
		_DatahoraFim = Nothing
		_NaoPerturbar = Nothing
		_Status = Nothing
		_TipoAlerta = Nothing
       End Sub

	''' <summary>
	''' Loads by primary key through DBAlertaTerceirizada, then clears the cached call so Chamado
	''' follows the loaded _CodChamado; the Boolean is whatever the data layer returns.
	''' </summary>
	Public Function Carrega(ByVal CodAlertaTerceirizada As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim retorno As Boolean = DBAlertaTerceirizada.Carrega(Me, CodAlertaTerceirizada, Trans)
		_refCodChamado = Nothing
           Return retorno
       End Function

       ''' <summary>
       ''' Looks the row up by the pair CodChamado and TipoAlerta; the cached call is cleared before
       ''' the load.
       ''' </summary>
       Public Function CarregaAK1(ByVal CodChamado As Integer, ByVal TipoAlerta As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		_refCodChamado = Nothing
           Return DBAlertaTerceirizada.CarregaAK1(Me, CodChamado, TipoAlerta, Trans)
       End Function

       Public Shared Function CarregaArray(ByVal Filtro As FiltroAlertaTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOAlertaTerceirizada()
           Return DBAlertaTerceirizada.CarregaArray(Filtro, nMaxReg, database, Trans)
       End Function

       ''' <summary>
       ''' Required fields are CodChamado, Datahora, NaoPerturbar, Status and TipoAlerta, checked in
       ''' that order, so the first missing one names the exception. DatahoraFim and
       ''' CodAlertaTerceirizada may be empty.
       ''' </summary>
       Public Sub Salva(Optional ByVal Trans As Object = Nothing)
           If Not _CodChamado.HasValue Then
               Throw New System.ApplicationException("Chamado : Campo obrigatório não preenchido.")
           End If
           If Not _Datahora.HasValue Then
               Throw New System.ApplicationException("DataHora : Campo obrigatório não preenchido.")
           End If
           If Not _NaoPerturbar.HasValue Then
               Throw New System.ApplicationException("Não Perturbar : Campo obrigatório não preenchido.")
           End If
           If Not _Status.HasValue Then
               Throw New System.ApplicationException("Status : Campo obrigatório não preenchido.")
           End If
           If Not _TipoAlerta.HasValue Then
               Throw New System.ApplicationException("Tipo Alerta : Campo obrigatório não preenchido.")
           End If
           DBAlertaTerceirizada.Salva(Me, Trans)
       End Sub

       ''' <summary>
       ''' Only a row that already has CodAlertaTerceirizada can be removed.
       ''' </summary>
       Public Sub Remove(Optional ByVal Trans As Object = Nothing)
           If Not _CodAlertaTerceirizada.HasValue Then
               Throw New System.ApplicationException("Este AlertaTerceirizada ainda não foi salvo no banco de dados para poder ser removido.")
           End If
           DBAlertaTerceirizada.Remove(Me, Trans)
	End Sub

	''' <summary>
	''' Rejects a missing key, then loads the chamado to confirm it exists before any write. The
	''' flag is written through the data layer against Producao with no transaction, whatever an
	''' instance's CurrentDB holds.
	''' </summary>
	Public Shared Sub SalvaNaoPerturbar(ByVal CodChamado As Integer?, ByVal NaoPerturbar As Boolean)
		If CodChamado Is Nothing Then
			Throw New ApplicationException("Chamado deve ser informado.")
		End If

		Dim oChamado As New BOChamado
		If Not oChamado.Carrega(CodChamado.Value) Then
			Throw New ApplicationException("Chamado não encontrado.")
		End If

		DBAlertaTerceirizada.SalvaNaoPerturbar(CodChamado, NaoPerturbar, eDatabases.Producao, Nothing)

	End Sub

End Class
