' Models a reception question (name, order, active flag and a per-motive display list) and decides
' which questions a call should show and which are mandatory. Loading, saving and removal are
' passed to DBQuestoesRecepcao, and the setters and Salva check field limits and required values
' first. CarregaArrayCustom builds the questionnaire: it loads the questions, then filters each
' one against its service links and fact links. The enums, Valor2Texto/Texto2Valor and the list
' loaders turn display flags into localized text for combo boxes and back.
Imports SAPHPBO
Imports SyleNia
Imports TeldeRex

Public Class BOQuestoesRecepcao

    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodQuestaoRecepcao As Integer?
    Protected Friend _Nome As String
    Protected Friend _Ordem As Integer?
    Protected Friend _Ativo As Boolean?
    ''' <summary>
    ''' Semicolon-separated list of eExibirNoChamadoMotivo digits, one slot per motive.
    ''' CarregaArrayCustom reads it by index, and the setter limits it to 8 characters.
    ''' </summary>
    Protected Friend _MotivosChExibir As String
    Protected Friend _Tstamp As Integer?

    Public SaveAs As Boolean = False

#Region "Enums"
    ''' <summary>
    ''' Display rule stored on the service and fact link rows. Indefinido on a matching link means
    ''' no rule, and CarregaArrayCustom then drops the question.
    ''' </summary>
    Public Enum eExibirNoChamado
        Indefinido = 0
        Sim = 1
        Obrigatorio = 2
    End Enum

    ''' <summary>
    ''' Per-motive flag held in each slot of MotivosChExibir. Nao still lets the question through,
    ''' and only Obrigatorio affects the result.
    ''' </summary>
    Public Enum eExibirNoChamadoMotivo
        Nao = 0
        Sim = 1
        Obrigatorio = 2
    End Enum
