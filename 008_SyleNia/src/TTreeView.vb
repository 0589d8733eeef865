Imports System.Windows.Forms
Imports System.ComponentModel

Public Class TTreeView
Inherits TreeView
    Implements SyleNia.ILayOut

    Protected bAutoEstilo As Boolean = True
    Protected bDesabilitaDoubleClickCheckBox As Boolean = False

#Region "Propriedades"
    <Category("Design"), _
    Browsable(True), _
    Description("Indica se o Estilo será utilizado de forma automática")> _
    Public Property AutoEstilo() As Boolean
        Get
            Return bAutoEstilo
        End Get
        Set(ByVal Value As Boolean)
            bAutoEstilo = Value
        End Set
    End Property

    <Category("Design"), _
    Browsable(True), _
    Description("Desabilita o Doubleclick do checkbox")> _
    Public Property DesabilitaDoubclickCheckbox() As Boolean
        Get
            Return bDesabilitaDoubleClickCheckBox
        End Get
        Set(ByVal Value As Boolean)
            bDesabilitaDoubleClickCheckBox = Value
        End Set
    End Property

#End Region

    Public Sub AjustaLayOut() Implements SyleNia.ILayOut.AjustaLayOut
        ' With AutoEstilo off, the tree keeps its own font and colours, but child controls are
        ' still styled below.
        If Me.bAutoEstilo Then
            Dim FStyle As FontStyle = FontStyle.Regular
            If Estilo.bTreeBold Then
                ' FontStyle is a flag enum with Regular as 0, so adding each flag once combines
                ' them. With both set, Bold (1) plus Italic (2) gives 3.
                FStyle += FontStyle.Bold
            End If
            If Estilo.bTreeItalic Then
                FStyle += FontStyle.Italic
            End If
            Me.Font = New Font(Estilo.sFont, Estilo.FontSize, FStyle)
            Me.BackColor = Estilo.cTreeFundo
            Me.ForeColor = Estilo.cTreeTexto
        End If
        Estilo.AjustaLayout(Me.Controls)
    End Sub
    ''' <summary>
    ''' Devolve a referencia a um dado elemento na tree 
    ''' </summary>
    ''' <param name="Nome">Nome procurado</param>
    ''' <returns>TreeNode correspondente ao nome. Nothing se não houver</returns>
    Public Function FindByName(ByVal Nome As String) As TreeNode
        ' The search starts at the control itself, then walks its nodes; only a node can match.
        Return FindByName(Me, Nome)
    End Function

    ''' <summary>
    ''' Devolve a referencia a um dado elemento na tree 
    ''' </summary>
    ''' <param name="Nodo">TreeNode</param>
    ''' <param name="Nome">Nome procurado</param>
    ''' <returns>TreeNode correspondente ao nome. Nothing se não houver</returns>
    ''' <remarks>Funcao Recursiva</remarks>
    Protected Function FindByName(ByVal Nodo As Object, ByVal Nome As String) As TreeNode
        ' Nodo is late-bound so that both the TreeView and a TreeNode can be passed, since each
        ' has Name and Nodes. The search is depth-first and returns the first match, so with
        ' duplicate names the topmost or earliest one wins.
        If TypeOf Nodo Is TreeNode AndAlso Nodo.Name = Nome Then
            Return Nodo
        Else
            For Each Item As TreeNode In Nodo.Nodes
                Dim Temp As TreeNode = FindByName(Item, Nome)
                If Temp IsNot Nothing Then
                    Return Temp
                End If
            Next
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Para desativar o DoubleClick Nos Checkboxes 
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Message 515 is swallowed for the whole control whenever the flag is set, not only over
        ' checkboxes, so the base TreeView never receives it.
        If (m.Msg = 515) AndAlso bDesabilitaDoubleClickCheckBox Then
            m.Result = IntPtr.Zero
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    ''' <summary>
    ''' Recursively gets all of the descendent nodes of the given </summary>
    ''' <param name="nodes">The collection of nodes whose descendents we wish to return </param>
    ''' <remarks>
    ''' This will gather the descendents of each of the nodes in the supplied 
    ''' TreeNodeCollection and return a consolidated generic List of TreeNode </remarks>
    Public Shared Function Descendentes(ByVal nodes As TreeNodeCollection) As List(Of TreeNode)
        ' The result is in pre-order, with each parent listed before its children. An empty
        ' collection gives an empty list.
        Dim alldescendents As List(Of TreeNode) = New List(Of TreeNode)
        For Each item As TreeNode In nodes
            alldescendents.Add(item)
            alldescendents.AddRange(Descendentes(item.Nodes))
        Next item
        Return alldescendents
    End Function
End Class
