' Holds one CATEGORIAS_ATENCAO row (active flag, key, name, suffix, order and Tstamp) and forwards
' loading, listing, saving and removal to DBCategoriaAtencao after checking fields locally. The
' Nome and Sufixo setters enforce column lengths as values arrive, while Salva and Remove check
' the nullable fields only when writing. TextoLabel and PreparaLabel turn a category into a
' coloured label with a tooltip, using the shared colours so every prepared label looks alike.
Imports TeldeRex
Imports SyleNia

''' <summary>
''' Classe do Objeto de Negócio ( BO ) do Tabela CATEGORIAS_ATENCAO
''' </summary>
''' <remarks>Os parametros [campoTela] = Campo equivalente na Tela devem ser alterados ao alterar os nomes dos campos na tela, eles são utilizados nas mensagens de erro apresentadas nas validações (Salva)</remarks>
Public Class BOCategoriaAtencao
    ''' <summary>
    ''' CurrentDB reads and writes this field, which starts at Producao; CarregaArray ignores it and
    ''' takes its own UseDB argument.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    ' Propriedades relacionadas a Interface
    Public Shared Property BackColor As System.Drawing.Color = System.Drawing.Color.Blue
    ''' <summary>
    ''' BackColor and ForeColor are shared by all instances, so changing either recolours every
    ''' label prepared afterwards.
    ''' </summary>
    Public Shared Property ForeColor As System.Drawing.Color = System.Drawing.Color.White
    Public Shared Property TamanhoMinimoColuna As Integer = 50

    Protected Friend _Ativo As Nullable(Of Boolean)
    Public Property Ativo As Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(value As Nullable(Of Boolean))
            _Ativo = value
        End Set
    End Property

    Protected Friend _CodCA As Nullable(Of Int32)
    Public Property CodCA As Nullable(Of Int32)
        Get
            Return _CodCA
        End Get
        Set(value As Nullable(Of Int32))
            _CodCA = value
        End Set
    End Property

    Protected Friend _Nome As String = ""
    Public Property Nome As String
        Get
            ' The getter upper-cases on every read, so "uti" is returned as "UTI" while the stored
            ' value keeps its original case.
            Return _Nome.ToUpper
        End Get
        Set(value As String)
            ' A 21-character name throws before assignment, so the field keeps its previous value.
            If value.Length > 20 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmCategoriaAtencaoColNOME"), "20", value))
            End If
            _Nome = value
        End Set
    End Property

    Protected Friend _Sufixo As String = ""
    Public Property Sufixo As String
        Get
            Return _Sufixo
        End Get
        Set(value As String)
            If value.Length > 1000 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmCategoriaAtencaoColSUFIXO"), "1000", value))
            End If
            _Sufixo = value
        End Set
    End Property

    Protected Friend _Ordem As Nullable(Of Int32)
    Public Property Ordem As Nullable(Of Int32)
        Get
            Return _Ordem
        End Get
        Set(value As Nullable(Of Int32))
            _Ordem = value
        End Set
    End Property

    Protected Friend _Tstamp As Nullable(Of Int32)
    Public Property Tstamp As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get
        Set(value As Nullable(Of Int32))
            _Tstamp = value
        End Set
    End Property

    ''' <summary>
    ''' One ToolTip is shared by all instances, so PreparaLabel registers every label on the same
    ''' component.
    ''' </summary>
    Private Shared ToolTipCategoriaAtencao As New System.Windows.Forms.ToolTip

    ''' <summary>
    ''' Strings are reset to empty rather than Nothing, matching their initial values.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodCA = Nothing
        _Nome = String.Empty
        _Sufixo = String.Empty
        _Ordem = Nothing
        _Tstamp = Nothing
    End Sub

    Public Function Carrega(ByVal CodCA As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBCategoriaAtencao.Carrega(Me, CodCA, Trans)
    End Function

    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBCategoriaAtencao.CarregaAK1(Me, FiltroNome, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroCategoriaAtencao, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        ' Same as CarregaListaAK1Excecao with no exception list.
        DBCategoriaAtencao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroCategoriaAtencao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBCategoriaAtencao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' UseDB is passed straight through and defaults to Producao whatever CurrentDB holds on any
    ''' instance.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroCategoriaAtencao, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOCategoriaAtencao()
        Return DBCategoriaAtencao.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Checks run in the order Nome, Ordem, Ativo, so the first missing one decides the message;
    ''' CodCA and Tstamp are not required here.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCategoriaAtencaoColNOME")))
        End If

        If _Ordem Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCategoriaAtencaoColORDEM")))
        End If

        If _Ativo Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCategoriaAtencaoColATIVO")))
        End If


        DBCategoriaAtencao.Salva(Me, Trans)

    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both the key and Tstamp must be set; with either unset the same message is raised before
        ' DBCategoriaAtencao.Remove runs.
        If _CodCA Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular").ToLower))
        If _Tstamp Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCATEGORIAS_ATENCAOSSingular").ToLower))
        DBCategoriaAtencao.Remove(Me, Trans)
    End Sub

    Public Function TextoLabel() As String
        Dim Texto As String
        Texto = Nome.ToUpper
        ' The separator appears only when both parts exist: Nome "uti" with Sufixo "leito 3" gives
        ' "UTI - leito 3", an empty Nome gives "leito 3", and an empty Sufixo gives "UTI". The
        ' suffix keeps its case.
        If Not String.IsNullOrEmpty(Texto) And Not String.IsNullOrEmpty(Sufixo) Then Texto = String.Format("{0} - ", Texto)
        If Not String.IsNullOrEmpty(Sufixo) Then Texto = String.Format("{0}{1}", Texto, Sufixo)
        Return Texto
    End Function

    Public Sub PreparaLabel(ByVal lbl As SyleNia.TLabel)
        lbl.BackColor = BackColor
        lbl.ForeColor = ForeColor
        lbl.Text = TextoLabel()
        lbl.Visible = True

        ' The tooltip shows the same text as the label.
        ToolTipCategoriaAtencao.SetToolTip(lbl, lbl.Text)
    End Sub


End Class
