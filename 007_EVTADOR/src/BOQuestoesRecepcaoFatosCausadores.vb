' Models a link between a reception question and a causing fact, carrying an Exibir rule (0, 1 or
' 2) that CarregaArrayCustom reads. The QuestaoRecepcao and FatoCausador properties load the
' referenced objects on demand and cache them, reloading when the stored code changes.
' AtualizaQuestoesRecepcaoFatosCausadores replaces all links of one question inside a single
' transaction, deleting them and then saving one row per submitted fact. Single-row loads, saves
' and removals go through DBQuestoesRecepcaoFatosCausadores after required-field checks.
Imports SAPHPBO
Imports TeldeRex

Public Class BOQuestoesRecepcaoFatosCausadores

    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodQuestaoRecepcaoFatosCausadores As Integer?
    Protected Friend _CodQuestaoRecepcao As Integer?
    ''' <summary>
    ''' Cached copy of the linked question, kept in step with _CodQuestaoRecepcao by the
    ''' QuestaoRecepcao getter.
    ''' </summary>
    Protected Friend _refCodQuestaoRecepcao As BOQuestoesRecepcao
    Protected Friend _CodFato As Integer?
    Protected Friend _refCodFato As BOFatoCausador
    Protected Friend _Exibir As Integer?
    Protected Friend _Tstamp As Integer?

    Public SaveAs As Boolean = False