#End Region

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

    Public Property CodQuestaoRecepcao() As Integer?
        Get
            Return _CodQuestaoRecepcao
        End Get
        Set(value As Integer?)
            _CodQuestaoRecepcao = value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(value As String)
            ' A Nothing value fails here on .Length before the 255-character check.
            If value.Length > 255 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmQuestoesRecepcaoColNOME"), "255", value))
            End If
            _Nome = value
        End Set
    End Property

    Public Property Ordem() As Integer
        Get
            ' Reading Ordem before it is set (for example after ZeraObjeto) throws
            ' InvalidOperationException, because the Nullable has no value.
            Return _Ordem.Value
        End Get
        Set(value As Integer)
            If value < 0 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmQuestoesRecepcaoColORDEM"), "0", value))
            End If
            _Ordem = value
        End Set
    End Property

    Public Property MotivosChExibir() As String
        Get
            Return _MotivosChExibir
        End Get
        Set(value As String)
            If value.Length > 8 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmQuestoesRecepcaoColMOTIVO_CH_EXIBIR"), "8", value))
            End If
            _MotivosChExibir = value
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

    Public Property Ativo() As Boolean?
        Get
            Return _Ativo
        End Get
        Set(value As Boolean?)
            _Ativo = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Clears the data fields but keeps _CodQuestaoRecepcao and _DefaultDB. MotivosChExibir becomes
    ''' an empty string, so Salva rejects the object until it is filled again.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Nome = Nothing
        _Ordem = Nothing
        _MotivosChExibir = String.Empty
        _Tstamp = Nothing
        _Ativo = Nothing
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestoesRecepcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOQuestoesRecepcao()
        Return DBQuestoesRecepcao.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Builds the questionnaire for one motive, complaint and service. A question is kept only if
    ''' it passes both the service rule and the fact rule. It is marked mandatory if any of its
    ''' three sources says Obrigatorio.
    ''' </summary>
    Public Shared Function CarregaArrayCustom(ByVal Motivo As eExibirNoChamadoMotivo, ByVal Queixa As String, ByVal CodServico As Integer, ByVal isReadOnly As Boolean) As QuestionarioItem()
        Dim filtroQ As FiltroQuestoesRecepcao
        ' Read-only mode skips the Ativo filter, so inactive questions still appear when
        ' displaying existing data.
        If (isReadOnly) Then
            filtroQ = New FiltroQuestoesRecepcao() With {.MotivoChExibir = Motivo}
        Else
            filtroQ = New FiltroQuestoesRecepcao() With {.Ativo = True, .MotivoChExibir = Motivo}
        End If

        Dim questoes() As BOQuestoesRecepcao = CarregaArray(filtroQ)
        Dim bObrigatoria As Boolean = False

        Dim eMotivoChExibir As eExibirNoChamadoMotivo = eExibirNoChamadoMotivo.Nao
        Dim eExibir As eExibirNoChamado = eExibirNoChamado.Indefinido
        Dim eExibirFato As eExibirNoChamado = eExibirNoChamado.Indefinido
        ' The motive's numeric value is used as the index into each question's MotivosChExibir
        ' list.
        Dim nMotivoChExibir As Integer = Motivo

        Dim references() As BOQuestoesRecepcaoServicosApoio
        Dim referencesFatos() As BOQuestoesRecepcaoFatosCausadores
        Dim boFato As New BOFatoCausador
        Dim nFatoCausador As Integer? = Nothing
        ' An empty complaint or one CarregaAK1 cannot resolve leaves nFatoCausador Nothing, and
        ' the fact rule is skipped entirely.
        If (Not String.IsNullOrEmpty(Queixa)) Then
            If (boFato.CarregaAK1(Queixa)) Then
                nFatoCausador = boFato.CodFato.Value
            End If
        End If
        Dim QuestoesOK As New List(Of QuestionarioItem)
        For Each questao As BOQuestoesRecepcao In questoes
            ' Reset every flag per question so one question's result cannot carry over into the
            ' next.
            bObrigatoria = False
            eMotivoChExibir = eExibirNoChamadoMotivo.Nao
            eExibir = eExibirNoChamado.Indefinido
            eExibirFato = eExibirNoChamado.Indefinido

            ' Example: MotivosChExibir "1;0;2" with Motivo value 2 takes piece "2", which becomes
            ' Obrigatorio. A list with fewer slots than the index throws IndexOutOfRangeException.
            eMotivoChExibir = (CType(questao.MotivosChExibir.Split(";"c)(nMotivoChExibir), eExibirNoChamadoMotivo))

            references = BOQuestoesRecepcaoServicosApoio.CarregaArray(New FiltroQuestoesRecepcaoServicosApoio() With {.CodQuestaoRecepcao = questao.CodQuestaoRecepcao, .Exibir = Integer.MaxValue})

            ' A question with no service links is shown for every service. Once it has links, it
            ' needs a link for this CodServico with a non-Indefinido Exibir, or it is skipped.
            If (references.Length > 0) Then
                For Each reference As BOQuestoesRecepcaoServicosApoio In references
                    If (reference.CodServico = CodServico) Then
                        eExibir = reference.Exibir
                        Exit For
                    End If
                Next

                If (eExibir = eExibirNoChamado.Indefinido) Then
                    Continue For
                End If
            End If

            ' The fact rule works the same way as the service rule: no fact links means no
            ' restriction, and existing links must match the resolved fact with a non-Indefinido
            ' value.
            If (nFatoCausador.HasValue) Then
                referencesFatos = BOQuestoesRecepcaoFatosCausadores.CarregaArray(New FiltroQuestoesRecepcaoFatosCausadores() With {.CodQuestaoRecepcao = questao.CodQuestaoRecepcao, .Exibir = Integer.MaxValue})
                If (referencesFatos.Length > 0) Then
                    For Each referenceFato In referencesFatos
                        If (referenceFato.CodFato = nFatoCausador) Then
                            eExibirFato = referenceFato.Exibir
                            Exit For
                        End If
                    Next

                    If (eExibirFato = eExibirNoChamado.Indefinido) Then
                        Continue For
                    End If
                End If
            End If

            ' Example: service link Sim, fact link Obrigatorio and motive Sim gives a mandatory
            ' question.
            If (eMotivoChExibir = eExibirNoChamadoMotivo.Obrigatorio OrElse eExibir = eExibirNoChamado.Obrigatorio OrElse eExibirFato = eExibirNoChamado.Obrigatorio) Then
                bObrigatoria = True
            End If

            QuestoesOK.Add(New QuestionarioItem With {.questao = questao, .obrigatoria = bObrigatoria})
        Next
        Return QuestoesOK.ToArray
    End Function

    Public Function Carrega(ByVal CodQuestaoRecepcao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBQuestoesRecepcao.Carrega(Me, CodQuestaoRecepcao, Trans)
    End Function

    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBQuestoesRecepcao.CarregaAK1(Me, FiltroNome, Trans)
    End Function

    Public Shared Sub CarregaListaAK1ComOrdem(ByVal oList As Object, ByVal Filtro As FiltroQuestoesRecepcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBQuestoesRecepcao.CarregaListaAK1ExcecaoComOrdem(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroQuestoesRecepcao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBQuestoesRecepcao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaDT(ByVal Filtro As FiltroQuestoesRecepcao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
        Return DBQuestoesRecepcao.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' In Visual Basic, Nothing compares equal to String.Empty, so a name or motive list that
        ' was never set is also rejected.
        If (_Nome = String.Empty) Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmQuestoesRecepcaoColNOME")))
        End If
        If (_Ordem Is Nothing) Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmQuestoesRecepcaoColORDEM")))
        End If
        If (_MotivosChExibir = String.Empty) Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmQuestoesRecepcaoColMOTIVOS_CH_EXIBIR")))
        End If

        DBQuestoesRecepcao.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both the key and Tstamp must be present before the removal is passed to the data layer.
        If (_CodQuestaoRecepcao Is Nothing) Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabQUESTOESRECEPCAOSingular").ToLower))
        End If
        If (_Tstamp Is Nothing) Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabQUESTOESRECEPCAOSingular").ToLower))
        End If

        DBQuestoesRecepcao.Remove(Me, Trans)
    End Sub

#End Region

#Region "Combos"
    ''' <summary>
    ''' The item's text is the localized label, and its value is the enum's number as a string (for
    ''' example "2" for Obrigatorio).
    ''' </summary>
    Private Shared Function CriaListItem(ByVal tipo As eExibirNoChamado) As SyleNia.ListItem
        Return New SyleNia.ListItem(Valor2Texto(tipo), CStr(tipo))
    End Function

    Private Shared Function CriaListItem(ByVal tipo As eExibirNoChamadoMotivo) As SyleNia.ListItem
        Return New SyleNia.ListItem(Valor2Texto(tipo), CStr(tipo))
    End Function

    ''' <summary>
    ''' Late-bound: oList must expose Items with Clear and Add. Entries follow the enum's declared
    ''' order.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()
        For Each eExibirChamado As eExibirNoChamado In [Enum].GetValues(GetType(eExibirNoChamado))
            oList.Items.Add(BOQuestoesRecepcao.CriaListItem(eExibirChamado))
        Next eExibirChamado
    End Sub

    Public Shared Sub CarregaListaMotivo(ByRef oList As Object)
        oList.Items.Clear()
        For Each eExibirChamadoMotivo As eExibirNoChamadoMotivo In [Enum].GetValues(GetType(eExibirNoChamadoMotivo))
            oList.Items.Add(BOQuestoesRecepcao.CriaListItem(eExibirChamadoMotivo))
        Next eExibirChamadoMotivo
    End Sub

    Public Shared Function Valor2Texto(ByVal Cod As Integer) As String
        Return DBQuestoesRecepcao.Valor2Texto(Cod)
    End Function

    ''' <summary>
    ''' Indefinido maps to a single space, which Texto2Valor recognises to restore the value.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eExibirNoChamado) As String
        Select Case Valor
            Case eExibirNoChamado.Indefinido
                Return " "
            Case eExibirNoChamado.Sim
                Return ML.Valor("ExibirNoCChamadoSim")
            Case eExibirNoChamado.Obrigatorio
                Return ML.Valor("ExibirNoCChamadoObrigatorio")
            Case Else
                Return String.Empty
        End Select
    End Function

    Public Shared Function Valor2Texto(ByVal Valor As eExibirNoChamadoMotivo) As String
        Select Case Valor
            Case eExibirNoChamadoMotivo.Nao
                Return ML.Valor("ExibirNoCChamadoNao")
            Case eExibirNoChamadoMotivo.Sim
                Return ML.Valor("ExibirNoCChamadoSim")
            Case eExibirNoChamadoMotivo.Obrigatorio
                Return ML.Valor("ExibirNoCChamadoObrigatorio")
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Text matching none of the cases falls through and returns the enum default 0, which is
    ''' Indefinido.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As eExibirNoChamado
        Select Case Valor
            Case " "
                Return eExibirNoChamado.Indefinido
            Case ML.Valor("ExibirNoCChamadoSim")
                Return eExibirNoChamado.Sim
            Case ML.Valor("ExibirNoCChamadoObrigatorio")
                Return eExibirNoChamado.Obrigatorio
        End Select
    End Function

    ''' <summary>
    ''' As with Texto2Valor, text that matches no case returns 0, which here is Nao.
    ''' </summary>
    Public Shared Function Texto2ValorMotivo(ByVal Valor As String) As eExibirNoChamadoMotivo
        Select Case Valor
            Case ML.Valor("ExibirNoCChamadoNao")
                Return eExibirNoChamadoMotivo.Nao
            Case ML.Valor("ExibirNoCChamadoSim")
                Return eExibirNoChamadoMotivo.Sim
            Case ML.Valor("ExibirNoCChamadoObrigatorio")
                Return eExibirNoChamadoMotivo.Obrigatorio
        End Select
    End Function
#End Region

    ''' <summary>
    ''' One questionnaire entry: the question plus whether CarregaArrayCustom found it mandatory.
    ''' </summary>
    Public Structure QuestionarioItem
        Dim questao As BOQuestoesRecepcao
        Dim obrigatoria As Boolean
    End Structure

End Class
