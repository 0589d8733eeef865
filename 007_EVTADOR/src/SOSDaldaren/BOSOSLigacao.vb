Imports EVTADOR.APIs.GeoAPI.GeoAPIClient
Imports SyleNia.WOUtils

Namespace SOSDaldaren
''' <summary>
''' Caller record for one SOS call. Every string setter enforces a maximum length, and Salva
''' enforces the required fields before DBSOSLigacao persists the record.
''' </summary>
<Serializable>
Public Class BOSOSLigacao
    ''' <summary>
    ''' The phrase ends in a trailing space, so a value concatenated right after it needs no
    ''' separator of its own.
    ''' </summary>
    Public Const cFraseChamadoEmAndamento As String = "Chamado em aberto "
    ''' <summary>
    ''' Age cutoff in minutes used by RemoveLigacoesNaoUtilizadas.
    ''' </summary>
    Const TEMPO_DE_VIDA_MINUTOS As Integer = 60


    ''' <summary>
    ''' Protected Friend makes this and every other backing field writable from subclasses and from
    ''' any code in the same assembly, so such code can set values without going through the
    ''' property setters and their length checks.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases
    ''' <summary>
    ''' Only a wrapper over _DefaultDB with no validation. The constructor starts it at Producao, so
    ''' any other database has to be chosen through this property after construction.
    ''' </summary>
    Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Protected Friend _Bairro As String
    Property Bairro() As String
        Get
            Return _Bairro
        End Get
        Set(value As String)
            ' Every string setter reads value.Length first, so assigning Nothing throws
            ' NullReferenceException instead of storing null. A value exactly at the limit is
            ' accepted; one character more raises ApplicationException.
            If value.Length > 50 Then
                ' The rejected value is embedded whole in the message, so an oversized input, such
                ' as a 500-character string sent to Bairro, produces an equally long exception
                ' text.
                Throw New ApplicationException("Bairro só pode aceitar valores de até 50 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Bairro = value
            End If
        End Set
    End Property

    Protected Friend _Carteira As String
    Property Carteira() As String
        Get
            Return _Carteira
        End Get
        Set(value As String)
            ' Example: a 17-character Carteira is stored, while an 18-character one throws before
            ' the assignment and leaves the previous value of _Carteira in place.
            If value.Length > 17 Then
                Throw New ApplicationException("Carteira só pode aceitar valores de até 17 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Carteira = value
            End If
        End Set
    End Property

    Protected Friend _Chave1 As String
    Property Chave1() As String
        Get
            Return _Chave1
        End Get
        Set(value As String)
            ' Chave1 and Chave2 share the same 9-character limit, but only Chave1 is required by
            ' Salva; Chave2 may stay empty or Nothing through a save.
            If value.Length > 9 Then
                Throw New ApplicationException("Chave1 só pode aceitar valores de até 9 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Chave1 = value
            End If
        End Set
    End Property

    Protected Friend _Chave2 As String
    Property Chave2() As String
        Get
            Return _Chave2
        End Get
        Set(value As String)
            If value.Length > 9 Then
                Throw New ApplicationException("Chave2 só pode aceitar valores de até 9 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Chave2 = value
            End If
        End Set
    End Property

    Protected Friend _Cidade As String
    Property Cidade() As String
        Get
            Return _Cidade
        End Get
        Set(value As String)
            If value.Length > 50 Then
                Throw New ApplicationException("Cidade só pode aceitar valores de até 50 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Cidade = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The integer, date, double and boolean properties are Nullable and have no range checks, so
    ''' Nothing is their only missing-value marker and any value, negatives included, is stored as
    ''' given.
    ''' </summary>
    Protected Friend _CodLigacao As Integer?
    Property CodLigacao() As Integer?
        Get
            Return _CodLigacao
        End Get
        Set(value As Integer?)
            _CodLigacao = value
        End Set
    End Property

    Protected Friend _CodSosLigacao As Integer?
    Property CodSosLigacao() As Integer?
        Get
            Return _CodSosLigacao
        End Get
        Set(value As Integer?)
            _CodSosLigacao = value
        End Set
    End Property

    Protected Friend _Complemento As String
    Property Complemento() As String
        Get
            Return _Complemento
        End Get
        Set(value As String)
            If value.Length > 20 Then
                Throw New ApplicationException("Complemento só pode aceitar valores de até 20 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Complemento = value
            End If
        End Set
    End Property

    Protected Friend _Convenio As String
    Property Convenio() As String
        Get
            Return _Convenio
        End Get
        Set(value As String)
            If value.Length > 50 Then
                Throw New ApplicationException("Convenio só pode aceitar valores de até 50 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Convenio = value
            End If
        End Set
    End Property

    Protected Friend _Cpf As String
    Property Cpf() As String
        Get
            Return _Cpf
        End Get
        Set(value As String)
            ' Only length is checked, not content: "12345678909" has 11 characters and passes,
            ' while a punctuated form such as "123.456.789-09" has 14 and throws, so punctuation
            ' must be removed before assignment.
            If value.Length > 11 Then
                Throw New ApplicationException("Cpf só pode aceitar valores de até 11 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Cpf = value
            End If
        End Set
    End Property

    Protected Friend _DataNascimento As Date?
    Property DataNascimento() As Date?
        Get
            Return _DataNascimento
        End Get
        Set(value As Date?)
            _DataNascimento = value
        End Set
    End Property

    ''' <summary>
    ''' CarregaLigacaoMaisRecente orders records by this value, so a record left at Nothing has no
    ''' defined position in that ordering.
    ''' </summary>
    Protected Friend _Datahora As Date?
    Property Datahora() As Date?
        Get
            Return _Datahora
        End Get
        Set(value As Date?)
            _Datahora = value
        End Set
    End Property

    Protected Friend _FcmRegistration As String
    Property FcmRegistration() As String
        Get
            Return _FcmRegistration
        End Get
        Set(value As String)
            ' Required by Salva, so besides staying within 500 characters it must be non-empty
            ' before a save.
            If value.Length > 500 Then
                Throw New ApplicationException("FcmRegistration só pode aceitar valores de até 500 caracteres. O valor '" + value + "' não é válido.")
            Else
                _FcmRegistration = value
            End If
        End Set
    End Property

    Protected Friend _Identificador As String
    Property Identificador() As String
        Get
            Return _Identificador
        End Get
        Set(value As String)
            If value.Length > 50 Then
                Throw New ApplicationException("Identificador só pode aceitar valores de até 50 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Identificador = value
            End If
        End Set
    End Property

    Protected Friend _EnderecoIP As String
    Property EnderecoIP() As String
        Get
            Return _EnderecoIP
        End Get
        Set(value As String)
            ' As with the other strings, only the length is limited; no address format is checked.
            If value.Length > 39 Then
                Throw New ApplicationException("Endreço IP só pode aceitar valores de até 39 caracteres. O valor '" + value + "' não é válido.")
            Else
                _EnderecoIP = value
            End If
        End Set
    End Property

    Protected Friend _Latitude As Double?
    Property Latitude() As Double?
        Get
            Return _Latitude
        End Get
        Set(value As Double?)
            _Latitude = value
        End Set
    End Property

    ''' <summary>
    ''' LatitudeApp and LongitudeApp are independent of Latitude and Longitude; nothing in this
    ''' class copies, compares or derives one pair from the other.
    ''' </summary>
    Protected Friend _LatitudeApp As Double?
    Property LatitudeApp() As Double?
        Get
            Return _LatitudeApp
        End Get
        Set(value As Double?)
            _LatitudeApp = value
        End Set
    End Property

    Protected Friend _Logradouro As String
    Property Logradouro() As String
        Get
            Return _Logradouro
        End Get
        Set(value As String)
            If value.Length > 100 Then
                Throw New ApplicationException("Logradouro só pode aceitar valores de até 100 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Logradouro = value
            End If
        End Set
    End Property

    Protected Friend _Longitude As Double?
    Property Longitude() As Double?
        Get
            Return _Longitude
        End Get
        Set(value As Double?)
            _Longitude = value
        End Set
    End Property

    Protected Friend _LongitudeApp As Double?
    Property LongitudeApp() As Double?
        Get
            Return _LongitudeApp
        End Get
        Set(value As Double?)
            _LongitudeApp = value
        End Set
    End Property

    Protected Friend _Nome As String
    Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(value As String)
            If value.Length > 100 Then
                Throw New ApplicationException("Nome só pode aceitar valores de até 100 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Nome = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Three states are possible: True, False, or Nothing when never set; ZeraObjeto returns it to
    ''' Nothing.
    ''' </summary>
    Protected Friend _OutraPessoa As Boolean?
    Property OutraPessoa() As Boolean?
        Get
            Return _OutraPessoa
        End Get
        Set(value As Boolean?)
            _OutraPessoa = value
        End Set
    End Property

    Protected Friend _Numeral As String
    Property Numeral() As String
        Get
            Return _Numeral
        End Get
        Set(value As String)
            If value.Length > 10 Then
                Throw New ApplicationException("Numeral só pode aceitar valores de até 10 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Numeral = value
            End If
        End Set
    End Property

    Protected Friend _Queixa As String
    Property Queixa() As String
        Get
            Return _Queixa
        End Get
        Set(value As String)
            If value.Length > 100 Then
                Throw New ApplicationException("Queixa só pode aceitar valores de até 100 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Queixa = value
            End If
        End Set
    End Property

    Protected Friend _Referencia As String
    Property Referencia() As String
        Get
            Return _Referencia
        End Get
        Set(value As String)
            If value.Length > 100 Then
                Throw New ApplicationException("Referencia só pode aceitar valores de até 100 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Referencia = value
            End If
        End Set
    End Property

    Protected Friend _Sexo As String
    Property Sexo() As String
        Get
            Return _Sexo
        End Get
        Set(value As String)
            ' Accepts only an empty string or a single character such as "M"; a longer value such
            ' as "Masc" throws.
            If value.Length > 1 Then
                Throw New ApplicationException("Sexo só pode aceitar valores de até 1 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Sexo = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The only non-string field that Salva requires.
    ''' </summary>
    Protected Friend _Sistema As Integer?
    Property Sistema() As Integer?
        Get
            Return _Sistema
        End Get
        Set(value As Integer?)
            _Sistema = value
        End Set
    End Property

    Protected Friend _Telefone1 As String
    Property Telefone1() As String
        Get
            Return _Telefone1
        End Get
        Set(value As String)
            ' Required by Salva and read without a Nothing check by AtendeFiltro, so a record
            ' whose Telefone1 is Nothing throws there whenever a phone filter is given.
            If value.Length > 12 Then
                Throw New ApplicationException("Telefone1 só pode aceitar valores de até 12 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Telefone1 = value
            End If
        End Set
    End Property

    Protected Friend _Telefone2 As String
    Property Telefone2() As String
        Get
            Return _Telefone2
        End Get
        Set(value As String)
            If value.Length > 12 Then
                Throw New ApplicationException("Telefone2 só pode aceitar valores de até 12 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Telefone2 = value
            End If
        End Set
    End Property

    Protected Friend _UF As String
    Property UF() As String
        Get
            Return _UF
        End Get
        Set(value As String)
            ' Salva only requires this to be not Nothing, so an empty UF passes the save checks,
            ' while a three-letter value throws here.
            If value.Length > 2 Then
                Throw New ApplicationException("UF só pode aceitar valores de até 2 caracteres. O valor '" + value + "' não é válido.")
            Else
                _UF = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' UF, Referencia and the Chave fields are not part of the text, so an address filter cannot
    ''' match words that appear only in them.
    ''' </summary>
    Public ReadOnly Property EnderecoCompleto As String
        Get
            ' Nothing arguments format as empty, and Trim only strips the ends. For example, "Rua
            ' A", "", "", "Centro", "Recife" gives "Rua A   Centro Recife" with three inner
            ' spaces, and an address filter must match that spacing.
            Return String.Format("{0} {1} {2} {3} {4}", Logradouro, Numeral, Complemento, Bairro, Cidade).Trim
        End Get
    End Property

    ''' <summary>
    ''' Blank or Nothing filter arguments are skipped. Every argument that is given must match for
    ''' True. The phone match is case-sensitive; the name and address matches are case-insensitive
    ''' through ToUpper.
    ''' </summary>
    Public Function AtendeFiltro(telefone As String, nome As String, endereco As String) As Boolean
        ' AndAlso skips Telefone2 when Telefone1 already matches, and a Telefone2 that is Nothing
        ' counts as not matching.
        If Not String.IsNullOrWhiteSpace(telefone) AndAlso (Telefone1.Contains(telefone) = False AndAlso (Telefone2 Is Nothing OrElse Telefone2.Contains(telefone) = False)) Then
            ' Example: filter "9988" against Telefone1 "81999887766" passes on Telefone1 alone.
            ' Against Telefone1 "8133334444" it falls through to Telefone2, and if that is Nothing
            ' or lacks "9988" the record is rejected here, before Nome is ever read.
            Return False
        End If

        ' Throws if Nome is still Nothing, as it is on a new object before assignment or
        ' ZeraObjeto.
        If Not String.IsNullOrWhiteSpace(nome) AndAlso Me.Nome.ToUpper.Contains(nome.ToUpper) = False Then
            ' Example: "silva" matches Nome "Maria Silva" because both sides are upper-cased,
            ' giving "MARIA SILVA" and "SILVA", before Contains runs.
            Return False
        End If

        ' Unlike the name check, this one cannot fail on Nothing parts, because String.Format
        ' turns them into empty text before ToUpper is called.
        If Not String.IsNullOrWhiteSpace(endereco) AndAlso EnderecoCompleto.ToUpper.Contains(endereco.ToUpper) = False Then
            Return False
        End If
        ' Also reached when all three arguments are blank, so an empty filter accepts every
        ' record.
        Return True
    End Function

    ''' <summary>
    ''' Only the database is set here. String fields stay Nothing until assigned or until ZeraObjeto
    ''' runs.
    ''' </summary>
    Public Sub New()
        _DefaultDB = eDatabases.Producao
    End Sub

    ''' <summary>
    ''' Strings become String.Empty, not Nothing. After a reset the Is Nothing checks in Salva pass
    ''' for Bairro, Cidade, Logradouro and UF, while the String.Empty checks still fail for Chave1,
    ''' FcmRegistration, Identificador and Telefone1.
    ''' </summary>
    Protected Sub ZeraObjeto()
        ' Writes the backing fields directly, so the setters' length checks do not run; _DefaultDB
        ' is not touched, so the selected database survives a reset.
        _Bairro = String.Empty
        _Carteira = String.Empty
        _Chave1 = String.Empty
        _Chave2 = String.Empty
        _Cidade = String.Empty
        ' Sistema returns to Nothing as well, which is one more field Salva rejects after a reset
        ' until it is assigned again.
        _CodLigacao = Nothing
        _CodSosLigacao = Nothing
        _Complemento = String.Empty
        _Convenio = String.Empty
        _Cpf = String.Empty
        _DataNascimento = Nothing
        _Datahora = Nothing
        _FcmRegistration = String.Empty
        _EnderecoIP = String.Empty
        _Identificador = String.Empty
        _Latitude = Nothing
        _LatitudeApp = Nothing
        _Logradouro = String.Empty
        _Longitude = Nothing
        _LongitudeApp = Nothing
        _Nome = String.Empty
        _Numeral = String.Empty
        _OutraPessoa = Nothing
        _Queixa = String.Empty
        _Referencia = String.Empty
        _Sexo = String.Empty
        _Sistema = Nothing
        _Telefone1 = String.Empty
        _Telefone2 = String.Empty
        _UF = String.Empty
    End Sub

    ''' <summary>
    ''' Passes Me together with the key and the optional transaction object, and returns
    ''' DBSOSLigacao.Carrega's Boolean unchanged.
    ''' </summary>
    Public Function Carrega(ByVal CodSOSLigacao As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBSOSLigacao.Carrega(Me, CodSOSLigacao, Trans)
    End Function

    ''' <summary>
    ''' nMaxReg defaults to 0 and is forwarded as given; the last DBSOSLigacao argument is always
    ''' Nothing from this entry point.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroSOSLigacao, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOSOSLigacao()
        Return DBSOSLigacao.CarregaArray(Filtro, nMaxReg, Trans, Nothing)
    End Function

    ''' <summary>
    ''' Returns the record for the key with the latest Datahora, or Nothing when no record matches.
    ''' </summary>
    Public Shared Function CarregaLigacaoMaisRecente(chave As String) As BOSOSLigacao
        ' Only Chave is set on the filter; every other criterion keeps whatever default
        ' FiltroSOSLigacao gives it.
        Dim filtro As New FiltroSOSLigacao With {.Chave = chave}

        ' Called with the default nMaxReg and no transaction, so every record matching the key is
        ' loaded and the newest is then picked in memory by the sort below.
        Dim Lista() As BOSOSLigacao = CarregaArray(filtro)
        If Lista.Count > 0 Then
            ' Newest first: the comparer returns 1 when y is later, so Lista(0) holds the most
            ' recent Datahora. A comparison involving a missing Datahora yields 0, so such records
            ' compare equal to everything.
            Array.Sort(Lista, Function(x, y) If(y.Datahora > x.Datahora, 1, If(x.Datahora > y.Datahora, -1, 0)))
            ' Example: with Datahora values 10:00 and 10:05, comparing x = 10:00 with y = 10:05
            ' returns 1, so 10:05 sorts ahead and is returned. Array.Sort is not stable, so
            ' between records with equal Datahora either one may come first.
            Return Lista(0)
        End If

        ' Callers have to test the result for Nothing before using it.
        Return Nothing
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and stop at the first failure, so only one missing field is
    ''' reported per call. If Bairro and Chave1 are both missing, only the Bairro message appears.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Is Nothing accepts an empty string. Bairro, Cidade, Logradouro and UF may therefore be
        ' saved as "".
        If _Bairro Is Nothing Then
            Throw New ApplicationException("Bairro: Campo obrigatório não preenchido.")
        End If
        ' In VB, Nothing = String.Empty is True, so these checks reject both Nothing and "".
        If _Chave1 = String.Empty Then
            Throw New ApplicationException("Chave1: Campo obrigatório não preenchido.")
        End If
        If _Cidade Is Nothing Then
            Throw New ApplicationException("Cidade: Campo obrigatório não preenchido.")
        End If
        If _FcmRegistration = String.Empty Then
            Throw New ApplicationException("Fcm Registration: Campo obrigatório não preenchido.")
        End If
        If _Identificador = String.Empty Then
            Throw New ApplicationException("Identificador: Campo obrigatório não preenchido.")
        End If
        If _Logradouro Is Nothing Then
            Throw New ApplicationException("Logradouro: Campo obrigatório não preenchido.")
        End If
        ' Sistema must have a value; zero passes.
        If _Sistema Is Nothing Then
            Throw New ApplicationException("Sistema: Campo obrigatório não preenchido.")
        End If
        If _Telefone1 = String.Empty Then
            Throw New ApplicationException("Telefone1: Campo obrigatório não preenchido.")
        End If
        If _UF Is Nothing Then
            Throw New ApplicationException("Uf: Campo obrigatório não preenchido.")
        End If

        ' Reached only after all nine checks pass. The checks read the backing fields and do not
        ' reapply the setters' length limits, so values written straight to the fields reach
        ' DBSOSLigacao without a length check.
        DBSOSLigacao.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Deletes through the instance overload with no field checks, unlike Salva, so even an
        ' unsaved or partly filled object is handed to DBSOSLigacao.Remove.
        DBSOSLigacao.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Deletes, in one DBSOSLigacao.Remove call, the calls matched by a filter whose DatahoraF is
    ''' one hour before the current time.
    ''' </summary>
    Public Shared Sub RemoveLigacoesNaoUtilizadas(Optional trans As Object = Nothing)
        ' The current time comes from BOMisc.DataHoraAtual, called here with two Nothing
        ' arguments, and the age cutoff is computed from that value.
        Dim agora As DateTime = BOMisc.DataHoraAtual(Nothing, Nothing)

        ' Example: at 10:15 the cutoff is 09:15. Changing TEMPO_DE_VIDA_MINUTOS moves it.
        Dim filtro As New FiltroSOSLigacao With {.DatahoraF = agora.AddMinutes(-TEMPO_DE_VIDA_MINUTOS)}

        ' Only DatahoraF is set on the filter, so no key, phone or other field narrows the delete;
        ' trans is forwarded unchanged.
        DBSOSLigacao.Remove(filtro, trans)
    End Sub

End Class
End Namespace
