' Holds one completed call record that came in through the app, with the caller's identity,
' address, complaint, two pairs of coordinates and device data, and lets the dispatch code compare
' its address through IDadosAppAcionamento. It is usually built from a BOAPPLigacao plus a call
' code, then written, read or deleted through DBAPPLigacaoCompletada. Each instance carries its
' own CurrentDB, and the data layer is handed the whole object. MigraLigacoesCompletadasSemChamado
' ties these together: it loads old records that have no linked chamado, copies each one into the
' DataWarehouse database and then deletes it from Producao.
Imports EVTADOR.APP192.DBControl
Imports EVTADOR.APP192.BOMisc
Imports EVTADOR.APP192.BOUtil

Namespace APP192
<Serializable()> Public Class BOAPPLigacaoCompletada
    Implements IDadosAppAcionamento

    ''' <summary>
    ''' Age window in minutes for the migration: the filter's DataHoraInsercaoF is set to the
    ''' current time minus 1440 minutes.
    ''' </summary>
    Private Const MIGRACAO_AVULSOS_MINUTOS As Integer = 1440

    ''' <summary>
    ''' Backing field for CurrentDB. New instances start on Producao; the migration sets it to
    ''' DataWarehouse before Insere and back to Producao before Remove.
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


    Protected Friend _CodAPPLigacaoCompletada As Int32?
    Protected Friend _CodLigacao As Int32?
    ''' <summary>
    ''' Only _Nome and _Sexo start as empty strings. The other string fields stay Nothing until a
    ''' setter, the copying constructor or ZeraObjeto gives them a value.
    ''' </summary>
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
    Protected Friend _Latitude As Double?
    Protected Friend _Longitude As Double?
    Protected Friend _DataHoraInsercao As Date?
    Protected Friend _EnderecoIP As String
    Protected Friend _FcmRegistration As String
    Protected Friend _Identificador As String
    Protected Friend _LatitudeApp As Double?
    Protected Friend _LongitudeApp As Double?
    Protected Friend _OutraPessoa As Boolean?
    Protected Friend _Sistema As Integer?
    Protected Friend _Telefone1 As String
    Protected Friend _Telefone2 As String
    Protected Friend _UF As String

    'CodAPPLigacaoCompletada (Int32, Numeric(10,0))
    Public Property CodAPPLigacaoCompletada As Int32?
        Get
            Return _CodAPPLigacaoCompletada
        End Get
        Set(ByVal value As Int32?)
            _CodAPPLigacaoCompletada = value
        End Set
    End Property

    'CodLigacao (Int32, Numeric(10,0))
    Public Property CodLigacao As Int32?
        Get
            Return _CodLigacao
        End Get
        Set(ByVal value As Int32?)
            _CodLigacao = value
        End Set
    End Property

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
    ''' Joins house number and complement for comparison and display. Numero "120" with Complemento
    ''' "B" gives "120/B". A Nothing or empty Complemento gives just "120".
    ''' </summary>
    Public ReadOnly Property Numeral As String
        Get
            If String.IsNullOrEmpty(Complemento) Then
                Return Numero
            Else
                Return String.Format("{0}/{1}", Numero, Complemento)
            End If
        End Get
    End Property

    Public Property FcmRegistration As String
        Get
            Return _FcmRegistration
        End Get
        Set(ByVal value As String)
            ' Like the other checked string setters, this one throws ApplicationException when the
            ' value is too long. The limits are 500 here, 50 for Identificador, 39 for EnderecoIP,
            ' 12 for each phone and 2 for UF. The rejected value is quoted in the message.
            If value.Length > 500 Then Throw New ApplicationException(String.Format("FcmRegistration só pode aceitar valores de até 500 caracteres. O valor '{0}' não é válido.", value))
            _FcmRegistration = value
        End Set
    End Property

    Public Property Identificador As String
        Get
            Return _Identificador
        End Get
        Set(ByVal value As String)
            If value.Length > 50 Then Throw New ApplicationException(String.Format("Identificador só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", value))
            _Identificador = value
        End Set
    End Property

    Public Property EnderecoIP As String
        Get
            Return _EnderecoIP
        End Get
        Set(ByVal value As String)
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
            If value.Length > 2 Then Throw New ApplicationException(String.Format("UF só pode aceitar valores de até 2 caracteres. O valor '{0}' não é válido.", value))
            _UF = value
        End Set
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies every user-entered field from the app call into a record tied to CodLigacao.
    ''' CodAPPLigacaoCompletada and DataHoraInsercao are not copied and stay Nothing. The
    ''' assignments go through the property setters, so a ligApp value over a length limit, such as
    ''' a three-letter UF, makes the constructor throw.
    ''' </summary>
    Public Sub New(ByVal ligApp As BOAPPLigacao, ByVal CodLigacao As Int32?)

        Me.CodLigacao = CodLigacao

        Nome = ligApp.Nome
        DataNascimento = ligApp.DataNascimento
        Cidade = ligApp.Cidade
        Bairro = ligApp.Bairro
        Logradouro = ligApp.Logradouro
        Numero = ligApp.Numero
        Complemento = ligApp.Complemento
        Referencia = ligApp.Referencia

        Sexo = ligApp.Sexo
        Queixa = ligApp.Queixa
        Latitude = ligApp.Latitude
        Longitude = ligApp.Longitude

        EnderecoIP = ligApp.EnderecoIP
        FcmRegistration = ligApp.FcmRegistration
        Identificador = ligApp.Identificador
        LatitudeApp = ligApp.LatitudeApp
        LongitudeApp = ligApp.LongitudeApp
        OutraPessoa = ligApp.OutraPessoa
        Sistema = ligApp.Sistema
        Telefone1 = ligApp.Telefone1
        Telefone2 = ligApp.Telefone2
        UF = ligApp.UF
    End Sub

    ''' <summary>
    ''' Clears all key, address, location and device fields: nullable ones become Nothing and
    ''' strings become "". _Sexo keeps its current value.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodAPPLigacaoCompletada = Nothing
        _CodLigacao = Nothing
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
    ''' Passes this instance to DBAPPLigacaoCompletada, which fills it for the given key. The
    ''' Boolean result comes straight from that call. Trans lets the read join an open transaction.
    ''' </summary>
    Public Function Carrega(ByVal CodAPPLigacaoCompletada As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBAPPLigacaoCompletada.Carrega(Me, CodAPPLigacaoCompletada, Trans)
    End Function

    ''' <summary>
    ''' Shared query that returns records matching the filter. With nMaxReg left at 0, the limit is
    ''' whatever DBAPPLigacaoCompletada applies for 0. The migration calls it with only a date limit
    ''' and SemChamado set.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAppLigacaoCompletada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOAPPLigacaoCompletada()
        Return DBAPPLigacaoCompletada.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Insere(Optional ByVal Trans As Object = Nothing)
        ' Telefone1 is the only field checked before the write. A null or empty value throws a
        ' localized "required field" message with "Telefone1" as its argument.
        If String.IsNullOrEmpty(_Telefone1) Then Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), "Telefone1"))
        DBAPPLigacaoCompletada.Insere(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' No key check happens here. Which row is deleted depends on the values already in this
        ' object and on its CurrentDB, as the migration shows.
        DBAPPLigacaoCompletada.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' True only when both Latitude and Longitude have values. The app-reported LatitudeApp and
    ''' LongitudeApp are not considered.
    ''' </summary>
    Public Function PossuiCoordenadas() As Boolean Implements IDadosAppAcionamento.PossuiCoordenadas
        Return Latitude.HasValue And Longitude.HasValue
    End Function

    ''' <summary>
    ''' Reports true on the first difference found, in this order: logradouro, then numeral, then
    ''' city. The complemento and bairro arguments are received but not compared. A null or
    ''' whitespace cidade argument always counts as a change. Otherwise the cities are lowercased
    ''' and passed through RemoveAcentos, so "São Paulo" and "sao paulo" count as equal.
    ''' </summary>
    Public Function MudouEndereco(ByVal logradouro As String, ByVal numeral As String, ByVal complemento As String, ByVal bairro As String, ByVal cidade As String) As Boolean Implements IDadosAppAcionamento.MudouEndereco
        If Mudou(logradouro, Me.Logradouro) Then Return True

        Dim numeralNovo As String = Me.Numeral
        ' The stored Numeral is cut to 10 characters before comparing. Numero "1234" with
        ' Complemento "Bloco B Apto 12" gives "1234/Bloco B Apto 12", which is compared as
        ' "1234/Bloco".
        If (numeralNovo.Length > 10) Then numeralNovo = numeralNovo.Substring(0, 10)
        If Mudou(numeral, numeralNovo) Then Return True

        ' Verifica cidade APP com PBO
        If String.IsNullOrWhiteSpace(cidade) OrElse RemoveAcentos(cidade.ToLower) <> RemoveAcentos(Me.Cidade.ToLower) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Moves old completed app calls that never got a chamado from Producao to DataWarehouse, one
    ''' record at a time. mestre lets the caller stop the loop between records.
    ''' </summary>
    Public Shared Sub MigraLigacoesCompletadasSemChamado(ByVal mestre As IInterromper)

        Dim tPBO, tDW

        ' Selects records by DataHoraInsercaoF set 1440 minutes before BOMisc.DataHoraAtual, with
        ' SemChamado = True. The whole list is loaded before the loop starts.
        Dim f As New FiltroAppLigacaoCompletada With {.DataHoraInsercaoF = BOMisc.DataHoraAtual.AddMinutes(-MIGRACAO_AVULSOS_MINUTOS), .SemChamado = True}
        For Each ar In CarregaArray(f)

            ' The stop flag is read before each record, so a record already in progress always
            ' finishes its insert and remove first.
            If mestre.Parar Then
                Exit For
            End If

            ' Each record gets its own pair of transactions. A failure only undoes that record,
            ' and the loop moves on to the next one.
            Try

                tPBO = CriaTransacao(eDatabases.Producao)
                tDW = CriaTransacao(eDatabases.DataWarehouse)

                ' The copy in DataWarehouse is made first, so the Producao row is not removed
                ' unless that insert succeeded or the record was already there.
                Try
                    ar.CurrentDB = eDatabases.DataWarehouse
                    ar.Insere(tDW)
                Catch ex As ApplicationException
                    ' An ApplicationException whose message contains "WErroJaCadastradoM" is taken
                    ' to mean the record already exists in DataWarehouse and is ignored. Any other
                    ' exception goes to the outer handler.
                    If Not ex.Message.Contains("WErroJaCadastradoM") Then Throw
                End Try

                ' CurrentDB is switched back before Remove so that this call and tPBO work against
                ' Producao.
                ar.CurrentDB = eDatabases.Producao
                ar.Remove(tPBO)

                ' The success path finalizes DataWarehouse first, then Producao, both with True.
                FinalizaTransacao(tDW, True)
                FinalizaTransacao(tPBO, True)

            Catch ex As Exception
                ' The full exception text is written to the event log as an error. Then both
                ' transactions are finalized with False and the loop goes on.
                EventMsg(String.Format("MigraLigacoesCompletadasSemChamado: {0}", ex.ToString), EventLogEntryType.Error)
                FinalizaTransacao(tPBO, False)
                FinalizaTransacao(tDW, False)
            End Try
        Next
    End Sub
End Class
End Namespace
