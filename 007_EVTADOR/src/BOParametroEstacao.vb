' Represents one per-station parameter row and mediates between screens and DBParametroEstacao,
' which does all the loading, saving and removing. Each instance keeps one row's columns in
' nullable fields. Setters enforce column lengths, and Salva enforces required fields and, when
' Unico is set, that no other row of the same parameter type holds the same value. A row whose
' Estacao is blank acts as the global default. The shared helpers lay station rows over those
' defaults, giving either every parameter for one station or one parameter across every station.
' RemoveEstacao deletes a station's rows inside a single transaction.
Imports TeldeRex

Public Class BOParametroEstacao

    ''' <summary>
    ''' Only CurrentDB reads or writes this field in the code shown. The shared loaders take their
    ''' own UseDB argument, and the instance methods pass no database, so changing it has no effect
    ''' on them here.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Protected Friend _CodPe As Nullable(Of Integer)
    Protected Friend _Descricao As String
    ''' <summary>
    ''' Starts as String.Empty rather than Nothing, because a blank Estacao marks the global default
    ''' row for ToString, ToStringEstacao and the merge helpers. The other string fields start as
    ''' Nothing until they are set or ZeraObjeto runs.
    ''' </summary>
    Protected Friend _Estacao As String = String.Empty
    Protected Friend _Nome As String
    Protected Friend _TipoParametro As Nullable(Of Integer)
    Protected Friend _TipoValor As Nullable(Of Integer)
    Protected Friend _Unico As Nullable(Of Boolean)
    Protected Friend _ValorBit As Nullable(Of Boolean)
    Protected Friend _ValorDate As Nullable(Of Date)
    Protected Friend _ValorInt As Nullable(Of Integer)
    Protected Friend _ValorString As String
    Protected Friend _Tstamp As Nullable(Of Integer)

    ''' <summary>
    ''' The values skip 8 and 9.
    ''' </summary>
    Public Enum eParametrosEstacao
        ''' <summary>
        ''' Extensão do usuário
        ''' </summary>
        Extension = 1
        ''' <summary>
        ''' Numero do agent
        ''' </summary>
        Agent = 2
        ''' <summary>
        ''' regra abre chamado com a extensão
        ''' </summary>
        AbreChRamalInterno = 3
        ''' <summary>
        ''' quando o ramal chama para o ROP, não abre chamado
        ''' </summary>
        LigacaoROPNaoAbreCh = 4
        ''' <summary>
        ''' regra abre chamado com o True Tracker
        ''' </summary>
        AbreChComTrueTracker = 5
        ''' <summary>
        ''' regras abre chamado com a ligação de saída da central
        ''' </summary>
        AbreChLigacaoSaida = 6
        ''' <summary>
        ''' Gera as ligações para o SoftPhone
        ''' </summary>
        SoftPhone = 7
        ''' <summary>
        ''' Usuário para login do proxy
        ''' </summary>
        ProxyUsuario = 10
        ''' <summary>
        ''' Senha para login do proxy
        ''' </summary>
        ProxySenha = 11
        ''' <summary>
        ''' IP ou url do proxy
        ''' </summary>
        ProxyServidor = 12
        ''' <summary>
        ''' Domíno utilizado no proxy
        ''' </summary>
        ProxyDominio = 13
        AlertaAtrelamento = 14
    End Enum


#Region " Propriedades"

    ''' <summary>
    ''' Property para definir qual base default será utilizada neste BO
    ''' </summary>
    ''' <remarks>Implementada apenas para possibilitar rodar o BO no banco de treinamento para validação</remarks>
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property


    Public Property CodPe() As Nullable(Of Integer)
        Get
            Return _CodPe
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodPe = Value
        End Set
    End Property

    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal Value As String)
            ' Reading .Length on Nothing throws NullReferenceException, so assigning Nothing fails
            ' here instead of clearing the field. A 500-character value is accepted and 501 is
            ' rejected, with the message built from the column label, the limit and the rejected
            ' text.
            If (Value.Length > 500) Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosEstacoesColDESCRICAO"), "500", Value))
            End If
            _Descricao = Value
        End Set
    End Property

    Public Property Estacao() As String
        Get
            Return _Estacao
        End Get
        Set(ByVal Value As String)
            ' Same rule as Descricao, with a 50-character limit. Because the getter returns
            ' whatever was stored, an empty string here keeps the row as the global default.
            If (Value.Length > 50) Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosEstacoesColESTACAO"), "50", Value))
            End If
            _Estacao = Value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' Same length rule with a 50-character limit. Salva additionally requires the value to
            ' be non-empty.
            If (Value.Length > 50) Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosEstacoesColNOME"), "50", Value))
            End If
            _Nome = Value
        End Set
    End Property

    Public Property TipoParametro() As Nullable(Of Integer)
        Get
            Return _TipoParametro
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _TipoParametro = Value
        End Set
    End Property

    Public Property TipoValor() As Nullable(Of Integer)
        Get
            Return _TipoValor
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _TipoValor = Value
        End Set
    End Property

    Public Property Unico() As Nullable(Of Boolean)
        Get
            Return _Unico
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _Unico = Value
        End Set
    End Property

    Public Property ValorBit() As Nullable(Of Boolean)
        Get
            Return _ValorBit
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _ValorBit = Value
        End Set
    End Property

    Public Property ValorDate() As Nullable(Of Date)
        Get
            Return _ValorDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _ValorDate = Value
        End Set
    End Property

    Public Property ValorInt() As Nullable(Of Integer)
        Get
            Return _ValorInt
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _ValorInt = Value
        End Set
    End Property

    Public Property ValorString() As String
        Get
            Return _ValorString
        End Get
        Set(ByVal Value As String)
            ' Same length rule with a 1000-character limit. This is the column TextoValor shows
            ' for Texto parameters and for unknown value types.
            If (Value.Length > 1000) Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmParametrosEstacoesColVALOR_STRING"), "1000", Value))
            End If
            _ValorString = Value
        End Set
    End Property

    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _Tstamp = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns every data field to its unset state but leaves _DefaultDB alone. The strings become
    ''' String.Empty, so later Length checks and comparisons do not meet Nothing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodPe = Nothing
        _Descricao = String.Empty
        _Estacao = String.Empty
        _Nome = String.Empty
        _TipoParametro = Nothing
        _TipoValor = Nothing
        _Unico = Nothing
        _ValorBit = Nothing
        _ValorDate = Nothing
        _ValorInt = Nothing
        _ValorString = String.Empty
        _Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Fills this instance from the row whose key is CodPe and returns the data layer's Boolean
    ''' result. Trans is passed through unchanged and defaults to Nothing.
    ''' </summary>
    Public Function Carrega(ByVal CodPe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBParametroEstacao.Carrega(Me, CodPe, Trans)
    End Function

    ''' <summary>
    ''' Loads this instance by parameter type plus a station filter rather than by key, so it can be
    ''' used before the CodPe is known.
    ''' </summary>
    Public Function CarregaAK1(ByVal TipoParametro As Nullable(Of Integer), ByVal FiltroEstacao As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBParametroEstacao.CarregaAK1(Me, TipoParametro, FiltroEstacao, Trans)
    End Function
    ''' <summary>
    ''' oList is late-bound and only needs an Items collection with Clear and Add. It is cleared
    ''' first, then refilled with one entry per station name. A blank name (the global defaults)
    ''' gets the localized label as its text but keeps the blank as its value, so selecting it still
    ''' filters on an empty station.
    ''' </summary>
    Public Shared Sub CarregaListaEstacoes(ByVal oList As Object, ByVal Filtro As FiltroParametroEstacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim laParametros() As String
        laParametros = DBParametroEstacao.CarregaArrayEstacoes(Filtro, Nothing, nMaxReg, Trans, UseDB)
        oList.Items.Clear()
        For Each vParm As String In laParametros
            If String.IsNullOrWhiteSpace(vParm) Then
                oList.Items.Add(New SyleNia.ListItem(ML.Valor("wPadroesGLobais"), vParm))
            Else
                oList.Items.Add(New SyleNia.ListItem(vParm, vParm))
            End If
        Next
    End Sub


    ''' <summary>
    ''' The same as CarregaListaAK1Excecao with no exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroParametroEstacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBParametroEstacao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroParametroEstacao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBParametroEstacao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub

    ''' <summary>
    ''' Retorna um array com cada parâmetro distinto do banco de dados, com o valor definido para a estação determinada ou o valor padrão caso tal valor não tenha sido definido para uma estação específica.
    ''' A ordem dos itens no array não é garantida.
    ''' </summary>
    ''' <param name="Estacao">Nome da estação que será utilizado</param>
    ''' <param name="Trans">Transação que será utilizada para carregar os dados</param>
    ''' <param name="UseDB">Base de dados que será utilizada</param>
    ''' <returns>Array resultante da busca</returns>
    Public Shared Function CarregaArrayValoresEstacao(ByVal Estacao As String,
                                                      Optional ByVal Trans As Object = Nothing,
                                                      Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOParametroEstacao()
        Try
            ' The defaults are loaded first, and their order fixes the result's order and length.
            ' For example, with defaults for types {1,2,3} and a station row only for type 2, the
            ' result is [default 1, station 2, default 3]. A type the station defines but that has
            ' no default never appears.
            Dim lValoresPadrao() = CarregaArray(New FiltroParametroEstacao() With {.Estacao = String.Empty}, 0, Trans, UseDB)
            If Not String.IsNullOrWhiteSpace(Estacao) Then
                Dim lValoresEstacao = New List(Of BOParametroEstacao)
                lValoresEstacao.AddRange(CarregaArray(New FiltroParametroEstacao() With {.Estacao = Estacao}, 0, Trans, UseDB))
                For i = 0 To lValoresPadrao.Length - 1
                    ' A station row whose TipoParametro is Nothing makes .Value throw, which ends
                    ' in the Catch below. The query is deferred, so Count and First each enumerate
                    ' the list again.
                    Dim lParm = (From x In lValoresEstacao Where x.TipoParametro.Value = lValoresPadrao(i).TipoParametro.Value)
                    ' The override is used only when exactly one station row matches. With zero or
                    ' duplicate rows for a type, the default stays in place.
                    If lParm.Count = 1 Then lValoresPadrao(i) = lParm.First
                Next
            End If
            Return lValoresPadrao
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Erro na carga do array de parâmetros da estação: {0}", ex.Message), ex)
        End Try
    End Function

    ''' <summary>
    ''' Retorna um array com cada estação na mesma ordem da coleção de estações do sistema, contendo o valor desta estação para o parâmetro em questão.
    ''' </summary>
    ''' <param name="TipoParametro">Parâmetro que será utilizado na carga</param>
    ''' <param name="Trans">Transação que será utilizada para a carga dos dados</param>
    ''' <param name="UseDB">Base de dados que será utilizada</param>
    ''' <returns>Array com todas as estações na ordem da coleção de estações contendo o respectivo parâmetro</returns>
    Public Shared Function CarregaArrayValoresParametro(ByVal TipoParametro As Integer, _
                                                        Optional ByVal Trans As Object = Nothing, _
                                                        Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOParametroEstacao()
        Try
            Dim lValoresParametro = New List(Of BOParametroEstacao)
            ' This loads every row of the type, both the default and the station overrides, and
            ' filtering happens in memory.
            lValoresParametro.AddRange(CarregaArray(New FiltroParametroEstacao() With {.TipoParametro = TipoParametro}, 0, Trans, UseDB))
            Dim lEstacoes = DBParametroEstacao.CarregaArrayEstacoes(Nothing, Nothing, 0, Trans, UseDB)
            ' Sized to the station count; with no stations the upper bound is -1, which gives an
            ' empty array. The array keeps the station order the data layer returns.
            Dim laRetorno(lEstacoes.Length - 1) As BOParametroEstacao
            For i = 0 To lEstacoes.Length - 1
                Dim lParm = (From x In lValoresParametro Where x.Estacao = lEstacoes(i))
                ' Exactly one row for the station means it is used as is; none or duplicates fall
                ' back to a copy of the default.
                If lParm.Count = 1 Then
                    laRetorno(i) = lParm.First
                Else
                    ' First throws when the type has no blank-station row, and the Catch wraps
                    ' that. MemberwiseClone is a shallow copy, but every field is a value type or
                    ' string, so the changes below do not touch the default object.
                    laRetorno(i) = lValoresParametro.Where(Function(x) x.Estacao = String.Empty).First.MemberwiseClone
                    laRetorno(i).Estacao = lEstacoes(i)
                    ' Clearing CodPe marks the copy as inherited, which ToStringEstacao tests to
                    ' show "(Padrão)" or "<Indefinido>". Salva on such a copy goes to the data
                    ' layer with no key.
                    laRetorno(i).CodPe = Nothing
                End If
            Next
            Return laRetorno
        Catch ex As Exception
            Throw New ApplicationException(String.Format("Erro na carga do array de valores do parâmetro: {0}", ex.Message), ex)
        End Try
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroParametroEstacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOParametroEstacao()
        Return DBParametroEstacao.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function CarregaLista(ByVal Filtro As FiltroParametroEstacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As List(Of BOParametroEstacao)
        Return DBParametroEstacao.CarregaArray(Filtro, nMaxReg, Trans, UseDB).ToList
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' In VB a String = comparison treats Nothing as equal to String.Empty, so an unset name
        ' fails here as well as a blank one. The checks run in a fixed order and report only the
        ' first missing field.
        If (_Nome = String.Empty) Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosEstacoesColNOME")))
        End If
        If Not _TipoParametro.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosEstacoesColTIPO_PARAMETRO")))
        End If
        If Not _TipoValor.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosEstacoesColTIPO_VALOR")))
        End If
        If Not _Unico.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosEstacoesColUNICO")))
        End If
        ' Unico already has a value at this point, so this compares its value directly. The
        ' uniqueness test runs before anything is written.
        If _Unico = True Then
            TestaValorUnico(Trans)
        End If
        DBParametroEstacao.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Looks for another row of the same TipoParametro holding the same value for the current
    ''' TipoValor, and throws naming that row's station. For example, with ValorInt 5 and CodPe 10,
    ''' a match with CodPe 12 at station "X" throws, while a match with CodPe 10 passes. A new row,
    ''' with no CodPe, conflicts with any match. An empty value skips the check, and so does a
    ''' TipoValor outside the four cases.
    ''' </summary>
    Private Sub TestaValorUnico(Optional ByVal Trans As Object = Nothing)
        If Not TipoValor.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmParametrosEstacoesColTIPO_VALOR")))
        End If
        Select Case CType(_TipoValor.Value, eTiposValorParametro)
            Case eTiposValorParametro.Bit
                If ValorBit.HasValue Then
                    ' No UseDB is passed, so the lookup uses the default eDatabases.Producao
                    ' whatever CurrentDB says. Only the first returned row is compared with this
                    ' one.
                    Dim LaParm() = CarregaArray(New FiltroParametroEstacao() With {.ValorBit = ValorBit, .TipoParametro = TipoParametro.Value}, 0, Trans)
                    If LaParm.Length > 0 Then
                        ' The empty Then branch means the match is this same record, so there is
                        ' no conflict.
                        If CodPe.HasValue AndAlso CodPe.Value = LaParm(0).CodPe.Value Then
                        Else
                            Throw New ApplicationException(String.Format("Este valor de parâmetro já está cadastrado para a estação '{0}' ", LaParm(0).Estacao))
                        End If
                    End If
                End If
            Case eTiposValorParametro.Data
                If ValorDate.HasValue Then
                    Dim LaParm() = CarregaArray(New FiltroParametroEstacao() With {.ValorDate = ValorDate, .TipoParametro = TipoParametro.Value}, 0, Trans)
                    If LaParm.Length > 0 Then
                        If CodPe.HasValue AndAlso CodPe.Value = LaParm(0).CodPe.Value Then
                        Else
                            Throw New ApplicationException(String.Format("Este valor de parâmetro já está cadastrado para a estação '{0}' ", LaParm(0).Estacao))
                        End If
                    End If
                End If
            Case eTiposValorParametro.Inteiro
                If ValorInt.HasValue Then
                    Dim LaParm() = CarregaArray(New FiltroParametroEstacao() With {.ValorInt = ValorInt, .TipoParametro = TipoParametro.Value}, 0, Trans)
                    If LaParm.Length > 0 Then
                        If CodPe.HasValue AndAlso CodPe.Value = LaParm(0).CodPe.Value Then
                        Else
                            Throw New ApplicationException(String.Format("Este valor de parâmetro já está cadastrado para a estação '{0}' ", LaParm(0).Estacao))
                        End If
                    End If
                End If
            Case eTiposValorParametro.Texto
                If Not String.IsNullOrWhiteSpace(ValorString) Then
                    Dim LaParm() = CarregaArray(New FiltroParametroEstacao() With {.ValorString = ValorString, .TipoParametro = TipoParametro.Value}, 0, Trans)
                    If LaParm.Length > 0 Then
                        If CodPe.HasValue AndAlso CodPe.Value = LaParm(0).CodPe.Value Then
                        Else
                            Throw New ApplicationException(String.Format("Este valor de parâmetro já está cadastrado para a estação '{0}' ", LaParm(0).Estacao))
                        End If
                    End If
                End If
        End Select
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Only a row that has a key, either loaded or saved, can be removed. An unsaved instance
        ' gets the localized "not saved yet" message.
        If Not _CodPe.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabPARAMETROS_ESTACOESSingular").ToLower))
        End If
        DBParametroEstacao.Remove(Me, Trans)
    End Sub

    Public Overrides Function ToString() As String
        ' Produces "Nome<Tab>value". A Nothing name gives an empty builder, so the text starts
        ' with the tab.
        Dim sb As New System.Text.StringBuilder(Me.Nome)
        sb.Append(ControlChars.Tab)
        ' A default row shows "<Indefinido>" when Unico is set. Otherwise its value carries the
        ' "(Padrão)" suffix, e.g. Nome "Proxy" with text "abc" gives "Proxy\tabc (Padrão)".
        ' Station rows show the bare value.
        If String.IsNullOrWhiteSpace(Me.Estacao) Then
            If Me.Unico.HasValue AndAlso Me.Unico Then
                sb.Append("<Indefinido>")
            Else
                sb.AppendFormat("{0} (Padrão)", TextoValor)
            End If
        Else
            sb.Append(TextoValor)
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Retorna o nome da estação e o separador '\t' concatenado ao valor deste parâmetro
    ''' </summary>
    ''' <returns>Nome da Estação\tValor</returns>
    ''' <remarks>Auxília nas telas de configuração</remarks>
    Public Function ToStringEstacao() As String
        ' The label column comes from Estacao, but the suffix decision comes from CodPe. That way
        ' the keyless copies built by CarregaArrayValoresParametro read as inherited even though
        ' their Estacao is filled in.
        Dim sb As New System.Text.StringBuilder()
        If String.IsNullOrWhiteSpace(Me.Estacao) Then
            sb.Append(ML.Valor("wPadroesGLobais"))
        Else
            sb.Append(Me.Estacao)
        End If
        sb.Append(ControlChars.Tab)
        If Me.CodPe.HasValue Then
            sb.Append(TextoValor)
        Else
            If Me.Unico.HasValue AndAlso Me.Unico Then
                sb.Append("<Indefinido>")
            Else
                sb.AppendFormat("{0} (Padrão)", TextoValor)
            End If
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Bit gives "True"/"False", Data gives the current culture's short date and short time joined
    ''' by a space, and Inteiro gives the number. A missing value among those three gives
    ''' "&lt;indefinido&gt;". Texto and unknown types return ValorString as stored, which may be
    ''' Nothing or empty, and a null TipoValor yields an empty string.
    ''' </summary>
    Protected Function TextoValor() As String
        If Me.TipoValor.HasValue Then
            Select Case CType(Me.TipoValor.Value, eTiposValorParametro)
                Case eTiposValorParametro.Bit
                    If Me.ValorBit.HasValue Then
                        Return Me.ValorBit.Value.ToString
                    Else
                        Return "<indefinido>"
                    End If
                Case eTiposValorParametro.Data
                    If Me.ValorDate.HasValue Then
                        Return String.Format("{0} {1}", Me.ValorDate.Value.ToShortDateString, Me.ValorDate.Value.ToShortTimeString)
                    Else
                        Return "<indefinido>"
                    End If
                Case eTiposValorParametro.Inteiro
                    If Me.ValorInt.HasValue Then
                        Return Me.ValorInt.Value.ToString
                    Else
                        Return "<indefinido>"
                    End If
                Case eTiposValorParametro.Texto
                    Return Me.ValorString
                Case Else 'texto
                    Return Me.ValorString
            End Select
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Remove todos os parâmetros de uma estação
    ''' </summary>
    ''' <param name="NomeEstacao">Estação a ser removida</param>
    Public Shared Sub RemoveEstacao(NomeEstacao As String)
        ' The exception is kept and thrown after End Try so that the rollback always completes
        ' before the caller sees the error.
        Dim oExp As ApplicationException = Nothing
        Dim Trans As Object = Nothing
        Try
            ' The transaction is always opened on eDatabases.Producao.
            Trans = DBControl.CriaTransacao(eDatabases.Producao)
            ' The rows are read without Trans, and only the removals use it. A blank NomeEstacao
            ' builds the same filter that CarregaArrayValoresEstacao uses for the global defaults.
            Dim lParms() = CarregaArray(New FiltroParametroEstacao() With {.Estacao = NomeEstacao})
            For Each oParm In lParms
                oParm.Remove(Trans)
            Next
            ' The commit happens only after every row's Remove has succeeded. Any failure,
            ' including a missing CodPe, rolls back all removals.
            DBControl.FinalizaTransacao(Trans, True)
        Catch ex As Exception
            oExp = New ApplicationException(String.Format("Não foi possível remover os parâmetros da estação {0}: {1}", NomeEstacao, ex.Message), ex)
            DBControl.FinalizaTransacao(Trans, False)
        End Try
        If oExp IsNot Nothing Then
            Throw oExp
        End If
    End Sub

End Class
