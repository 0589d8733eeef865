' BORegiao holds one region record (database, central code, region code, name, timestamp). It
' sends loading, listing, saving and removal to DBRegiao, and checks the required fields before
' saving or removing. The Central property builds its BOCentral lazily and reloads it when
' CodCentral no longer matches the cached object. Carrega and CarregaAK1 drop that cached object,
' so it is rebuilt on the next read. The shared RetornaRegiao and RetornaPrimeiraRegiao find the
' first region link of a bairro through BORegiaoLocal and then load that region.
#Region "Imports"
Imports TeldeRex
Imports SyleNia

#End Region

Public Class BORegiao
	Protected Friend _Database As eDatabases = eDatabases.Producao
	Protected Friend _CodCentral As Integer?
	Protected Friend _Central As BOCentral
	Protected Friend _CodRegiao As Integer?
	Protected Friend _Nome As String
	Protected Friend _Tstamp As Integer?


#Region "Propriedades"
	Public Property Database As eDatabases
		Get
			Database = _Database
		End Get
		Set(Value As eDatabases)
			_Database = Value
		End Set
	End Property

	Public Property CodCentral As Integer?
		Get
			CodCentral = _CodCentral
		End Get
		Set(Value As Integer?)
			_CodCentral = Value
		End Set
	End Property

	''' <summary>
	''' The BOCentral is created on first read. After that it is reloaded only when BOMisc.Mudou
	''' reports a change between the cached CodCentral and _CodCentral. With no central code, an
	''' empty BOCentral on the current database is returned instead of Nothing.
	''' </summary>
	Public ReadOnly Property Central As BOCentral
		Get
			Dim bRecarrega As Boolean = False
			If _Central Is Nothing Then
				_Central = New BOCentral
				_Central.CurrentDB = _Database
				bRecarrega = True
			End If
			If Not bRecarrega AndAlso BOMisc.Mudou(_Central.CodCentral, _CodCentral) Then
				bRecarrega = True
			End If
			If bRecarrega Then
				If Not _CodCentral.HasValue Then
					_Central = New BOCentral
					_Central.CurrentDB = _Database
				Else
					_Central.CurrentDB = _Database
					_Central.Carrega(_CodCentral)
				End If
			End If
			Central = _Central
		End Get
	End Property

	Public Property CodRegiao As Integer?
		Get
			CodRegiao = _CodRegiao
		End Get
		Set(Value As Integer?)
			_CodRegiao = Value
		End Set
	End Property

	Public Property Nome As String
		Get
			Nome = _Nome
		End Get
		Set(Value As String)
            ' A Nothing value passes, because Value?.Length gives Nothing and the condition is
            ' false. A value over 50 characters throws a localized message that names the field,
            ' the limit and the rejected value.
            If Value?.Length > 50 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmRegioesColNOME"), "50", Value))
            _Nome = Value
		End Set
	End Property

	Public Property Tstamp As Integer?
		Get
			Tstamp = _Tstamp
		End Get
		Set(Value As Integer?)
			_Tstamp = Value
		End Set
	End Property


#End Region

#Region "Métodos"
	''' <summary>
	''' Loading replaces the fields, including CodCentral, so the cached Central is cleared. It is
	''' then rebuilt from the new code on the next read. The result is whatever DBRegiao.Carrega
	''' returns.
	''' </summary>
	Public Function Carrega(codRegiao As Integer, Optional ByVal trans As Object = Nothing) As Boolean
        Carrega = DBRegiao.Carrega(Me, codRegiao, trans)
		_Central = Nothing
    End Function
	''' <summary>
	''' Loads by the alternate key, which is a central code plus a name. It clears the cached
	''' Central for the same reason Carrega does.
	''' </summary>
	Public Function CarregaAK1(codCentral As Integer?, filtroNome As String, Optional ByVal trans As Object = Nothing) As Boolean
		CarregaAK1 = DBRegiao.CarregaAK1(Me, codCentral, filtroNome, trans)
		_Central = Nothing
	End Function
	''' <summary>
	''' This is the same query as CarregaListaAK1Excecao with no exclusion list. Because maxReg is
	''' an Integer, its Nothing default arrives as 0.
	''' </summary>
	Public Shared Function CarregaListaAK1(filtro As FiltroRegiao, Optional ByVal maxReg As Integer = Nothing, Optional ByVal trans As Object = Nothing) As List(Of ListItem)
		CarregaListaAK1 = DBRegiao.CarregaListaAK1Excecao(filtro, Nothing, maxReg, trans)
	End Function

	Public Shared Function CarregaListaAK1Excecao(filtro As FiltroRegiao, excecoes As List(Of Integer), Optional ByVal maxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As List(Of ListItem)
		CarregaListaAK1Excecao = DBRegiao.CarregaListaAK1Excecao(filtro, excecoes, maxReg, Trans)
	End Function

    ''' <summary>
    ''' The attribute's error flag is True, so any call to this method fails at compile time.
    ''' </summary>
    <Obsolete("Este método deve ser refatorado e será removido na próxima versão minor.", True)>
    Public Shared Function CarregaDTRegioesBases(filtro As FiltroRegiao, Optional ByVal maxReg As Integer = Nothing, Optional ByVal trans As Object = Nothing) As DataTable
        CarregaDTRegioesBases = DBRegiao.CarregaDTRegioesBases(filtro, maxReg, trans)
    End Function

	Public Shared Function CarregaLista(filtro As FiltroRegiao, Optional ByVal maxReg As Integer = Nothing, Optional ByVal trans As Object = Nothing) As List(Of BORegiao)
		CarregaLista = DBRegiao.CarregaLista(filtro, maxReg, trans)
	End Function

	''' <summary>
	''' Both checks run before any database call: a central code is required, and the name must not
	''' be empty or whitespace.
	''' </summary>
	Public Sub Salva(Optional ByVal trans As Object = Nothing)
        If Not _CodCentral.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRegioesColCOD_CENTRAL")))
        If String.IsNullOrWhiteSpace(_Nome) Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRegioesColNOME")))
		DBRegiao.Salva(Me, trans)
    End Sub
	''' <summary>
	''' Removal needs both CodRegiao and Tstamp, which means the object must have been loaded or
	''' saved first.
	''' </summary>
	Public Sub Remove(Optional ByVal trans As Object = Nothing)
        If Not _CodRegiao.HasValue OrElse Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabREGIOESSingular").ToLower))
		DBRegiao.Remove(Me, trans)
    End Sub
    ''' <summary>
    ''' Retorna o Código da regiao operacional para o bairro.
    ''' Irá encontrar a 1ª região operacional do bairro informado.
    ''' </summary>
    ''' <param name="codBairro"></param>
    ''' <param name="nomeRegiao">Uma string (ref) onde o nome da região será retornado, ou String.Empty (caso não encontre a região)</param>
    ''' <returns>Cód da Regiao Operacional (ou nada caso não encontre a região)</returns>
	Public Shared Function RetornaRegiao(codBairro As Integer, Optional ByRef nomeRegiao As String = "") As Integer?
		' Only the first link from CarregaListaFKCodBairro is used, with dentro True and no
		' filter. If there is no link or the load fails, the result is Nothing and nomeRegiao is
		' left as the caller passed it. On success the name is returned in upper case.
		Dim oRegiao As New BORegiao()
		Dim regiao As ListItem
		RetornaRegiao = Nothing

		regiao = BORegiaoLocal.CarregaListaFKCodBairro(codBairro, True, Nothing).FirstOrDefault()
		If Not regiao Is Nothing AndAlso oRegiao.Carrega(regiao.Value) Then
			nomeRegiao = oRegiao.Nome.ToUpper
			RetornaRegiao = oRegiao.CodRegiao
		End If
	End Function

    ''' <summary>
    ''' Retorna a 1ª Regiao de um bairro como um BoRegiao
    ''' </summary>
    ''' <param name="codBairro"></param>
    ''' <returns></returns>
	Public Shared Function RetornaPrimeiraRegiao(codBairro As Integer) As BORegiao
		' Uses the same first-link lookup as RetornaRegiao. It returns the loaded object itself,
		' or Nothing when there is no link or Carrega returns False.
		Dim oRegiao As New BORegiao()
		Dim regiao As ListItem
		regiao = BORegiaoLocal.CarregaListaFKCodBairro(codBairro, True, Nothing).FirstOrDefault()
		If Not regiao Is Nothing AndAlso oRegiao.Carrega(regiao.Value) Then
			RetornaPrimeiraRegiao = oRegiao
		Else
			RetornaPrimeiraRegiao = Nothing
		End If
	End Function

#End Region
End Class
