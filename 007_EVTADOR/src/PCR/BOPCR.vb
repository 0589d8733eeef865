' Business objects for the PCR feature. BOPCR holds shared helpers that read system parameters to
' decide whether volunteers may be triggered for a decision and to generate random device keys.
' BOPCRDispositivo, BOPCRInfoVoluntario and BOPCRPacienteVoluntario are per-record entities whose
' setters enforce length and format limits at assignment time. Their Salva methods check required
' fields before handing the object to the matching DB class, and every load, list, save and remove
' is delegated to those DB classes. Remove on each entity refuses an object that lacks either its
' own code or Tstamp.
Imports System.Security.Cryptography
Imports TeldeRex
Imports SAPHPBO
Imports SAPHPBO.Enumeradores
Imports EVTADOR.PCR

Namespace PCR
Public Class BOPCR
    ''' <summary>
    ''' Created once and reused by every ProximoAleatorio call.
    ''' </summary>
    Private Shared ReadOnly geradorAleatorio As RandomNumberGenerator = RandomNumberGenerator.Create()

    ''' <summary>
    ''' Returns a uniformly distributed integer from 0 to maximo - 1, built from 4 random bytes with
    ''' rejection sampling so no result is favoured by the Mod. maximo must be positive, because a
    ''' zero makes the Mod divide by zero.
    ''' </summary>
    Private Shared Function ProximoAleatorio(maximo As Integer) As Integer
        Dim bytes(3) As Byte
        ' limite is the largest multiple of maximo that fits in a UInteger. For maximo = 1679616
        ' (36^4), UInteger.MaxValue Mod maximo is 189183, so limite = 4294778112 = 2557 × 1679616,
        ' and each result 0..1679615 is reached from exactly 2557 raw values.
        Dim limite As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod CUInt(maximo))
        Dim valor As UInteger
        ' Raw values at or above limite would make the low residues slightly more likely, so they
        ' are discarded and fresh bytes are drawn. In the 36^4 case the chance of a redraw per
        ' attempt is below one in twenty thousand.
        Do
            geradorAleatorio.GetBytes(bytes)
            valor = BitConverter.ToUInt32(bytes, 0)
        Loop While valor >= limite
        Return CInt(valor Mod CUInt(maximo))
    End Function

    ''' <summary>
    ''' Master switch for the feature, read from the cached bit parameter PCRUtilizar. An unset
    ''' parameter counts as False, and VerificaPCR checks this switch before anything else.
    ''' </summary>
    Public Shared ReadOnly Property UtilizarPCR As Boolean
        Get
            Return BOParametro.CacheValorBit(eParametros.PCRUtilizar, Nothing).GetValueOrDefault(False)
        End Get
    End Property

    ''' <summary>
    ''' Builds a key from the 2-character broker tag followed by 4 base-36 characters (0-9 then
    ''' A-Z), 6 characters in all, which fits the 10-character limit of BOPCRDispositivo.Chave.
    ''' Throws if the tag parameter cannot be loaded, is blank or is not exactly 2 characters long.
    ''' The key is random and is not checked for uniqueness here.
    ''' </summary>
    Friend Shared Function GeraChave() As String
        Dim parChaveBase As New BOParametro()
        If Not parChaveBase.CarregaAK1(eParametros.PCRBrokerTag, Nothing, Nothing) OrElse
                String.IsNullOrWhiteSpace(parChaveBase.ValorString) OrElse
                parChaveBase.ValorString.Length <> 2 Then
            Throw New ApplicationException($"Parâmetro TAG do broker não configurado. Contate o administrador do sistema.")
        End If
        Dim resultado = parChaveBase.ValorString

        ' Draws one number in 0..1679615, the count of 4-character base-36 strings, so every
        ' suffix from 0000 to ZZZZ is equally likely.
        Dim n = ProximoAleatorio(CInt(36 ^ 4))
        ' Peels off base-36 digits starting with the most significant. For n = 100000: 100000 \
        ' 46656 = 2 leaves 6688, 6688 \ 1296 = 5 leaves 208, 208 \ 36 = 5 leaves 28, and 28 maps
        ' to S, so the suffix is 255S.
        For i = 4 To 1 Step -1
            ' 36 ^ (i - 1) is a Double, and \ converts it to a whole number before dividing, so p
            ' is a whole digit from 0 to 35.
            Dim p As Integer = n \ (36 ^ (i - 1))
            n -= p * (36 ^ (i - 1))
            ' Digits 0-9 are appended as numerals; 10-35 are mapped to letters by offset from
            ' Asc("A"c), so 10 gives A and 35 gives Z.
            If p < 10 Then
                resultado &= p.ToString
            Else
                resultado &= Chr(Asc("A"c) + p - 10)
            End If
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' True only when the PCRTiposSocorro parameter loads, is not blank and its comma-separated
    ''' list holds CodTS as a whole entry. With 5,12,30 the code 12 matches, but 1 and 2 do not,
    ''' because Contains compares complete split strings rather than substrings.
    ''' </summary>
    Public Shared Function EhTipoSocorroPCR(CodTS As Integer) As Boolean
        Dim parTS As New BOParametro
        If parTS.CarregaAK1(eParametros.PCRTiposSocorro, Nothing, Nothing) AndAlso Not String.IsNullOrWhiteSpace(parTS.ValorString) AndAlso
                parTS.ValorString.Split(","c).Contains(CStr(CodTS)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Retorna se deve mostrar a opção para acionar voluntários de PCR para uma ocorrência.
    ''' </summary>
    ''' <param name="decisao">Decisão que será acionada</param>
    Public Shared Function VerificaPCR(decisao As BODecisao, trans As Object) As Boolean
        ' The checks run in a fixed order and the first one that fails returns False: feature
        ' switch, decision kind, socorro type, user right, and only then the database query for
        ' the patient.
        If Not UtilizarPCR Then Return False

        'Verificação genérica para casos de Triagem/Uso de Recurso/Regulação (TS)
        If decisao.TipoDecisao.GetValueOrDefault = eTipoDecisao.Primeira AndAlso
                New Enumeradores.eDecisoes() {eDecisoes.TS, eDecisoes.UrgenciaEmerg}.Contains(CType(decisao.Decisao.GetValueOrDefault, Enumeradores.eDecisoes)) Then

            ' Reached only for a first decision whose Decisao is TS or UrgenciaEmerg. A missing
            ' CodTs, or one absent from the PCRTiposSocorro list, hides the option.
            If Not decisao.CodTs.HasValue OrElse Not BOPCR.EhTipoSocorroPCR(decisao.CodTs.Value) Then Return False

            ' The decision's user must hold the PCRAcionarVoluntarios right, checked within the
            ' caller's transaction.
            If Not decisao.Usuario.PossuiDireito(eDireitos.PCRAcionarVoluntarios, trans) Then Return False

            ' If any decision for the same patient already has AtivarSaphPcr set, the option is
            ' not offered again for that patient. This query reads the production database.
            If BODecisao.CarregaArrayCod(New FiltroDecisao With {
                                         .CodPaciente = decisao.CodPaciente,
                                         .AtivarSaphPcr = True}, 0, trans, eDatabases.Producao).Count > 0 Then Return False

            Return True
        End If

        ' Any decision that is not a first TS or UrgenciaEmerg decision gets False.
        Return False


    End Function


End Class

''' <summary>
''' Device record tied to a volunteer through CodPCRVoluntario. A device counts as registered while
''' DataDesregistro is empty: BuscaDispositivoRegistrado finds it in that state, and Desregistra
''' takes it out of that state.
''' </summary>
Public Class BOPCRDispositivo
    'Campos
    Protected Friend _Chave As String
    Protected Friend _CodPCRDispositivo As Integer?
    Protected Friend _CodPCRVoluntario As Integer?
    Protected Friend _DataChave As DateTime?
    Protected Friend _DataDesregistro As DateTime?
    Protected Friend _DataRegistro As DateTime?
    Protected Friend _FCMRegistration As String
    Protected Friend _Identificador As String
    Protected Friend _Instalacao As String
    Protected Friend _Tstamp As Integer?
    'Construtor
    Public Sub New()
    End Sub

    Public Property Chave As String
        Get
            Return _Chave
        End Get
        Set(value As String)
            ' The String setters of this class reject over-long values as soon as they are
            ' assigned, before Salva runs. Limits are Chave 10, Instalacao 200, Identificador 50
            ' and FCMRegistration 500 characters, and a 6-character key from BOPCR.GeraChave fits.
            If value.Length > 10 Then Throw New ApplicationException($"Chave só pode aceitar valores com até 10 caracteres. O valor '{value}' não é válido.")
            _Chave = value
        End Set
    End Property

    Public Property CodPCRDispositivo As Integer?
        Get
            Return _CodPCRDispositivo
        End Get
        Set(value As Integer?)
            _CodPCRDispositivo = value
        End Set
    End Property

    Public Property CodPCRVoluntarion As Integer?
        Get
            Return _CodPCRVoluntario
        End Get
        Set(value As Integer?)
            _CodPCRVoluntario = value
        End Set
    End Property

    Public Property DataChave As DateTime?
        Get
            Return _DataChave
        End Get
        Set(value As DateTime?)
            _DataChave = value
        End Set
    End Property

    Public Property DataDesregistro As DateTime?
        Get
            Return _DataDesregistro
        End Get
        Set(value As DateTime?)
            _DataDesregistro = value
        End Set
    End Property

    Public Property DataRegistro As DateTime?
        Get
            Return _DataRegistro
        End Get
        Set(value As DateTime?)
            _DataRegistro = value
        End Set
    End Property

    Public Property Instalacao As String
        Get
            Return _Instalacao
        End Get
        Set(value As String)
            If value.Length > 200 Then Throw New ApplicationException($"Instalação só pode aceitar valores de até 200 caracteres. O valor '{value}' não é válido.")
            _Instalacao = value
        End Set
    End Property

    Public Property Identificador As String
        Get
            Return _Identificador
        End Get
        Set(value As String)
            If value.Length > 50 Then Throw New ApplicationException($"Identificador só pode aceitar valores de até 50 caracteres. O valor '{value}' não é válido.")
            _Identificador = value
        End Set
    End Property

    Public Property FCMRegistration As String
        Get
            Return _FCMRegistration
        End Get
        Set(value As String)
            If value.Length > 500 Then Throw New ApplicationException($"Número do Conselho só pode aceitar valores de até 500 caracteres. O valor '{value}' não é válido.")
            _FCMRegistration = value
        End Set
    End Property

    Public Property Tstamp As Integer?
        Get
            Return _Tstamp
        End Get
        Set(value As Integer?)
            _Tstamp = value
        End Set
    End Property

    'Métodos de negócio
    Protected Sub ZeraObjeto()
        ' Strings are reset to String.Empty and the nullable codes and dates to Nothing. A cleared
        ' object therefore has neither its code nor Tstamp, and Remove refuses it.
        _Chave = String.Empty
        _CodPCRDispositivo = Nothing
        _CodPCRVoluntario = Nothing
        _DataChave = Nothing
        _DataDesregistro = Nothing
        _DataRegistro = Nothing
        _FCMRegistration = String.Empty
        _Identificador = String.Empty
        _Instalacao = String.Empty
        _Tstamp = Nothing

    End Sub

    Public Function Carrega(CodPCRDispositivo As Integer, Optional Trans As Object = Nothing) As Boolean
        Return DBPCRDispositivo.Carrega(Me, CodPCRDispositivo, Trans)
    End Function
    ''' <summary>
    ''' Searches by key with at most 1 row. Returns Nothing when no device has that key; if several
    ''' did, only the first row the data layer returns is used.
    ''' </summary>
    Public Shared Function CarregaChave(Chave As String, Optional Trans As Object = Nothing) As BOPCRDispositivo
        Dim aDevices As List(Of BOPCRDispositivo) = CarregaList(New FiltroPCRDispositivo With {.Chave = Chave}, 1, Trans)
        If (aDevices.Count > 0) Then Return aDevices(0)
        Return Nothing
    End Function

    Public Shared Function CarregaList(Filtro As FiltroPCRDispositivo, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As List(Of BOPCRDispositivo)
        Return DBPCRDispositivo.CarregaList(Filtro, nMaxReg, Trans)
    End Function
    Public Shared Function CarregaArray(Filtro As FiltroPCRDispositivo, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOPCRDispositivo()
        Return DBPCRDispositivo.CarregaList(Filtro, nMaxReg, Trans).ToArray
    End Function

    Public Sub Salva(Optional Trans As Object = Nothing)
        ' CodPCRVoluntario is the only required field. The label in the message is looked up
        ' through ML.Valor.
        If Not _CodPCRVoluntario.HasValue Then
            Throw New ApplicationException($"{ML.Valor("frmPCRDispositivoColPCRVoluntario")}: Campo obrigatório não preenchido.")
        End If

        DBPCRDispositivo.Salva(Me, Trans)
    End Sub
    Public Sub Remove(Optional Trans As Object = Nothing)
        ' Both the device code and Tstamp are needed, so an object that never received them is
        ' rejected before any database call.
        If Not _CodPCRDispositivo.HasValue OrElse Not _Tstamp.HasValue Then
            Throw New ApplicationException("Este dispositivo ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBPCRDispositivo.Remove(Me, Trans)
    End Sub

    Public Sub Desregistra(Optional Trans As Object = Nothing)
        ' Stamps DataDesregistro with BOMisc.DataHoraAtual and saves straight through
        ' DBPCRDispositivo.Salva, so the CodPCRVoluntario check in Salva is not applied.
        ' Afterwards the DataDesregistroNull filter of BuscaDispositivoRegistrado no longer
        ' matches this device.
        DataDesregistro = BOMisc.DataHoraAtual(Nothing, Nothing)
        DBPCRDispositivo.Salva(Me, Trans)

    End Sub

    Public Shared Function BuscaDispositivoRegistrado(instalacao As String) As BOPCRDispositivo
        ' Loads every device of the installation that has no DataDesregistro, with no row limit
        ' and no transaction, and returns the first one or Nothing.
        Return CarregaList(New FiltroPCRDispositivo With {
                           .Instalacao = instalacao,
                           .DataDesregistroNull = True
                           }).FirstOrDefault
    End Function

End Class

''' <summary>
''' Contact and professional details of a volunteer linked to a patient. Phone fields must be digit
''' strings of fixed length, and the text fields have length limits.
''' </summary>
Public Class BOPCRInfoVoluntario
    'Campos
    Protected Friend _CelularDDD As String
    Protected Friend _CelularNumero As String
    Protected Friend _CodPaciente As Integer?
    Protected Friend _CodPCRInfoVoluntario As Integer?
    Protected Friend _CodPCRVoluntario As Integer?
    Protected Friend _Conselho As String
    Protected Friend _Datahora As DateTime?
    Protected Friend _Email As String
    Protected Friend _Nome As String
    Protected Friend _NumeroConselho As String
    Protected Friend _Situacao As Integer?
    Protected Friend _Tstamp As Integer?
    'Construtor
    Public Sub New()
    End Sub

    Public Property CelularDDD As String
        Get
            Return _CelularDDD
        End Get
        Set(value As String)
            ' Nothing or empty is stored without checks. Any other value must be exactly 2
            ' characters long and unchanged by BOMisc.SomenteDigitos, so 1 fails on length, and
            ' any value that SomenteDigitos would alter fails as well.
            If Not String.IsNullOrEmpty(value) Then
                If value.Length <> 2 OrElse BOMisc.SomenteDigitos(value) <> value Then Throw New ApplicationException($"DDD de Celular só pode aceitar valores com 2 caracteres numéricos. O valor '{value}' não é válido.")
            End If
            _CelularDDD = value
        End Set
    End Property

    Public Property CelularNumero As String
        Get
            Return _CelularNumero
        End Get
        Set(value As String)
            ' Same rule as the DDD, but with exactly 9 characters: an 8-character value is
            ' rejected on length alone.
            If Not String.IsNullOrEmpty(value) Then
                If value.Length <> 9 OrElse BOMisc.SomenteDigitos(value) <> value Then Throw New ApplicationException($"Número de Celular só pode aceitar valores com 9 caracteres numéricos. O valor '{value}' não é válido.")
            End If
            _CelularNumero = value
        End Set
    End Property

    Public Property CodPaciente As Integer?
        Get
            Return _CodPaciente
        End Get
        Set(value As Integer?)
            _CodPaciente = value
        End Set
    End Property

    Public Property CodPCRInfoVoluntario As Integer?
        Get
            Return _CodPCRInfoVoluntario
        End Get
        Set(value As Integer?)
            _CodPCRInfoVoluntario = value
        End Set
    End Property

    Public Property CodPCRVoluntario As Integer?
        Get
            Return _CodPCRVoluntario
        End Get
        Set(value As Integer?)
            _CodPCRVoluntario = value
        End Set
    End Property

    Public Property Conselho As String
        Get
            Return _Conselho
        End Get
        Set(value As String)
            ' Conselho, Email and NumeroConselho accept Nothing; only a non-null value longer than
            ' its limit is rejected.
            If value IsNot Nothing AndAlso value.Length > 30 Then Throw New ApplicationException($"Conselho só pode aceitar valores de até 30 caracteres. O valor '{value}' não é válido.")
            _Conselho = value
        End Set
    End Property

    Public Property Datahora As DateTime?
        Get
            Return _Datahora
        End Get
        Set(value As DateTime?)
            _Datahora = value
        End Set
    End Property

    Public Property Email As String
        Get
            Return _Email
        End Get
        Set(value As String)
            If value IsNot Nothing AndAlso value.Length > 100 Then Throw New ApplicationException($"Email só pode aceitar valores de até 100 caracteres. O valor '{value}' não é válido.")
            _Email = value
        End Set
    End Property

    Public Property Nome As String
        Get
            Return _Nome
        End Get
        Set(value As String)
            If value.Length > 100 Then Throw New ApplicationException($"Nome só pode aceitar valores de até 100 caracteres. O valor '{value}' não é válido.")
            _Nome = value
        End Set
    End Property

    Public Property NumeroConselho As String
        Get
            Return _NumeroConselho
        End Get
        Set(value As String)
            If value IsNot Nothing AndAlso value.Length > 30 Then Throw New ApplicationException($"Número do Conselho só pode aceitar valores de até 30 caracteres. O valor '{value}' não é válido.")
            _NumeroConselho = value
        End Set
    End Property

    Public Property Situacao As Integer?
        Get
            Return _Situacao
        End Get
        Set(value As Integer?)
            _Situacao = value
        End Set
    End Property

    Public Property Tstamp As Integer?
        Get
            Return _Tstamp
        End Get
        Set(value As Integer?)
            _Tstamp = value
        End Set
    End Property

    'Métodos de negócio
    Protected Sub ZeraObjeto()
        _CelularDDD = String.Empty
        _CelularNumero = String.Empty
        _CodPaciente = Nothing
        _CodPCRInfoVoluntario = Nothing
        _CodPCRVoluntario = Nothing
        _Conselho = String.Empty
        _Datahora = Nothing
        _Email = String.Empty
        _Nome = String.Empty
        _NumeroConselho = String.Empty
        _Situacao = Nothing
        _Tstamp = Nothing

    End Sub

    Public Function Carrega(CodPCRInfoVoluntario As Integer, Optional Trans As Object = Nothing) As Boolean
        Return DBPCRInfoVoluntario.Carrega(Me, CodPCRInfoVoluntario, Trans)
    End Function

    Public Shared Function CarregaList(Filtro As FiltroPCRInfoVoluntario, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As List(Of BOPCRInfoVoluntario)
        Return DBPCRInfoVoluntario.CarregaList(Filtro, nMaxReg, Trans)
    End Function
    Public Shared Function CarregaArray(Filtro As FiltroPCRInfoVoluntario, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOPCRInfoVoluntario()
        Return DBPCRInfoVoluntario.CarregaList(Filtro, nMaxReg, Trans).ToArray
    End Function

    Public Sub Salva(Optional Trans As Object = Nothing)
        ' Required fields are checked in this order, and the first missing one throws:
        ' CodPaciente, CodPCRVoluntario, Nome (a blank Nome counts as missing), Situacao.
        If Not _CodPaciente.HasValue Then
            Throw New ApplicationException($"{ML.Valor("frmPCRInfoVoluntarioColPaciente")}: Campo obrigatório não preenchido.")
        End If
        If Not _CodPCRVoluntario.HasValue Then
            Throw New ApplicationException($"{ML.Valor("frmPCRInfoVoluntarioColPCRVoluntario")}: Campo obrigatório não preenchido.")
        End If
        If String.IsNullOrWhiteSpace(_Nome) Then
            Throw New ApplicationException($"{ML.Valor("frmPCRInfoVoluntarioColNome")}: Campo obrigatório não preenchido.")
        End If
        If Not _Situacao.HasValue Then
            Throw New ApplicationException($"{ML.Valor("frmPCRInfoVoluntarioColSituacao")}: Campo obrigatório não preenchido.")
        End If

        DBPCRInfoVoluntario.Salva(Me, Trans)
    End Sub
    Public Sub Remove(Optional Trans As Object = Nothing)
        ' Like BOPCRDispositivo.Remove, this needs both the record's code and its Tstamp.
        If Not _CodPCRInfoVoluntario.HasValue OrElse Not _Tstamp.HasValue Then
            Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBPCRInfoVoluntario.Remove(Me, Trans)
    End Sub

End Class

''' <summary>
''' Link between a patient and a volunteer, with a Situacao. Datahora has no setter here, so it can
''' only be filled through the Protected Friend field _Datahora.
''' </summary>
Public Class BOPCRPacienteVoluntario
    'Campos
    Protected Friend _CodPaciente As Integer?
    Protected Friend _CodPCRPacienteVoluntario As Integer?
    Protected Friend _CodPCRVoluntario As Integer?
    Protected Friend _Datahora As DateTime?
    Protected Friend _Situacao As Integer?
    Protected Friend _Tstamp As Integer?
    'Construtor
    Public Sub New()
    End Sub

    Public Property CodPaciente As Integer?
        Get
            Return _CodPaciente
        End Get
        Set(value As Integer?)
            _CodPaciente = value
        End Set
    End Property

    Public Property CodPCRPacienteVoluntario As Integer?
        Get
            Return _CodPCRPacienteVoluntario
        End Get
        Set(value As Integer?)
            _CodPCRPacienteVoluntario = value
        End Set
    End Property

    Public Property CodPCRVoluntario As Integer?
        Get
            Return _CodPCRVoluntario
        End Get
        Set(value As Integer?)
            _CodPCRVoluntario = value
        End Set
    End Property
    ''' <summary>
    ''' Exibe o horário em que o registro foi gerado.
    ''' </summary>
    Public ReadOnly Property Datahora As DateTime?
        Get
            Return _Datahora
        End Get
    End Property

    Public Property Situacao As Integer?
        Get
            Return _Situacao
        End Get
        Set(value As Integer?)
            _Situacao = value
        End Set
    End Property

    Public Property Tstamp As Integer?
        Get
            Return _Tstamp
        End Get
        Set(value As Integer?)
            _Tstamp = value
        End Set
    End Property

    'Métodos de negócio
    Protected Sub ZeraObjeto()
        _CodPaciente = Nothing
        _CodPCRPacienteVoluntario = Nothing
        _CodPCRVoluntario = Nothing
        _Datahora = Nothing
        _Situacao = Nothing
        _Tstamp = Nothing

    End Sub

    Public Function Carrega(CodPCRPacienteVoluntario As Integer, Optional Trans As Object = Nothing) As Boolean
        Return DBPCRPacienteVoluntario.Carrega(Me, CodPCRPacienteVoluntario, Trans)
    End Function
    ''' <summary>
    ''' Loads by the patient and volunteer pair rather than by CodPCRPacienteVoluntario; the Boolean
    ''' result comes from DBPCRPacienteVoluntario.CarregaAK1.
    ''' </summary>
    Public Function CarregaAK1(CodPaciente As Integer, CodPCRVoluntario As Integer, Optional Trans As Object = Nothing) As Boolean
        Return DBPCRPacienteVoluntario.CarregaAK1(Me, CodPaciente, CodPCRVoluntario, Trans)
    End Function

    Public Shared Function CarregaList(Filtro As FiltroPCRPacienteVoluntario, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As List(Of BOPCRPacienteVoluntario)
        Return DBPCRPacienteVoluntario.CarregaList(Filtro, nMaxReg, Trans)
    End Function
    Public Shared Function CarregaArray(Filtro As FiltroPCRPacienteVoluntario, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOPCRPacienteVoluntario()
        Return DBPCRPacienteVoluntario.CarregaList(Filtro, nMaxReg, Trans).ToArray
    End Function

    Public Sub Salva(Optional Trans As Object = Nothing)
        ' CodPaciente, CodPCRVoluntario and Situacao are required and checked in that order;
        ' Datahora is not checked.
        If Not _CodPaciente.HasValue Then
            Throw New ApplicationException($"{ML.Valor("frmPCRPacienteVoluntarioColPaciente")}: Campo obrigatório não preenchido.")
        End If
        If Not _CodPCRVoluntario.HasValue Then
            Throw New ApplicationException($"{ML.Valor("frmPCRPacienteVoluntarioColPCRVoluntario")}: Campo obrigatório não preenchido.")
        End If
        If Not _Situacao.HasValue Then
            Throw New ApplicationException($"{ML.Valor("frmPCRPacienteVoluntarioColSituacao")}: Campo obrigatório não preenchido.")
        End If

        DBPCRPacienteVoluntario.Salva(Me, Trans)
    End Sub
    Public Sub Remove(Optional Trans As Object = Nothing)
        If Not _CodPCRPacienteVoluntario.HasValue OrElse Not _Tstamp.HasValue Then
            Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBPCRPacienteVoluntario.Remove(Me, Trans)
    End Sub

End Class

End Namespace
