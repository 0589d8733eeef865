
Namespace APP192
''' <summary>
''' Completed chat conversation sent from the mobile emergency app. CurrentDB tells the data layer
''' which database this instance reads from and writes to. It starts at Producao.
''' </summary>
<Serializable()> Public Class BOAPPConversaCompletada
    Implements IDadosAppAcionamento

    ''' <summary>
    ''' A new instance starts on Producao, and CurrentDB is the only way to change it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Public Property CurrentDB As eDatabases
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
        Get
            Return _DefaultDB
        End Get
    End Property


    ''' <summary>
    ''' Only Nome and Sexo start as String.Empty. The other strings start as Nothing, and the
    ''' nullable fields start with no value, until they are set or loaded.
    ''' </summary>
    Protected Friend _CodAPPConversaCompletada As Int32?
    Protected Friend _Nome As String = String.Empty
    Protected Friend _Sexo As String = String.Empty
    Protected Friend _DataNascimento As Date?
    Protected Friend _Cidade As String
    Protected Friend _Bairro As String
    Protected Friend _Logradouro As String
    Protected Friend _Numero As String
    Protected Friend _Complemento As String
    Protected Friend _Referencia As String
    Protected Friend _Queixa As String
    ''' <summary>
    ''' Latitude and Longitude are the pair that implements IDadosAppAcionamento and that
    ''' PossuiCoordenadas checks. LatitudeApp and LongitudeApp are kept apart and play no part in
    ''' either.
    ''' </summary>
    Protected Friend _Latitude As Double?
    Protected Friend _Longitude As Double?
    Protected Friend _DataHoraInsercao As Date?
    Protected Friend _EnderecoIP As String
    Protected Friend _FcmRegistration As String
    Protected Friend _Identificador As String
    Protected Friend _LatitudeApp As Double?
    Protected Friend _LongitudeApp As Double?
    ''' <summary>
    ''' Boolean? has three states, so Nothing here is distinct from False.
    ''' </summary>
    Protected Friend _OutraPessoa As Boolean?
    Protected Friend _Sistema As Integer?
    Protected Friend _Telefone1 As String
    Protected Friend _Telefone2 As String
    Protected Friend _UF As String

    'CodAPPConversaCompletada (Int32, Numeric(10,0))
    Public Property CodAPPConversaCompletada As Int32?
        Get
            Return _CodAPPConversaCompletada
        End Get
        Set(ByVal value As Int32?)
            _CodAPPConversaCompletada = value
        End Set
    End Property

    ''' <summary>
    ''' On a new instance this getter returns String.Empty rather than Nothing, because the field is
    ''' initialised that way.
    ''' </summary>
    Public Property Nome As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property

    Public Property Sexo As String
        Get
            Return _Sexo
        End Get
        Set(ByVal value As String)
            _Sexo = value
        End Set
    End Property


    Public Property DataNascimento As Date?
        Get
            Return _DataNascimento
        End Get
        Set(ByVal value As Date?)
            _DataNascimento = value
        End Set
    End Property

    Public Property Cidade As String
        Get
            Return _Cidade
        End Get
        Set(ByVal value As String)
            _Cidade = value
        End Set
    End Property


    Public Property Bairro As String
        Get
            Return _Bairro
        End Get
        Set(ByVal value As String)
            _Bairro = value
        End Set
    End Property

    Public Property Logradouro As String
        Get
            Return _Logradouro
        End Get
        Set(ByVal value As String)
            _Logradouro = value
        End Set
    End Property

    Public Property Numero As String
        Get
            Return _Numero
        End Get
        Set(ByVal value As String)
            _Numero = value
        End Set
    End Property

    Public Property Complemento As String
        Get
            Return _Complemento
        End Get
        Set(ByVal value As String)
            _Complemento = value
        End Set
    End Property

    Public Property Referencia As String
        Get
            Return _Referencia
        End Get
        Set(ByVal value As String)
            _Referencia = value
        End Set
    End Property

    Public Property Queixa As String
        Get
            Return _Queixa
        End Get
        Set(ByVal value As String)
            _Queixa = value
        End Set
    End Property


    ''' <summary>
    ''' Also serves as IDadosAppAcionamento.Latitude, so callers going through the interface read
    ''' and write this same field.
    ''' </summary>
    Public Property Latitude As Double? Implements IDadosAppAcionamento.Latitude
        Get
            Return _Latitude
        End Get
        Set(ByVal value As Double?)
            _Latitude = value
        End Set
    End Property

    Public Property Longitude As Double? Implements IDadosAppAcionamento.Longitude
        Get
            Return _Longitude
        End Get
        Set(ByVal value As Double?)
            _Longitude = value
        End Set
    End Property

    Public Property DataHoraInsercao As Date?
        Get
            Return _DataHoraInsercao
        End Get
        Set(ByVal value As Date?)
            _DataHoraInsercao = value
        End Set
    End Property

    ''' <summary>
    ''' Number and complement as one string. For example, Numero "120" and Complemento "B" give
    ''' "120/B". A null or empty complement returns Numero alone.
    ''' </summary>
    Public ReadOnly Property Numeral As String
        Get
            ' IsNullOrEmpty sends both Nothing and "" to this branch. Numero itself is not
            ' checked, so Numero Nothing with Complemento "B" gives "/B".
            If String.IsNullOrEmpty(Complemento) Then
                Return Numero
            Else
                Return String.Format("{0}/{1}", Numero, Complemento)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter does no check, so a new instance returns Nothing here until the setter runs.
    ''' </summary>
    Public Property FcmRegistration As String
        Get
            Return _FcmRegistration
        End Get
        Set(ByVal value As String)
            ' A value longer than 500 characters throws ApplicationException. Nothing also throws,
            ' but as a NullReferenceException from value.Length. The same holds for the other
            ' length-checked setters below.
            If value.Length > 500 Then Throw New ApplicationException(String.Format("FcmRegistration só pode aceitar valores de até 500 caracteres. O valor '{0}' não é válido.", value))
            _FcmRegistration = value
        End Set
    End Property

    Public Property Identificador As String
        Get
            Return _Identificador
        End Get
        Set(ByVal value As String)
            ' Same rule as FcmRegistration, with a limit of 50. A 50-character value is kept,
            ' while a 51-character one throws before the assignment and leaves the old value in
            ' place.
            If value.Length > 50 Then Throw New ApplicationException(String.Format("Identificador só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", value))
            _Identificador = value
        End Set
    End Property

    Public Property EnderecoIP As String
        Get
            Return _EnderecoIP
        End Get
        Set(ByVal value As String)
            ' 39 characters fits the longest textual IPv6 form: eight groups of four hex digits
            ' plus seven colons (8×4+7=39).
            If value.Length > 39 Then Throw New ApplicationException(String.Format("Endreço IP só pode aceitar valores de até 39 caracteres. O valor '{0}' não é válido.", value))
            _EnderecoIP = value
        End Set
    End Property

    Public Property LatitudeApp As Double?
        Get
            Return _LatitudeApp
        End Get
        Set(ByVal value As Double?)
            _LatitudeApp = value
        End Set
    End Property

    Public Property LongitudeApp As Double?
        Get
            Return _LongitudeApp
        End Get
        Set(ByVal value As Double?)
            _LongitudeApp = value
        End Set
    End Property

    Public Property OutraPessoa As Boolean?
        Get
            Return _OutraPessoa
        End Get
        Set(ByVal value As Boolean?)
            _OutraPessoa = value
        End Set
    End Property

    Public Property Sistema As Integer?
        Get
            Return _Sistema
        End Get
        Set(ByVal value As Integer?)
            _Sistema = value
        End Set
    End Property

    Public Property Telefone1 As String
        Get
            Return _Telefone1
        End Get
        Set(ByVal value As String)
            ' The limit counts every character given. "(11) 98765-4321" (15 characters) throws,
            ' while "11987654321" (11) is kept.
            If value.Length > 12 Then Throw New ApplicationException(String.Format("Telefone1 só pode aceitar valores de até 12 caracteres. O valor '{0}' não é válido.", value))
            _Telefone1 = value
        End Set
    End Property

    Public Property Telefone2 As String
        Get
            Return _Telefone2
        End Get
        Set(ByVal value As String)
            If value.Length > 12 Then Throw New ApplicationException(String.Format("Telefone2 só pode aceitar valores de até 12 caracteres. O valor '{0}' não é válido.", value))
            _Telefone2 = value
        End Set
    End Property

    Public Property UF As String
        Get
            Return _UF
        End Get
        Set(ByVal value As String)
            ' At most two characters: "SP" is kept and "SPX" throws. An empty string passes the
            ' check.
            If value.Length > 2 Then Throw New ApplicationException(String.Format("UF só pode aceitar valores de até 2 caracteres. O valor '{0}' não é válido.", value))
            _UF = value
        End Set
    End Property

    ''' <summary>
    ''' The argument hides the property of the same name inside this method. DBAPPConversaCompletada
    ''' fills this instance, and the Boolean it reports is returned as is.
    ''' </summary>
    Public Function Carrega(ByVal CodAPPConversaCompletada As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBAPPConversaCompletada.Carrega(Me, CodAPPConversaCompletada, Trans)
    End Function

    ''' <summary>
    ''' Shared, so no instance's CurrentDB reaches the data layer from here. An nMaxReg of 0 and
    ''' Trans are passed on unchanged.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAppConversaCompletada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOAPPConversaCompletada()
        Return DBAPPConversaCompletada.CarregaArray(Filtro, nMaxReg, Trans:=Trans)
    End Function

    ''' <summary>
    ''' Insere is the only write this class offers. It hands over Me with the field values it holds
    ''' at the moment of the call.
    ''' </summary>
    Public Sub Insere(Optional ByVal Trans As Object = Nothing)
        DBAPPConversaCompletada.Insere(Me, Trans)
    End Sub

    ''' <summary>
    ''' Hands Me to the data layer. Nothing here checks that CodAPPConversaCompletada has a value
    ''' first.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        DBAPPConversaCompletada.Remove(Me, Trans)
    End Sub

    Public Function PossuiCoordenadas() As Boolean Implements IDadosAppAcionamento.PossuiCoordenadas
        ' Both coordinates must be present, so a lone latitude or longitude counts as no position.
        ' And evaluates both sides, which does no harm here because HasValue has no side effects.
        Return Latitude.HasValue And Longitude.HasValue
    End Function

    ''' <summary>
    ''' Compares the given address with the one held here and reports a change at the first
    ''' difference: street, then number with complement, then city. The city check ignores case and
    ''' accents. A blank or whitespace city argument always counts as changed.
    ''' </summary>
    Public Function MudouEndereco(ByVal logradouro As String, ByVal numeral As String, ByVal complemento As String, ByVal bairro As String, ByVal cidade As String) As Boolean Implements IDadosAppAcionamento.MudouEndereco
        ' Mudou compares the street argument with the stored one. A Nothing on one side and "" on
        ' the other counts as a change.
        If BOMisc.Mudou(logradouro, Me.Logradouro) Then Return True

        ' The stored side is Numeral, which joins Numero and Complemento, so the numeral argument
        ' is compared against that "number/complement" form.
        Dim numeralNovo As String = Me.Numeral
        ' The combined numeral is cut to its first 10 characters before comparing. For example,
        ' "1234/Apto 501" (13 characters) is compared as "1234/Apto ".
        If (numeralNovo.Length > 10) Then numeralNovo = numeralNovo.Substring(0, 10)
        ' The argument is compared whole and is not cut. An argument longer than 10 characters
        ' therefore never matches and always reports a change.
        If BOMisc.Mudou(numeral, numeralNovo) Then Return True

        ' Verifica cidade APP com PBO
        If String.IsNullOrWhiteSpace(cidade) OrElse BOMisc.RemoveAcentos(cidade.ToLower) <> BOMisc.RemoveAcentos(Me.Cidade.ToLower) Then Return True

        ' Reached only when street, numeral and city all match. For example, the city "São Paulo"
        ' against a stored "sao paulo" compares equal after lower-casing and accent removal.
        Return False
    End Function
End Class
End Namespace
