' Holds one completed SOS call record (caller identity, address, coordinates and device
' registration), with string setters that reject values over fixed lengths. Loading, inserting and
' removing are forwarded to DBSOSLigacaoCompletada, with Me as the carrier. CurrentDB travels with
' the object and is the only per-instance state that is not call data; the migration routine
' switches it between production and warehouse around each database call. Insere validates
' required fields before any write, so the record must be filled first through the setters, the
' BOSOSLigacao constructor or Carrega. MigraSOSLigacoesCompletadasSemChamado ties these together:
' load old records, insert each into the warehouse, remove it from production, and commit both
' only when both steps succeed.
Option Strict On
Option Explicit On

Namespace SOSDaldaren
    ''' <summary>
    ''' _DefaultDB is an ordinary field like the call data, so it is serialized too, and a copy
    ''' keeps whichever database it last pointed at.
    ''' </summary>
    <Serializable()>
    Public Class BOSOSLigacaoCompletada
        Implements IDadosAppAcionamento

        ''' <summary>
        ''' Starts as Producao on every new instance, including ones built from a BOSOSLigacao,
        ''' since neither constructor touches it; it changes only through CurrentDB or direct access
        ''' from the same assembly or a subclass.
        ''' </summary>
        Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
        ''' <summary>
        ''' 1440 minutes is 24 hours, so the migration cutoff is the current time minus one day; at
        ''' 10:00 the value passed as DatahoraF is 10:00 of the previous day.
        ''' </summary>
        Private Const MIGRACAO_AVULSOS_MINUTOS As Integer = 1440


#Region "Propriedades"
        ''' <summary>
        ''' Backing fields are Protected Friend, so code in the same assembly or a subclass can
        ''' write them directly and skip the setters' length checks; ZeraObjeto does exactly that.
        ''' </summary>
        Protected Friend _Bairro As String
        Protected Friend _Carteira As String
        Protected Friend _Cidade As String
        Protected Friend _CodLigacao As Nullable(Of Integer)
        Protected Friend _CodSosLigacaoCompletada As Nullable(Of Integer)
        Protected Friend _Complemento As String
        Protected Friend _Convenio As String
        Protected Friend _Cpf As String
        Protected Friend _DataNascimento As Nullable(Of Date)
        Protected Friend _Datahora As Nullable(Of Date)
        Protected Friend _EnderecoIP As String
        Protected Friend _FcmRegistration As String
        Protected Friend _Identificador As String
        Protected Friend _Latitude As Nullable(Of Double)
        Protected Friend _LatitudeApp As Nullable(Of Double)
        Protected Friend _Logradouro As String
        Protected Friend _Longitude As Nullable(Of Double)
        Protected Friend _LongitudeApp As Nullable(Of Double)
        Protected Friend _Nome As String
        Protected Friend _Numeral As String
        Protected Friend _OutraPessoa As Nullable(Of Boolean)
        Protected Friend _Queixa As String
        Protected Friend _Referencia As String
        Protected Friend _Sexo As String
        Protected Friend _Sistema As Nullable(Of Integer)
        Protected Friend _Telefone1 As String
        Protected Friend _Telefone2 As String
        Protected Friend _UF As String

        Public Property CurrentDB As eDatabases
            Get
                Return Me._DefaultDB
            End Get
            Set(value As eDatabases)
                Me._DefaultDB = value
            End Set
        End Property
        ''' <summary>
        ''' Every string setter follows one pattern: read value.Length, throw ApplicationException
        ''' quoting the value if it exceeds the limit, otherwise store it. Nothing is not accepted,
        ''' because reading Length raises NullReferenceException before any check; an empty string
        ''' passes. Example: a 51-character bairro is rejected and a 50-character one is stored.
        ''' </summary>
        Public Property Bairro As String
            Get
                Return Me._Bairro
            End Get
            Set(value As String)
                If value.Length > 50 Then
                    Throw New ApplicationException(String.Format("Bairro só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Bairro = value
                End If

            End Set
        End Property
        Public Property Carteira As String
            Get
                Return Me._Carteira
            End Get
            Set(value As String)
                If value.Length > 17 Then
                    Throw New ApplicationException(String.Format("Carteira só pode aceitar valores de até 17 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Carteira = value
                End If

            End Set
        End Property
        Public Property Cidade As String
            Get
                Return Me._Cidade
            End Get
            Set(value As String)
                If value.Length > 50 Then
                    Throw New ApplicationException(String.Format("Cidade só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Cidade = value
                End If

            End Set
        End Property
        Public Property CodLigacao As Nullable(Of Integer)
            Get
                Return Me._CodLigacao
            End Get
            Set(value As Nullable(Of Integer))
                Me._CodLigacao = value
            End Set
        End Property
        Public Property CodSosLigacaoCompletada As Nullable(Of Integer)
            Get
                Return Me._CodSosLigacaoCompletada
            End Get
            Set(value As Nullable(Of Integer))
                Me._CodSosLigacaoCompletada = value
            End Set
        End Property
        Public Property Complemento As String
            Get
                Return Me._Complemento
            End Get
            Set(value As String)
                If value.Length > 20 Then
                    Throw New ApplicationException(String.Format("Complemento só pode aceitar valores de até 20 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Complemento = value
                End If

            End Set
        End Property
        Public Property Convenio As String
            Get
                Return Me._Convenio
            End Get
            Set(value As String)
                If value.Length > 50 Then
                    Throw New ApplicationException(String.Format("Convenio só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Convenio = value
                End If

            End Set
        End Property
        ''' <summary>
        ''' The 11-character limit fits a CPF written as bare digits; the punctuated form with dots
        ''' and a dash is 14 characters and is rejected, so punctuation must be stripped before
        ''' assigning.
        ''' </summary>
        Public Property Cpf As String
            Get
                Return Me._Cpf
            End Get
            Set(value As String)
                If value.Length > 11 Then
                    Throw New ApplicationException(String.Format("Cpf só pode aceitar valores de até 11 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Cpf = value
                End If

            End Set
        End Property
        Public Property DataNascimento As Nullable(Of Date)
            Get
                Return Me._DataNascimento
            End Get
            Set(value As Nullable(Of Date))
                Me._DataNascimento = value
            End Set
        End Property
        Public Property Datahora As Nullable(Of Date)
            Get
                Return Me._Datahora
            End Get
            Set(value As Nullable(Of Date))
                Me._Datahora = value
            End Set
        End Property
        ''' <summary>
        ''' 39 characters fits an IPv4 string and a fully written IPv6 address (eight groups of four
        ''' hex digits plus seven colons).
        ''' </summary>
        Public Property EnderecoIP As String
            Get
                Return Me._EnderecoIP
            End Get
            Set(value As String)
                If value.Length > 39 Then
                    Throw New ApplicationException(String.Format("Endreço IP só pode aceitar valores de até 39 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._EnderecoIP = value
                End If

            End Set
        End Property
        ''' <summary>
        ''' Capped at 500 characters here; Insere separately requires it to be non-empty.
        ''' </summary>
        Public Property FcmRegistration As String
            Get
                Return Me._FcmRegistration
            End Get
            Set(value As String)
                If value.Length > 500 Then
                    Throw New ApplicationException(String.Format("FcmRegistration só pode aceitar valores de até 500 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._FcmRegistration = value
                End If

            End Set
        End Property
        Public Property Identificador As String
            Get
                Return Me._Identificador
            End Get
            Set(value As String)
                If value.Length > 50 Then
                    Throw New ApplicationException(String.Format("Identificador só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Identificador = value
                End If

            End Set
        End Property
        ''' <summary>
        ''' Latitude and Longitude are the pair exposed through IDadosAppAcionamento and the only
        ''' ones PossuiCoordenadas checks; LatitudeApp and LongitudeApp are stored alongside but
        ''' take no part in either.
        ''' </summary>
        Public Property Latitude As Nullable(Of Double) Implements IDadosAppAcionamento.Latitude
            Get
                Return Me._Latitude
            End Get
            Set(value As Nullable(Of Double))
                Me._Latitude = value
            End Set
        End Property
        Public Property LatitudeApp As Nullable(Of Double)
            Get
                Return Me._LatitudeApp
            End Get
            Set(value As Nullable(Of Double))
                Me._LatitudeApp = value
            End Set
        End Property
        Public Property Logradouro As String
            Get
                Return Me._Logradouro
            End Get
            Set(value As String)
                If value.Length > 100 Then
                    Throw New ApplicationException(String.Format("Logradouro só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Logradouro = value
                End If

            End Set
        End Property
        Public Property Longitude As Nullable(Of Double) Implements IDadosAppAcionamento.Longitude
            Get
                Return Me._Longitude
            End Get
            Set(value As Nullable(Of Double))
                Me._Longitude = value
            End Set
        End Property
        Public Property LongitudeApp As Nullable(Of Double)
            Get
                Return Me._LongitudeApp
            End Get
            Set(value As Nullable(Of Double))
                Me._LongitudeApp = value
            End Set
        End Property
        Public Property Nome As String
            Get
                Return Me._Nome
            End Get
            Set(value As String)
                If value.Length > 100 Then
                    Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Nome = value
                End If

            End Set
        End Property
        Public Property OutraPessoa As Nullable(Of Boolean)
            Get
                Return Me._OutraPessoa
            End Get
            Set(value As Nullable(Of Boolean))
                Me._OutraPessoa = value
            End Set
        End Property

        ''' <summary>
        ''' MudouEndereco truncates an incoming numeral to this same 10-character limit before
        ''' comparing against the stored value.
        ''' </summary>
        Public Property Numeral As String
            Get
                Return Me._Numeral
            End Get
            Set(value As String)
                If value.Length > 10 Then
                    Throw New ApplicationException(String.Format("Numeral só pode aceitar valores de até 10 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Numeral = value
                End If

            End Set
        End Property
        Public Property Queixa As String
            Get
                Return Me._Queixa
            End Get
            Set(value As String)
                If value.Length > 100 Then
                    Throw New ApplicationException(String.Format("Queixa só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Queixa = value
                End If

            End Set
        End Property
        Public Property Referencia As String
            Get
                Return Me._Referencia
            End Get
            Set(value As String)
                If value.Length > 100 Then
                    Throw New ApplicationException(String.Format("Referencia só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Referencia = value
                End If

            End Set
        End Property
        ''' <summary>
        ''' Accepts at most one character; the setter does not restrict which character it is.
        ''' </summary>
        Public Property Sexo As String
            Get
                Return Me._Sexo
            End Get
            Set(value As String)
                If value.Length > 1 Then
                    Throw New ApplicationException(String.Format("Sexo só pode aceitar valores de até 1 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Sexo = value
                End If

            End Set
        End Property
        Public Property Sistema As Nullable(Of Integer)
            Get
                Return Me._Sistema
            End Get
            Set(value As Nullable(Of Integer))
                Me._Sistema = value
            End Set
        End Property
        ''' <summary>
        ''' Telefone1 is required by Insere, which rejects both Nothing and empty; Telefone2 has the
        ''' same 12-character limit but is optional.
        ''' </summary>
        Public Property Telefone1 As String
            Get
                Return Me._Telefone1
            End Get
            Set(value As String)
                If value.Length > 12 Then
                    Throw New ApplicationException(String.Format("Telefone1 só pode aceitar valores de até 12 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Telefone1 = value
                End If

            End Set
        End Property
        Public Property Telefone2 As String
            Get
                Return Me._Telefone2
            End Get
            Set(value As String)
                If value.Length > 12 Then
                    Throw New ApplicationException(String.Format("Telefone2 só pode aceitar valores de até 12 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._Telefone2 = value
                End If

            End Set
        End Property
        ''' <summary>
        ''' Insere only requires UF to be non-Nothing, so an empty UF passes validation.
        ''' </summary>
        Public Property UF As String
            Get
                Return Me._UF
            End Get
            Set(value As String)
                If value.Length > 2 Then
                    Throw New ApplicationException(String.Format("UF só pode aceitar valores de até 2 caracteres. O valor '{0}' não é válido.", value))
                Else
                    Me._UF = value
                End If

            End Set
        End Property
#End Region

#Region "Construtores"
        ''' <summary>
        ''' Leaves every call field at its language default of Nothing, not String.Empty, so Insere
        ''' on a fresh instance fails on its first check, CodSosLigacaoCompletada, until fields are
        ''' set.
        ''' </summary>
        Public Sub New()
            ' nada
        End Sub

        ''' <summary>
        ''' Copies each call field through the public setters, so every string is length-checked; if
        ''' a string on ligacao is Nothing, the setter throws NullReferenceException partway through
        ''' and leaves a half-filled object. ligacao.CodSosLigacao becomes CodSosLigacaoCompletada,
        ''' so the completed record keeps the same key. CurrentDB is not copied and stays Producao.
        ''' </summary>
        Public Sub New(ByVal ligacao As BOSOSLigacao)
            Me.Bairro = ligacao.Bairro
            Me.Carteira = ligacao.Carteira
            Me.Cidade = ligacao.Cidade
            Me.CodLigacao = ligacao.CodLigacao
            Me.CodSosLigacaoCompletada = ligacao.CodSosLigacao
            Me.Complemento = ligacao.Complemento
            Me.Convenio = ligacao.Convenio
            Me.Cpf = ligacao.Cpf
            Me.Datahora = ligacao.Datahora
            Me.DataNascimento = ligacao.DataNascimento
            Me.EnderecoIP = ligacao.EnderecoIP
            Me.FcmRegistration = ligacao.FcmRegistration
            Me.Identificador = ligacao.Identificador
            Me.Latitude = ligacao.Latitude
            Me.LatitudeApp = ligacao.LatitudeApp
            Me.Logradouro = ligacao.Logradouro
            Me.Longitude = ligacao.Longitude
            Me.LongitudeApp = ligacao.LongitudeApp
            Me.Nome = ligacao.Nome
            Me.Numeral = ligacao.Numeral
            Me.OutraPessoa = ligacao.OutraPessoa
            Me.Queixa = ligacao.Queixa
            Me.Referencia = ligacao.Referencia
            Me.Sexo = ligacao.Sexo
            Me.Sistema = ligacao.Sistema
            Me.Telefone1 = ligacao.Telefone1
            Me.Telefone2 = ligacao.Telefone2
            Me.UF = ligacao.UF
        End Sub
#End Region

#Region "Métodos"
        ''' <summary>
        ''' Resets the call data by writing the backing fields directly, so no length check runs:
        ''' strings become String.Empty, nullables Nothing, and _DefaultDB is left as it was. After
        ''' a reset, Insere's Is Nothing checks on Bairro, Cidade, Logradouro and UF pass, but
        ''' CodSosLigacaoCompletada and Sistema still block the insert.
        ''' </summary>
        Protected Sub ZeraObjeto()
            Me._Bairro = String.Empty
            Me._Carteira = String.Empty
            Me._Cidade = String.Empty
            Me._CodLigacao = Nothing
            Me._CodSosLigacaoCompletada = Nothing
            Me._Complemento = String.Empty
            Me._Convenio = String.Empty
            Me._Cpf = String.Empty
            Me._DataNascimento = Nothing
            Me._Datahora = Nothing
            Me._EnderecoIP = String.Empty
            Me._FcmRegistration = String.Empty
            Me._Identificador = String.Empty
            Me._Latitude = Nothing
            Me._LatitudeApp = Nothing
            Me._Logradouro = String.Empty
            Me._Longitude = Nothing
            Me._LongitudeApp = Nothing
            Me._Nome = String.Empty
            Me._Numeral = String.Empty
            Me._OutraPessoa = Nothing
            Me._Queixa = String.Empty
            Me._Referencia = String.Empty
            Me._Sexo = String.Empty
            Me._Sistema = Nothing
            Me._Telefone1 = String.Empty
            Me._Telefone2 = String.Empty
            Me._UF = String.Empty
        End Sub

        ''' <summary>
        ''' Hands Me to DBSOSLigacaoCompletada.Carrega to be filled for the given key and returns
        ''' that method's Boolean unchanged; Trans is passed through untouched.
        ''' </summary>
        Public Function Carrega(ByVal CodSOSLigacaoCompletada As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBSOSLigacaoCompletada.Carrega(Me, CodSOSLigacaoCompletada, Trans)
        End Function
        ''' <summary>
        ''' Shared loader: the database is taken from UseDB, not from any instance, and the
        ''' migration relies on its Producao default.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroSOSLigacaoCompletada, Optional ByVal nMaxReg As Integer = 0, Optional UseDB As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOSOSLigacaoCompletada()
            Return DBSOSLigacaoCompletada.CarregaArray(Filtro, nMaxReg, UseDB, Trans)
        End Function
        ''' <summary>
        ''' Checks required fields in a fixed order and throws on the first one missing, before any
        ''' database call. Two kinds of test are used: Is Nothing for Bairro, Cidade, Logradouro and
        ''' UF, which lets an empty string through, and = String.Empty for FcmRegistration,
        ''' Identificador and Telefone1. Because Visual Basic string comparison treats Nothing as
        ''' equal to an empty string, those three reject both.
        ''' </summary>
        Public Sub Insere(Optional ByVal Trans As Object = Nothing)
            If Me._CodSosLigacaoCompletada Is Nothing Then
                Throw New ApplicationException("CodSOSLigacaoCompletada: Campo obrigatório não preenchido.")
            End If
            If Me._Bairro Is Nothing Then
                Throw New ApplicationException("Bairro: Campo obrigatório não preenchido.")
            End If
            If Me._Cidade Is Nothing Then
                Throw New ApplicationException("Cidade: Campo obrigatório não preenchido.")
            End If
            ' Example: with _FcmRegistration = Nothing, Nothing = String.Empty evaluates to True,
            ' so this throws exactly as it would for "".
            If Me._FcmRegistration = String.Empty Then
                Throw New ApplicationException("Fcm Registration: Campo obrigatório não preenchido.")
            End If
            If Me._Identificador = String.Empty Then
                Throw New ApplicationException("Identificador: Campo obrigatório não preenchido.")
            End If
            If Me._Logradouro Is Nothing Then
                Throw New ApplicationException("Logradouro: Campo obrigatório não preenchido.")
            End If
            If Me._Sistema Is Nothing Then
                Throw New ApplicationException("Sistema: Campo obrigatório não preenchido.")
            End If
            If Me._Telefone1 = String.Empty Then
                Throw New ApplicationException("Telefone1: Campo obrigatório não preenchido.")
            End If
            If Me._UF Is Nothing Then
                Throw New ApplicationException("Uf: Campo obrigatório não preenchido.")
            End If
            DBSOSLigacaoCompletada.Insere(Me, Trans)
        End Sub
        ''' <summary>
        ''' Nothing is validated; the object goes straight to the database layer with whatever
        ''' CurrentDB it holds at that moment.
        ''' </summary>
        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            DBSOSLigacaoCompletada.Remove(Me, Trans)
        End Sub
        ''' <summary>
        ''' True only when Latitude and Longitude both have a value; And evaluates both sides, which
        ''' is harmless because IsNot Nothing has no side effects.
        ''' </summary>
        Public Function PossuiCoordenadas() As Boolean Implements IDadosAppAcionamento.PossuiCoordenadas
            Return Me.Latitude IsNot Nothing And Me.Longitude IsNot Nothing
        End Function
        ''' <summary>
        ''' Returns True at the first difference found, checking the street first, then the number,
        ''' then the city.
        ''' </summary>
        Public Function MudouEndereco(logradouro As String, numeral As String, complemento As String, bairro As String, cidade As String) As Boolean Implements IDadosAppAcionamento.MudouEndereco
            If BOMisc.Mudou(logradouro, Me.Logradouro) Then Return True
            ' The stored Numeral can never exceed 10 characters, so the incoming one is cut to the
            ' same length first; otherwise an input such as 12345678901 would always look changed
            ' against a stored 1234567890.
            Dim numeralTruncado As String = numeral
            If numeralTruncado IsNot Nothing AndAlso numeralTruncado.Length > 10 Then
                numeralTruncado = numeralTruncado.Substring(0, 10)
            End If
            If BOMisc.Mudou(Me.Numeral, numeralTruncado) Then Return True
            ' A blank or whitespace incoming city always counts as a change. Otherwise both sides
            ' are lowercased and passed through BOMisc.RemoveAcentos before comparing, so
            ' differences in case alone never count. Me.Cidade must not be Nothing here, because
            ' ToLower is called on it.
            If String.IsNullOrWhiteSpace(cidade) OrElse BOMisc.RemoveAcentos(cidade.ToLower) <> BOMisc.RemoveAcentos(Me.Cidade.ToLower) Then Return True
            Return False
        End Function

#End Region

#Region "Migração"
        ''' <summary>
        ''' Moves each record selected by the cutoff and SemChamado filter from production to the
        ''' warehouse. Every record gets its own pair of transactions, so a failure affects only
        ''' that record and the loop continues with the next one.
        ''' </summary>
        Public Shared Sub MigraSOSLigacoesCompletadasSemChamado(ByVal mestre As IInterromper)
            Dim trans As Object = Nothing
            Dim transDatawarehouse As Object = Nothing
            ' The list is loaded once from production before any record moves, using the default
            ' UseDB of CarregaArray.
            For Each SOSLigacao As BOSOSLigacaoCompletada In BOSOSLigacaoCompletada.CarregaArray(New FiltroSOSLigacaoCompletada With {.DatahoraF = BOMisc.DataHoraAtual.AddMinutes(-1 * MIGRACAO_AVULSOS_MINUTOS) _
                                                      , .SemChamado = True})
                ' Checked before each record, so a stop request takes effect between records
                ' rather than in the middle of a move.
                If mestre.Parar Then Exit For
                Try
                    ' Both transactions are opened fresh for every record, one for each database.
                    trans = DBControl.CriaTransacao(eDatabases.Producao)
                    transDatawarehouse = DBControl.CriaTransacao(eDatabases.DataWarehouse)

                    ' Only an ApplicationException whose message contains WErroJaCadastradoM is
                    ' swallowed. A record copied by an earlier run that failed before its removal
                    ' is therefore still removed from production now; any other error goes to the
                    ' outer handler.
                    Try
                        ' CurrentDB is switched before Insere so the object names the warehouse as
                        ' its target together with the warehouse transaction. Insere's
                        ' required-field checks still run, and a record that fails them falls into
                        ' the outer Catch and stays in production.
                        SOSLigacao.CurrentDB = eDatabases.DataWarehouse
                        SOSLigacao.Insere(transDatawarehouse)
                    Catch ex As ApplicationException When ex.Message.Contains("WErroJaCadastradoM")
                        ' Ignora caso já tenha migrado na execução anterior
                    End Try
                    ' Switched back before Remove so the delete targets production and matches
                    ' trans; without this, the remove would go out with the warehouse still set.
                    SOSLigacao.CurrentDB = eDatabases.Producao
                    SOSLigacao.Remove(trans)

                    ' Commits happen only after both the insert and the remove succeed. The
                    ' warehouse is committed first, then production.
                    DBControl.FinalizaTransacao(transDatawarehouse, True)
                    DBControl.FinalizaTransacao(trans, True)
                Catch ex As Exception
                    ' The full exception text is logged and both transactions are rolled back, so
                    ' the record remains in production and a later run picks it up again.
                    BOUtil.EventMsg(String.Format("MigraSOSLigacoesCompletadasSemChamado: {0}", ex.ToString), EventLogEntryType.Error)
                    DBControl.FinalizaTransacao(trans, False)
                    DBControl.FinalizaTransacao(transDatawarehouse, False)
                End Try
            Next
        End Sub


#End Region
    End Class

End Namespace
