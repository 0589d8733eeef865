''' <summary>
''' Maps values for a terceirizada: each row pairs a ValorLocal with the ValorTerceirizada to use
''' for a given Tipo. A row saved without ValorLocal acts as the default for that terceirizada and
''' Tipo. Instances load and save through DBTerceirizadaTradutor, and the Terceirizada property
''' loads and caches the related object. BuscaValor resolves a value by trying the exact row, then
''' the default, then the input itself. AtualizaTermosTradutor replaces every row of one Tipo inside
''' a single transaction.
''' </summary>
Public Class BOTerceirizadaTradutor
       Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
       Public Property CurrentDB() As eDatabases
		Get
           	Return _DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property

	Protected Friend _CodTerceirizadaTradutor As Integer?
	Public Property CodTerceirizadaTradutor() As Integer?
		Get
			Return _CodTerceirizadaTradutor
		End Get
		Set(ByVal Value As Integer?)
			_CodTerceirizadaTradutor = Value
		End Set
	End Property

	Protected Friend _CodTerceirizada As Integer?
	Public Property CodTerceirizada() As Integer?
		Get
			Return _CodTerceirizada
		End Get
		Set(ByVal Value As Integer?)
			_CodTerceirizada = Value
		End Set
	End Property

	''' <summary>
	''' Cached terceirizada; ZeraObjeto, Carrega and CarregaAK1 reset it.
	''' </summary>
	Protected Friend _refCodTerceirizada As BOTerceirizada
	Public ReadOnly Property Terceirizada() As BOTerceirizada
		Get
			' Reloads when nothing is cached, when either key is missing, or when the cached key
			' differs; with no _CodTerceirizada the result is a new empty object.
			Dim reload As Boolean = False
			If _refCodTerceirizada Is Nothing Then
				_refCodTerceirizada = New BOTerceirizada
				reload = True
			End If
			If Not reload And Not _CodTerceirizada.HasValue Then
				reload = True
			End If
			If Not reload And Not _refCodTerceirizada.CodTerceirizada.HasValue Then
				reload = True
			End If
			If Not reload AndAlso _refCodTerceirizada.CodTerceirizada.Value <> _CodTerceirizada.Value Then
				reload = True
			End If
			If reload Then
				If Not _CodTerceirizada.HasValue Then
					_refCodTerceirizada = New BOTerceirizada
				Else
					_refCodTerceirizada.Carrega(_CodTerceirizada.Value)
				End If
			End If
			Return _refCodTerceirizada
		End Get
	End Property

	Protected Friend _tipo As Integer?
	Public Property Tipo() As Integer?
		Get
			Return _tipo
		End Get
		Set(ByVal Value As Integer?)
			_tipo = Value
		End Set
	End Property

	Protected Friend _valorLocal As String
	Public Property ValorLocal() As String
		Get
			Return _valorLocal
		End Get
		Set(ByVal Value As String)
			_valorLocal = Value
		End Set
	End Property

	Protected Friend _valorTerceirizada As String
	Public Property ValorTerceirizada() As String
		Get
			Return _valorTerceirizada
		End Get
		Set(ByVal Value As String)
			_valorTerceirizada = Value
		End Set
	End Property

       ''' <summary>
       ''' Strings are reset to String.Empty rather than Nothing.
       ''' </summary>
       Protected Sub ZeraObjeto()
		_CodTerceirizadaTradutor = Nothing
		_CodTerceirizada = Nothing
		_refCodTerceirizada = Nothing
		_tipo = Nothing
		_valorLocal = String.Empty
		_valorTerceirizada = String.Empty
       End Sub

	Public Function Carrega(ByVal CodTerceirizadaTradutor As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim retorno As Boolean = DBTerceirizadaTradutor.Carrega(Me, CodTerceirizadaTradutor, Trans)
		_refCodTerceirizada = Nothing
           Return retorno
       End Function

       ''' <summary>
       ''' Looks the row up by the triple CodTerceirizada, Tipo and ValorLocal; BuscaValorPadrao
       ''' passes Nothing as ValorLocal to ask for the default row.
       ''' </summary>
       Public Function CarregaAK1(ByVal CodTerceirizada As Integer, ByVal Tipo As Integer, ByVal ValorLocal As String, Optional ByVal Trans As Object = Nothing) As Boolean
		_refCodTerceirizada = Nothing
           Return DBTerceirizadaTradutor.CarregaAK1(Me, CodTerceirizada, Tipo, ValorLocal, Trans)
       End Function

       Public Shared Function CarregaArray(ByVal Filtro As FiltroTerceirizadaTradutor, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOTerceirizadaTradutor()
           Return DBTerceirizadaTradutor.CarregaArray(Filtro, nMaxReg, database, Trans)
       End Function

       ''' <summary>
       ''' Requires CodTerceirizada, Tipo and a non-blank ValorTerceirizada. ValorLocal may be
       ''' empty, and AtualizaTermosTradutor saves default rows that way.
       ''' </summary>
       Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		If Not _CodTerceirizada.HasValue Then
			Throw New System.ApplicationException("Terceirizada: Campo obrigatório não preenchido.")
		End If
		If Not _tipo.HasValue Then
			Throw New System.ApplicationException("Tipo: Campo obrigatório não preenchido.")
		End If
           If String.IsNullOrWhiteSpace(_valorTerceirizada) Then
               Throw New System.ApplicationException("Valor Terceirizada: Campo obrigatório não preenchido.")
           End If
           DBTerceirizadaTradutor.Salva(Me, Trans)
	End Sub

	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		If Not _CodTerceirizadaTradutor.HasValue Then
			Throw New System.ApplicationException("Este item de Terceirizada Tradutor ainda não foi salvo no banco de dados para poder ser removido.")
		End If
		DBTerceirizadaTradutor.Remove(Me, Trans)
	End Sub

	''' <summary>
	''' Example: with a row mapping "A" to "B" the result is "B". With no such row but a default of
	''' "D" it is "D", and with neither it is "A" unchanged. A default whose ValorTerceirizada is
	''' empty counts as no default.
	''' </summary>
	Public Shared Function BuscaValor(ByVal CodTerceirizada As Integer, ByVal Tipo As eTradutorTipo, ByVal ValorLocal As String) As String
		Dim oTradutor As New BOTerceirizadaTradutor
		If oTradutor.CarregaAK1(CodTerceirizada, Tipo, ValorLocal) Then
			Return oTradutor.ValorTerceirizada
		Else
			Dim valorPadrao As String = BuscaValorPadrao(CodTerceirizada, Tipo)
			If Not String.IsNullOrEmpty(valorPadrao) Then
				Return valorPadrao
			Else
				Return ValorLocal
			End If
		End If
	End Function

	''' <summary>
	''' Returns the default row's value, or String.Empty when no default row loads.
	''' </summary>
	Public Shared Function BuscaValorPadrao(ByVal CodTerceirizada As Integer, ByVal Tipo As eTradutorTipo) As String
		Dim oTradutor As New BOTerceirizadaTradutor
		If oTradutor.CarregaAK1(CodTerceirizada, Tipo, Nothing) Then
			Return oTradutor.ValorTerceirizada
		Else
			Return String.Empty
		End If
	End Function

	''' <summary>
	''' The load result is ignored, so the caller gets an object even when no default row exists and
	''' must check its fields itself.
	''' </summary>
	Public Shared Function BuscaObjetoPadrao(ByVal CodTerceirizada As Integer, ByVal Tipo As eTradutorTipo) As BOTerceirizadaTradutor
		Dim oTradutor As New BOTerceirizadaTradutor
		oTradutor.CarregaAK1(CodTerceirizada, Tipo, Nothing)
		Return oTradutor
	End Function

	''' <summary>
	''' First deletes all rows for this CodTerceirizada and Tipo. Then it saves the default, if
	''' ValorPadrao is not blank, and one row for each key of Valores, all in one transaction. Any
	''' failure, including Salva rejecting a key whose value is blank, rolls back the delete too, so
	''' the old rows survive.
	''' </summary>
	Public Shared Sub AtualizaTermosTradutor(ByVal CodTerceirizada As Integer, ByVal Tipo As eTradutorTipo, ByVal ValorPadrao As String, ByVal Valores As System.Collections.Specialized.NameValueCollection)
		Dim Trans As Object = Nothing
           Try
               Trans = DBControl.CriaTransacao(eDatabases.Producao)
               ' Deleting first lets the new set replace the old one entirely, so keys left out of
               ' Valores lose their mapping.
               DBTerceirizadaTradutor.Remove(New FiltroTerceirizadaTradutor With {.CodTerceirizada = CodTerceirizada, .Tipo = Tipo}, Trans)
               If Not String.IsNullOrWhiteSpace(ValorPadrao) Then
                   Dim NovoPadrao As New BOTerceirizadaTradutor With {.CodTerceirizada = CodTerceirizada, .Tipo = Tipo, .ValorTerceirizada = ValorPadrao}
                   NovoPadrao.Salva(Trans)
               End If
               ' The NameValueCollection indexer joins several values stored under one key with
               ' commas, so a repeated key becomes one row.
               For Each Key As String In Valores.AllKeys
                   Dim termo As New BOTerceirizadaTradutor With {.CodTerceirizada = CodTerceirizada, .Tipo = Tipo, .ValorLocal = Key, .ValorTerceirizada = Valores(Key)}
                   termo.Salva(Trans)
               Next
               DBControl.FinalizaTransacao(Trans, True)
           Catch ex As Exception
               ' Trans is still Nothing if CriaTransacao itself failed, and then there is nothing
               ' to roll back.
               If Trans IsNot Nothing Then
                   DBControl.FinalizaTransacao(Trans, False)
               End If
               ' The original exception is rethrown after the rollback.
               Throw
           End Try

       End Sub

   End Class
