' Holds one call record from the app: caller identity, address, complaint, coordinates, keys,
' device registration and phones, with setters that reject over-long text for several string
' fields. Loading, saving and removal go to DBAPPLigacao, and the optional transaction object is
' passed straight through. AtendeFiltro filters loaded records in memory using the derived Numeral
' and EnderecoCompleto texts. CarregaLigacaoMaisRecente and RemoveLigacoesNaoUtilizadas both
' depend on insertion time: the first picks the newest record for a key, and the second removes
' records older than TEMPO_DE_VIDA_MINUTOS.
Namespace APP192
<Serializable()> _
Public Class BOAPPLigacao

    ''' <summary>
    ''' RemoveLigacoesNaoUtilizadas removes the calls inserted longer ago than this.
    ''' </summary>
    Public Const TEMPO_DE_VIDA_MINUTOS As Integer = 30

    ''' <summary>
    ''' Database the instance is set to work against. New sets it to Producao, CurrentDB reads and
    ''' replaces it, and ZeraObjeto leaves it untouched.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases

    ''' <summary>
    ''' Record key. It is Nothing until set, and ZeraObjeto resets it to Nothing.
    ''' </summary>
    Protected Friend _CodAPPLigacao As Nullable(Of Integer)
    ''' <summary>
    ''' Nome and Sexo are the only strings New sets to empty text. Every other string field stays
    ''' Nothing until it is assigned or until ZeraObjeto blanks it.
    ''' </summary>
    Protected Friend _Nome As String
    Protected Friend _Sexo As String
    Protected Friend _DataNascimento As Nullable(Of Date)
    Protected Friend _Cidade As String
    Protected Friend _Bairro As String
    Protected Friend _Logradouro As String
    Protected Friend _Numero As String
    Protected Friend _Complemento As String
    Protected Friend _Referencia As String
    Protected Friend _Queixa As String
    Protected Friend _Latitude As Nullable(Of Double)
    Protected Friend _Longitude As Nullable(Of Double)
    ''' <summary>
    ''' Insertion time. CarregaLigacaoMaisRecente orders records by it.
    ''' </summary>
    Protected Friend _DataHoraInsercao As Nullable(Of Date)
    Protected Friend _Chave1 As String
    Protected Friend _Chave2 As String
    Protected Friend _EnderecoIP As String
    Protected Friend _FcmRegistration As String
    Protected Friend _Identificador As String
    Protected Friend _LatitudeApp As Nullable(Of Double)
    Protected Friend _LongitudeApp As Nullable(Of Double)
    Protected Friend _OutraPessoa As Nullable(Of Boolean)
    Protected Friend _Sistema As Nullable(Of Integer)
    Protected Friend _Telefone1 As String
    Protected Friend _Telefone2 As String
    Protected Friend _UF As String

    Public Sub New()
        _DefaultDB = eDatabases.Producao
        _Nome = String.Empty
        _Sexo = String.Empty
    End Sub

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property CodAPPLigacao() As Nullable(Of Integer)
        Get
            Return _CodAPPLigacao
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodAPPLigacao = Value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            _Nome = Value
        End Set
    End Property

    Public Property Sexo() As String
        Get
            Return _Sexo
        End Get
        Set(ByVal Value As String)
            _Sexo = Value
        End Set
    End Property

    Public Property DataNascimento() As Nullable(Of Date)
        Get
            Return _DataNascimento
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _DataNascimento = Value
        End Set
    End Property

    Public Property Cidade() As String
        Get
            Return _Cidade
        End Get
        Set(ByVal Value As String)
            _Cidade = Value
        End Set
    End Property

    Public Property Bairro() As String
        Get
            Return _Bairro
        End Get
        Set(ByVal Value As String)
            _Bairro = Value
        End Set
    End Property

    Public Property Logradouro() As String
        Get
            Return _Logradouro
        End Get
        Set(ByVal Value As String)
            _Logradouro = Value
        End Set
    End Property

    Public Property Numero() As String
        Get
            Return _Numero
        End Get
        Set(ByVal Value As String)
            _Numero = Value
        End Set
    End Property

    Public Property Complemento() As String
        Get
            Return _Complemento
        End Get
        Set(ByVal Value As String)
            _Complemento = Value
        End Set
    End Property

    Public Property Referencia() As String
        Get
            Return _Referencia
        End Get
        Set(ByVal Value As String)
            _Referencia = Value
        End Set
    End Property

    Public Property Queixa() As String
        Get
            Return _Queixa
        End Get
        Set(ByVal Value As String)
            _Queixa = Value
        End Set
    End Property

    Public Property Latitude() As Nullable(Of Double)
        Get
            Return _Latitude
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _Latitude = Value
        End Set
    End Property

    Public Property Longitude() As Nullable(Of Double)
        Get
            Return _Longitude
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _Longitude = Value
        End Set
    End Property

    Public Property DataHoraInsercao() As Nullable(Of Date)
        Get
            Return _DataHoraInsercao
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _DataHoraInsercao = Value
        End Set
    End Property

    ''' <summary>
    ''' Joins number and complement with a slash, so Numero "120" and Complemento "B" give "120/B".
    ''' An empty or Nothing Complemento gives Numero alone, which may itself be Nothing.
    ''' </summary>
    Public ReadOnly Property Numeral() As String
        Get
            If String.IsNullOrEmpty(Complemento) Then
                Return Numero
            Else
                Return String.Format("{0}/{1}", Numero, Complemento)
            End If
        End Get
    End Property

    Public Property Chave1() As String
        Get
            Return _Chave1
        End Get
        Set(ByVal value As String)
			' Up to 9 characters pass and 10 throw. The check reads value.Length first, so
			' assigning Nothing through this setter raises NullReferenceException; ZeraObjeto
			' clears the field directly instead.
			If value.Length > 9 Then Throw New ApplicationException(String.Format("Chave1 só pode aceitar valores de até 9 caracteres. O valor '{0}' não é válido.", value))
			_Chave1 = value
        End Set
    End Property

    Public Property Chave2() As String
        Get
            Return _Chave2
        End Get
        Set(ByVal value As String)
			' Same 9-character limit and Nothing handling as Chave1.
			If value.Length > 9 Then Throw New ApplicationException(String.Format("Chave2 só pode aceitar valores de até 9 caracteres. O valor '{0}' não é válido.", value))
			_Chave2 = value
        End Set
    End Property

    Public Property FcmRegistration() As String
        Get
            Return _FcmRegistration
        End Get
        Set(ByVal value As String)
			' Limit is 500 characters. As with the other checked setters, Nothing cannot be
			' assigned here.
			If value.Length > 500 Then Throw New ApplicationException(String.Format("FcmRegistration só pode aceitar valores de até 500 caracteres. O valor '{0}' não é válido.", value))
			_FcmRegistration = value
        End Set
    End Property

    Public Property Identificador() As String
        Get
            Return _Identificador
        End Get
        Set(ByVal value As String)
			' Limit is 50 characters, and Salva also requires the field to be non-empty.
			If value.Length > 50 Then Throw New ApplicationException(String.Format("Identificador só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", value))
			_Identificador = value
        End Set
    End Property

    Public Property EnderecoIP() As String
        Get
            Return _EnderecoIP
        End Get
        Set(ByVal value As String)
			' Limit is 39 characters, counted on the text exactly as given.
			If value.Length > 39 Then Throw New ApplicationException(String.Format("Endreço IP só pode aceitar valores de até 39 caracteres. O valor '{0}' não é válido.", value))
			_EnderecoIP = value
        End Set
    End Property

    Public Property LatitudeApp() As Nullable(Of Double)
        Get
            Return _LatitudeApp
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _LatitudeApp = Value
        End Set
    End Property

    Public Property LongitudeApp() As Nullable(Of Double)
        Get
            Return _LongitudeApp
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _LongitudeApp = Value
        End Set
    End Property

    Public Property OutraPessoa() As Nullable(Of Boolean)
        Get
            Return _OutraPessoa
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _OutraPessoa = Value
        End Set
    End Property

    Public Property Sistema() As Nullable(Of Integer)
        Get
            Return _Sistema
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Sistema = Value
        End Set
    End Property

    Public Property Telefone1() As String
        Get
            Return _Telefone1
        End Get
        Set(ByVal value As String)
			' Limit is 12 characters for each phone; AtendeFiltro searches both phones.
			If value.Length > 12 Then Throw New ApplicationException(String.Format("Telefone1 só pode aceitar valores de até 12 caracteres. O valor '{0}' não é válido.", value))
			_Telefone1 = value
        End Set
    End Property

    Public Property Telefone2() As String
        Get
            Return _Telefone2
        End Get
        Set(ByVal value As String)
			If value.Length > 12 Then Throw New ApplicationException(String.Format("Telefone2 só pode aceitar valores de até 12 caracteres. O valor '{0}' não é válido.", value))
			_Telefone2 = value
        End Set
    End Property

    Public Property UF() As String
        Get
            Return _UF
        End Get
        Set(ByVal value As String)
			' At most 2 characters, and an empty value passes.
			If value.Length > 2 Then Throw New ApplicationException(String.Format("UF só pode aceitar valores de até 2 caracteres. O valor '{0}' não é válido.", value))
			_UF = value
        End Set
    End Property

    Public ReadOnly Property EnderecoCompleto As String
        Get
            ' Joins street, Numeral, neighbourhood and city with single spaces, and Nothing parts
            ' become empty. Trim only removes spaces at the ends, so with an empty Numeral the
            ' parts "Rua A", "Centro" and "X" give "Rua A  Centro X" with two inner spaces. An
            ' AtendeFiltro address search for "Rua A Centro" therefore does not match.
            Return String.Format("{0} {1} {2} {3}", Logradouro, Numeral, Bairro, Cidade).Trim
        End Get
    End Property

    ''' <summary>
    ''' Blank criteria are skipped, and every criterion that is given must match. The phone is
    ''' matched as a case-sensitive substring of either phone; a Telefone2 that is Nothing counts as
    ''' not matching. Name and address are matched case-insensitively through ToUpper.
    ''' </summary>
    Public Function AtendeFiltro(telefone As String, nome As String, endereco As String) As Boolean
        ' AndAlso skips Telefone2 when Telefone1 already matches.
        If Not String.IsNullOrWhiteSpace(telefone) AndAlso (Not Telefone1.Contains(telefone) AndAlso (Telefone2 Is Nothing OrElse Not Telefone2.Contains(telefone))) Then
            Return False
        End If
        ' A name criterion requires Nome not to be Nothing. New and ZeraObjeto leave it as empty
        ' text, which matches no non-blank criterion.
        If Not String.IsNullOrWhiteSpace(nome) AndAlso Not Me.Nome.ToUpper.Contains(nome.ToUpper) Then
            Return False
        End If
        ' Compares against EnderecoCompleto, so the criterion must follow that property's spacing.
        ' Because both sides are upper-cased, "centro" matches "Rua A 10 Centro X".
        If Not String.IsNullOrWhiteSpace(endereco) AndAlso Not Me.EnderecoCompleto.ToUpper.Contains(endereco.ToUpper) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Blanks the record in place: strings become empty text and Nullable fields become Nothing. It
    ''' writes the fields directly, so the length-checked setters are bypassed, and CurrentDB keeps
    ''' its value.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodAPPLigacao = Nothing
        _Sexo = ""
        _Nome = ""
        _DataNascimento = Nothing
        _Cidade = ""
        _Bairro = ""
        _Logradouro = ""
        _Numero = ""
        _Complemento = ""
        _Referencia = ""
        _Queixa = ""
        _Latitude = Nothing
        _Longitude = Nothing
        _DataHoraInsercao = Nothing
        _Chave1 = ""
        _Chave2 = ""
        _EnderecoIP = ""
        _FcmRegistration = ""
        _Identificador = ""
        _LatitudeApp = Nothing
        _LongitudeApp = Nothing
        _OutraPessoa = Nothing
        _Sistema = Nothing
        _Telefone1 = ""
        _Telefone2 = ""
        _UF = ""
    End Sub


    ''' <summary>
    ''' Fills this instance through DBAPPLigacao from the record with the given code and returns
    ''' that call's Boolean result. The code argument is separate from the CodAPPLigacao property.
    ''' </summary>
    Public Function Carrega(ByVal CodAPPLigacao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBAPPLigacao.Carrega(Me, CodAPPLigacao, Trans)
    End Function

    ''' <summary>
    ''' Loads the records for the key through CarregaArray with the default nMaxReg, sorts them
    ''' newest first and returns the first one. Returns Nothing when no record exists.
    ''' </summary>
    Public Overloads Shared Function CarregaLigacaoMaisRecente(chave As String) As BOAPPLigacao
        Dim ligacoes = CarregaArray(New FiltroAppLigacao With {.Chave = chave})
        If ligacoes.Count > 0 Then
            ' The comparer puts later DataHoraInsercao first, so records inserted 5, 20 and 10
            ' minutes ago sort as 5, 10, 20. A comparison involving a Nothing time yields Nothing,
            ' which If treats as False, so such a record compares equal to every other.
            Array.Sort(ligacoes, Function(x, y) If(y.DataHoraInsercao > x.DataHoraInsercao, 1, If(x.DataHoraInsercao > y.DataHoraInsercao, -1, 0)))
            Return ligacoes(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Passes the filter, nMaxReg and transaction unchanged to DBAPPLigacao.CarregaArray.
    ''' </summary>
    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroAppLigacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOAPPLigacao()
        Return DBAPPLigacao.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		' VB string = treats Nothing as equal to String.Empty, so a field that was never assigned
		' also fails these checks. All three checks run before anything is written.
		If _Chave1 = String.Empty Then Throw New ApplicationException("Chave1: Campo obrigatório não preenchido.")
		If _FcmRegistration = String.Empty Then Throw New ApplicationException("Fcm Registration: Campo obrigatório não preenchido.")
		If _Identificador = String.Empty Then Throw New ApplicationException("Identificador: Campo obrigatório não preenchido.")
		DBAPPLigacao.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        DBAPPLigacao.Remove(Me, Trans)
    End Sub

    Public Overloads Shared Sub RemoveLigacoesNaoUtilizadas(Optional ByVal Trans As Object = Nothing)
        ' The cutoff is the current time from BOMisc minus 30 minutes, so 14:00 gives 13:30. That
        ' cutoff is set as DataHoraInsercaoF on the filter passed to DBAPPLigacao.Remove.
        DBAPPLigacao.Remove(New FiltroAppLigacao With {.DataHoraInsercaoF = BOMisc.DataHoraAtual().AddMinutes(-1 * TEMPO_DE_VIDA_MINUTOS)}, Trans)
    End Sub
End Class
End Namespace