#Region "Properties"
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property CodQuestaoRecepcaoFatosCausadores() As Integer?
        Get
            Return _CodQuestaoRecepcaoFatosCausadores
        End Get
        Set(value As Integer?)
            _CodQuestaoRecepcaoFatosCausadores = value
        End Set
    End Property

    Public Property CodQuestaoRecepcao() As Integer?
        Get
            Return _CodQuestaoRecepcao
        End Get
        Set(value As Integer?)
            _CodQuestaoRecepcao = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached question, rebuilding it when there is no cache, no code, a cached object
    ''' without a code, or a cached code differing from _CodQuestaoRecepcao.
    ''' </summary>
    Public ReadOnly Property QuestaoRecepcao() As BOQuestoesRecepcao
        Get
            Dim bCreateNewObj As Boolean = False

            If (_refCodQuestaoRecepcao Is Nothing) Then
                _refCodQuestaoRecepcao = New BOQuestoesRecepcao
                _refCodQuestaoRecepcao.CurrentDB = _DefaultDB
                bCreateNewObj = True
            End If
            If (bCreateNewObj = False And _CodQuestaoRecepcao Is Nothing) Then
                bCreateNewObj = True
            End If
            If (bCreateNewObj = False And _refCodQuestaoRecepcao.CodQuestaoRecepcao Is Nothing) Then
                bCreateNewObj = True
            End If
            If (bCreateNewObj = False) Then
                ' Example: cached question 5 while _CodQuestaoRecepcao is 7 forces a reload of
                ' question 7. Both values are known to be non-null by this point.
                If (_refCodQuestaoRecepcao.CodQuestaoRecepcao <> _CodQuestaoRecepcao) Then
                    bCreateNewObj = True
                End If
            End If

            If (bCreateNewObj) Then
                ' With no code, the result is a fresh empty question carrying the current
                ' database. Otherwise the existing instance is reloaded in place.
                If (CodQuestaoRecepcao Is Nothing) Then
                    _refCodQuestaoRecepcao = New BOQuestoesRecepcao
                    _refCodQuestaoRecepcao.CurrentDB = _DefaultDB
                Else
                    _refCodQuestaoRecepcao.CurrentDB = _DefaultDB
                    _refCodQuestaoRecepcao.Carrega(CodQuestaoRecepcao)
                End If
            End If

            Return _refCodQuestaoRecepcao
        End Get
    End Property

    Public Property CodFato() As Integer?
        Get
            Return _CodFato
        End Get
        Set(value As Integer?)
            _CodFato = value
        End Set
    End Property

    ''' <summary>
    ''' Same caching rule as QuestaoRecepcao, keyed on _CodFato.
    ''' </summary>
    Public ReadOnly Property FatoCausador() As BOFatoCausador
        Get
            Dim bCreateNewObj As Boolean = False

            If (_refCodFato Is Nothing) Then
                _refCodFato = New BOFatoCausador
                _refCodFato.CurrentDB = _DefaultDB
                bCreateNewObj = True
            End If
            If (bCreateNewObj = False And _CodFato Is Nothing) Then
                bCreateNewObj = True
            End If
            If (bCreateNewObj = False And _refCodFato.CodFato Is Nothing) Then
                bCreateNewObj = True
            End If
            If (bCreateNewObj = False) Then
                If (_refCodFato.CodFato <> _CodFato) Then
                    bCreateNewObj = True
                End If
            End If

            If (bCreateNewObj) Then
                If (CodFato Is Nothing) Then
                    _refCodFato = New BOFatoCausador
                    _refCodFato.CurrentDB = _DefaultDB
                Else
                    _refCodFato.CurrentDB = _DefaultDB
                    _refCodFato.Carrega(CodFato)
                End If
            End If

            Return _refCodFato
        End Get
    End Property

    Public Property Exibir() As Integer
        Get
            Return _Exibir.Value
        End Get
        Set(value As Integer)
            ' Only the three eExibirNoChamado values 0, 1 and 2 are accepted. For example, 3
            ' throws before the field changes.
            If (value <> BOQuestoesRecepcao.eExibirNoChamado.Indefinido AndAlso value <> BOQuestoesRecepcao.eExibirNoChamado.Sim AndAlso value <> BOQuestoesRecepcao.eExibirNoChamado.Obrigatorio) Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmRespostasRecepcaoColEXIBIR"), "2", value))
            End If
            _Exibir = value
        End Set
    End Property

    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(value As Integer?)
            _Tstamp = value
        End Set
    End Property
#End Region


#Region "Methods"
    ''' <summary>
    ''' Also drops both cached reference objects, so the lazy getters rebuild them from the new
    ''' codes.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodQuestaoRecepcao = Nothing
        _refCodQuestaoRecepcao = Nothing
        _CodFato = Nothing
        _refCodFato = Nothing
        _Exibir = Nothing
        _Tstamp = Nothing
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestoesRecepcaoFatosCausadores, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOQuestoesRecepcaoFatosCausadores()
        Return DBQuestoesRecepcaoFatosCausadores.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Function Carrega(ByVal CodQuestaoRecepcaoFatosCausadores As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBQuestoesRecepcaoFatosCausadores.Carrega(Me, CodQuestaoRecepcaoFatosCausadores, Trans)
    End Function

    Public Function CarregaAK1(ByVal CodQuestaoRecepcao As Integer, ByVal CodFato As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBQuestoesRecepcaoFatosCausadores.CarregaAK1(Me, CodQuestaoRecepcao, CodFato, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroQuestoesRecepcaoFatosCausadores, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBQuestoesRecepcaoFatosCausadores.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestoesRecepcaoFatosCausadores, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBQuestoesRecepcaoFatosCausadores.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaDT(ByVal Filtro As FiltroQuestoesRecepcaoFatosCausadores, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
        Return DBQuestoesRecepcaoFatosCausadores.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Deletes every link row of one question through a filter on CodQuestaoRecepcao, not a single
    ''' row.
    ''' </summary>
    Public Shared Sub RemoveQuestao(ByVal CodQuestao As Integer, Optional ByVal Trans As Object = Nothing)
        DBQuestoesRecepcaoFatosCausadores.Remove(New FiltroQuestoesRecepcaoFatosCausadores With {.CodQuestaoRecepcao = CodQuestao}, Trans)
    End Sub

    ''' <summary>
    ''' Each key in Valores is a fact code and its value is the Exibir rule. For example, {"12" →
    ''' "2"} saves one link to fact 12 marked Obrigatorio.
    ''' </summary>
    Public Shared Sub AtualizaQuestoesRecepcaoFatosCausadores(ByVal CodQuestao As Integer, ByVal Valores As System.Collections.Specialized.NameValueCollection)
        Dim Trans As Object = Nothing
        Try
            ' The transaction is always opened on Producao, whatever CurrentDB holds.
            Trans = DBControl.CriaTransacao(eDatabases.Producao)

            ' Old links are removed first in the same transaction, so facts missing from Valores
            ' end up unlinked.
            RemoveQuestao(CodQuestao, Trans)

            For Each Chave As String In Valores.AllKeys
                Dim novo As New BOQuestoesRecepcaoFatosCausadores
                novo.CodQuestaoRecepcao = CodQuestao
                ' A non-numeric key or value, or an Exibir outside 0–2, throws here and triggers
                ' the rollback below.
                novo.CodFato = CInt(Chave)
                novo.Exibir = CInt(Valores(Chave))
                novo.Salva(Trans)
            Next Chave

            DBControl.FinalizaTransacao(Trans, True)
        Catch ex As Exception
            ' Rolls back the delete and any rows already saved, then rethrows the original
            ' exception.
            DBControl.FinalizaTransacao(Trans, False)
            Throw
        End Try
    End Sub

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' All three fields are required. Exibir is the only one with a range, which its setter has
        ' already enforced.
        If (_CodQuestaoRecepcao Is Nothing) Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRespostasRecepcaoColCOD_QUESTAO_RECEPCAO")))
        End If
        If (_CodFato Is Nothing) Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRespostasRecepcaoColCOD_FATO")))
        End If
        If (_Exibir Is Nothing) Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmRespostasRecepcaoColEXIBIR")))
        End If

        DBQuestoesRecepcaoFatosCausadores.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both the row key and Tstamp must be present before the removal reaches the data layer.
        If (_CodQuestaoRecepcaoFatosCausadores Is Nothing) Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabQUESTOESRECEPCAOSingular").ToLower))
        End If
        If (_Tstamp Is Nothing) Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabQUESTOESRECEPCAOSingular").ToLower))
        End If

        DBQuestoesRecepcaoFatosCausadores.Remove(Me, Trans)
    End Sub
#End Region
End Class
