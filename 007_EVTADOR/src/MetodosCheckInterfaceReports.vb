' Shared helpers for the check-box trees that build report filters. Some set check marks from
' stored selections or from a comma-separated code string, and some set or clear check marks on a
' node's descendants or ancestors. Others read the checked state back as comma-joined codes,
' dictionaries, date ranges or location groups. A node's Tag carries its code, which is mostly
' parsed as an integer, and its Text carries the label. The class holds no state; every method
' works only on the tree or nodes passed in. Several filter readers replace any exception with a
' new one whose message is prefixed by ML.Valor.
Imports System.Windows.Forms
Imports TeldeRex

Public Class MetodosCheckInterfaceReports
    ''' <summary>
    ''' Chooses what the filter readers emit for a node: Codigo takes the node's Tag, Descricao
    ''' takes its Text.
    ''' </summary>
    Public Enum eTipoCampo
        Codigo
        Descricao
    End Enum
    ''' <summary>
    ''' A code matches only if an entry has the same Codigo, has Status set to True and has the
    ''' requested decision type, so an entry whose Status is False never checks a node.
    ''' </summary>
    Private Shared Function CheckLista(Lista As List(Of BOQuestaoGrupoStatus), Cod As Integer, TipoDecisao As eTipoDecisao) As Boolean
        Return Lista.Exists(Function(x) x.Codigo = Cod AndAlso x.Status AndAlso x.Decisao = TipoDecisao)
    End Function
    ''' <summary>
    ''' Marks only the first two levels of the tree. Every visited node is set, both checked and
    ''' unchecked, so earlier marks are overwritten. When the list is Nothing or empty the whole
    ''' call does nothing and existing marks stay.
    ''' </summary>
    Public Shared Sub MarcaApenasSelecionadosNodesTS(oNode As SyleNia.TTreeView, Lista As List(Of BOQuestaoGrupoStatus), TipoDecisao As eTipoDecisao)
        If ((Not oNode Is Nothing) AndAlso (Not Lista Is Nothing) AndAlso Lista.Count > 0) Then
            For i As Integer = 0 To oNode.Nodes.Count - 1
                ' A node without a Tag is unchecked. Any Tag that is present must parse as an
                ' integer, or Integer.Parse throws a FormatException.
                oNode.Nodes.Item(i).Checked = If((Not oNode.Nodes.Item(i).Tag Is Nothing), CheckLista(Lista, Integer.Parse(oNode.Nodes.Item(i).Tag.ToString), TipoDecisao), False)
                For ii As Integer = 0 To oNode.Nodes(i).Nodes.Count - 1
                    oNode.Nodes(i).Nodes(ii).Checked = If((Not oNode.Nodes(i).Nodes(ii).Tag Is Nothing), CheckLista(Lista, Integer.Parse(oNode.Nodes(i).Nodes(ii).Tag.ToString), TipoDecisao), False)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same rule as the TS version, but it descends to every depth: roots are set here and each
    ''' child collection is handed to the recursive helper.
    ''' </summary>
    Public Shared Sub MarcaApenasSelecionadosNodesCID(oNode As SyleNia.TTreeView, Lista As List(Of BOQuestaoGrupoStatus), TipoDecisao As eTipoDecisao)
        If ((Not oNode Is Nothing) AndAlso (Not Lista Is Nothing) AndAlso Lista.Count > 0) Then
            For i As Integer = 0 To oNode.Nodes.Count - 1
                oNode.Nodes.Item(i).Checked = If((Not oNode.Nodes.Item(i).Tag Is Nothing), CheckLista(Lista, Integer.Parse(oNode.Nodes.Item(i).Tag.ToString), TipoDecisao), False)
                If (oNode.Nodes(i).Nodes.Count > 0) Then
                    MarcaApenasSelecionadosFilhosNodesCID(oNode.Nodes(i).Nodes, Lista, TipoDecisao)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk that applies the CheckLista rule to each node and then to its children.
    ''' </summary>
    Private Shared Sub MarcaApenasSelecionadosFilhosNodesCID(TreeNode As TreeNodeCollection, Lista As List(Of BOQuestaoGrupoStatus), TipoDecisao As eTipoDecisao)
        For Each oNode As TreeNode In TreeNode
            oNode.Checked = If((Not oNode.Tag Is Nothing), CheckLista(Lista, Integer.Parse(oNode.Tag.ToString), TipoDecisao), False)
            If (oNode.Nodes.Count > 0) Then
                MarcaApenasSelecionadosFilhosNodesCID(oNode.Nodes, Lista, TipoDecisao)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks a node when its Tag text exactly equals one of the comma-separated codes and unchecks
    ''' it otherwise, on two levels only. The match is an ordinal string comparison with no
    ''' trimming. For example, "3,8" checks a node tagged 3 and unchecks one tagged 5, but "3, 8"
    ''' would not match a tag of 8 because of the space.
    ''' </summary>
    Public Shared Sub MarcaApenasSelecionadosNodes(oNode As SyleNia.TTreeView, CodigosSelecionado As String)
        If ((Not oNode Is Nothing) AndAlso (Not String.IsNullOrEmpty(CodigosSelecionado))) Then
            Dim Codigos As String() = CodigosSelecionado.Split(","c)
            For i As Integer = 0 To oNode.Nodes.Count - 1
                ' IndexOf returns -1 when the tag is absent, so "(< 0) = False" is true exactly
                ' when the code is in the list.
                oNode.Nodes.Item(i).Checked = If((Not oNode.Nodes.Item(i).Tag Is Nothing), (Array.IndexOf(Codigos, oNode.Nodes.Item(i).Tag.ToString) < 0) = False, False)
                For ii As Integer = 0 To oNode.Nodes(i).Nodes.Count - 1
                    oNode.Nodes(i).Nodes(ii).Checked = If((Not oNode.Nodes(i).Nodes(ii).Tag Is Nothing), (Array.IndexOf(Codigos, oNode.Nodes(i).Nodes(ii).Tag.ToString) < 0) = False, False)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gathers the Tags of checked nodes on the first two levels as dictionary keys with empty
    ''' values. It returns Nothing when the tree is Nothing, and an empty dictionary when nothing is
    ''' checked.
    ''' </summary>
    Public Shared Function GetTreeViewCheckedTS(oTree As SyleNia.TTreeView) As Dictionary(Of String, String)
        Dim dic As Dictionary(Of String, String) = Nothing
        If (Not oTree Is Nothing) Then
            dic = New Dictionary(Of String, String)
            For Each oNode As TreeNode In oTree.Nodes
                If (oNode.Checked) Then
                    If (Not oNode.Tag Is Nothing) Then
                        ' Dictionary.Add throws ArgumentException if the same tag is checked
                        ' twice, for example when a root and a child share a code.
                        dic.Add(oNode.Tag.ToString, "")
                    End If
                End If
                For i As Integer = 0 To oNode.Nodes.Count - 1
                    If (oNode.Nodes(i).Checked) Then
                        If (Not oNode.Nodes(i).Tag Is Nothing) Then
                            dic.Add(oNode.Nodes(i).Tag.ToString, "")
                        End If
                    End If
                Next
            Next
        End If
        Return dic
    End Function

    ''' <summary>
    ''' Recursive step of GetTreeViewCheckedCID. It adds each checked node's Tag at any depth, and
    ''' every checked node must have a Tag, otherwise ToString is called on Nothing.
    ''' </summary>
    Private Shared Sub GetTreeViewCheckedFilhosCID(TreeNode As TreeNodeCollection, ByRef dic As Dictionary(Of String, String))
        For Each oNode As TreeNode In TreeNode
            If (oNode.Checked) Then
                dic.Add(oNode.Tag.ToString, "")
            End If
            If (oNode.Nodes.Count > 0) Then
                GetTreeViewCheckedFilhosCID(oNode.Nodes, dic)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Like GetTreeViewCheckedTS but over all depths. A checked parent and its checked children are
    ''' both added as separate keys.
    ''' </summary>
    Public Shared Function GetTreeViewCheckedCID(oTree As SyleNia.TTreeView) As Dictionary(Of String, String)
        Dim dic As Dictionary(Of String, String) = Nothing
        If (Not oTree Is Nothing) Then
            dic = New Dictionary(Of String, String)
            For Each oNode As TreeNode In oTree.Nodes
                If (oNode.Checked) Then
                    dic.Add(oNode.Tag.ToString, "")
                End If
                If (oNode.Nodes.Count > 0) Then
                    GetTreeViewCheckedFilhosCID(oNode.Nodes, dic)
                End If
            Next
        End If
        Return dic
    End Function

    ''' <summary>
    ''' Each pass hands the whole root collection to MarcaOuDesmarcaFilhosTS, which sets Status on
    ''' every node at every depth.
    ''' </summary>
    Public Shared Sub MarcaOuDesmarcaAllNodesTS(oNode As SyleNia.TTreeView, Status As Boolean)
        If (Not oNode Is Nothing) Then
            For i As Integer = 0 To oNode.Nodes.Count - 1
                If (oNode.Nodes.Count > 0) Then
                    MarcaOuDesmarcaFilhosTS(oNode.Nodes, Status)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Depth-first: sets each node before descending into its children.
    ''' </summary>
    Public Shared Sub MarcaOuDesmarcaFilhosTS(treeNode As TreeNodeCollection, Status As Boolean)
        For Each Node As TreeNode In treeNode
            Node.Checked = Status
            If (Node.Nodes.Count > 0) Then
                MarcaOuDesmarcaFilhosTS(Node.Nodes, Status)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets each root directly, then the recursive helper sets every node of the root collection
    ''' and all of their descendants to the same Status.
    ''' </summary>
    Public Shared Sub MarcaOuDesmarcaAllNodesCID(oNode As SyleNia.TTreeView, Status As Boolean)
        If (Not oNode Is Nothing) Then
            For i As Integer = 0 To oNode.Nodes.Count - 1
                oNode.Nodes.Item(i).Checked = Status
                If (oNode.Nodes.Count > 0) Then
                    MarcaOuDesmarcaFilhosCID(oNode.Nodes, Status)
                End If
            Next
        End If
    End Sub

    Public Shared Sub MarcaOuDesmarcaFilhosCID(treeNode As TreeNodeCollection, Status As Boolean)
        For Each Node As TreeNode In treeNode
            Node.Checked = Status
            If (Node.Nodes.Count > 0) Then
                MarcaOuDesmarcaFilhosCID(Node.Nodes, Status)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Calls the business object's cache loader once per root, with a filter whose CodPai is the
    ''' root's Tag. CInt requires each root Tag to be convertible to an integer.
    ''' </summary>
    Public Shared Sub CarregaFilhosTipoSocorro(oNode As SyleNia.TTreeView, oTS As BOTipoSocorro)
        If ((Not oNode Is Nothing)) Then
            For i As Integer = 0 To oNode.Nodes.Count - 1
                oTS.CarregaNodoAK1Cache(oNode.Nodes(i), New FiltroTipoSocorro With {.CodPai = CInt(oNode.Nodes(i).Tag)})
            Next
        End If
    End Sub

    ''' <summary>
    ''' For each root it first calls the cache loader with that root's code and then walks the root
    ''' collection. The walk only reaches nodes that already have children at that moment.
    ''' </summary>
    Public Shared Sub CarregaFilhosCID10(oNode As SyleNia.TTreeView, oCID As BOCid10)
        If ((Not oNode Is Nothing)) Then
            For i As Integer = 0 To oNode.Nodes.Count - 1
                oCID.CarregaNodoAK1Cache(oNode.Nodes(i), New FiltroCid10 With {.CodPai = CInt(oNode.Nodes(i).Tag)})
                If (oNode.Nodes.Count > 0) Then
                    ' The whole root collection is passed on each iteration, so nodes under
                    ' earlier roots are visited again on later iterations.
                    CarregaFilhosDosFilhosCID10(oNode.Nodes, oCID)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads only nodes that already have children, passing the node's own Tag as CodPai, and then
    ''' recurses into those children. Leaves are never passed to the loader.
    ''' </summary>
    Private Shared Sub CarregaFilhosDosFilhosCID10(treeNode As TreeNodeCollection, oCID As BOCid10)
        For Each Node As TreeNode In treeNode
            If (Node.Nodes.Count > 0) Then
                oCID.CarregaNodoAK1Cache(Node, New FiltroCid10 With {.CodPai = Integer.Parse(Node.Tag.ToString)})
                CarregaFilhosDosFilhosCID10(Node.Nodes, oCID)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Follows Parent links until a node has none and returns that top-level node. A Nothing
    ''' argument raises NullReferenceException, and the bare Throw rethrows it unchanged.
    ''' </summary>
    Public Shared Function TreeViewRoot(_node As TreeNode) As TreeNode
        Try
            While (Not _node.Parent Is Nothing)
                _node = _node.Parent
            End While
            Return _node
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest checked nodes: a checked node is added and its subtree is skipped, while
    ''' an unchecked node is searched recursively. Accepts a TreeView or a TreeNode; for a checked
    ''' root with checked children, only the root is returned.
    ''' </summary>
    Public Shared Function TreeviewSelecionados(ByVal obj As Object) As List(Of TreeNode)
        Dim lista = New List(Of TreeNode)()
        Dim nodeCollection As TreeNodeCollection = Nothing
        If TypeOf obj Is TreeView Then
            nodeCollection = DirectCast(obj, TreeView).Nodes
        ElseIf TypeOf obj Is TreeNode Then
            nodeCollection = DirectCast(obj, TreeNode).Nodes
        End If
        For Each _node As TreeNode In nodeCollection
            If (_node.Checked) Then
                lista.Add(_node)
            Else
                lista.AddRange(TreeviewSelecionados(_node))
            End If
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Builds a detached container node that holds copies of every checked second-level node, in
    ''' tree order; checked roots themselves are not included. When none are checked it falls back
    ''' to the root of the control's TopNode.
    ''' </summary>
    Public Shared Function TreeviewSelecionadoEspecial(ByVal obj As Object) As TreeNode
        If (obj Is Nothing) Then
            Return Nothing
        End If
        Dim oNodeRoot As TreeNode = Nothing, oNodeParent As TreeNode = Nothing, oNodeChidren As TreeNode = Nothing
        If TypeOf obj Is SyleNia.TTreeView Then
            oNodeRoot = DirectCast(obj, SyleNia.TTreeView).TopNode
            If (Not DirectCast(obj, SyleNia.TTreeView) Is Nothing) Then
                For Each oNode As TreeNode In DirectCast(obj, SyleNia.TTreeView).Nodes
                    For Each oNodeChild As TreeNode In oNode.Nodes
                        If (oNodeChild.Checked = True) Then
                            If (oNodeChidren Is Nothing) Then
                                oNodeChidren = New TreeNode
                            End If
                            ' Clone copies the node with its subtree, because a node that is still
                            ' in the control cannot also be added to another collection.
                            oNodeChidren.Nodes.Add(oNodeChild.Clone)
                        End If
                    Next
                Next
            End If
        End If
        If (oNodeChidren Is Nothing) Then
            Return TreeViewRoot(oNodeRoot)
        Else
            Return oNodeChidren
        End If
    End Function

    ''' <summary>
    ''' Joins the Tags of checked direct children with commas, for example "4,9". It returns an
    ''' empty string for a Nothing node or when no child is checked. Any failure, such as a checked
    ''' child without a Tag, is replaced by a new Exception.
    ''' </summary>
    Public Shared Function CheckFiltroSelecionadoTreeview(oNodeData As TreeNode) As String
        Dim retorno As String = String.Empty
        Dim Lista As String = String.Empty
        Try
            If (Not oNodeData Is Nothing) Then
                For i As Integer = 0 To oNodeData.Nodes.Count - 1
                    If (oNodeData.Nodes(i).Checked) Then
                        ' IIf evaluates both format calls before choosing one; the first form is
                        ' used only while Lista is empty, so no leading comma is written.
                        Lista = IIf(Lista = String.Empty, String.Format("{0}{1}", Lista, oNodeData.Nodes(i).Tag.ToString), String.Format("{0},{1}", Lista, oNodeData.Nodes(i).Tag.ToString))
                    End If
                Next
            End If
            If (Not String.IsNullOrEmpty(Lista)) Then
                retorno = Lista
            End If
            Return retorno
        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção da treeview.", ML.Valor("TabDECISOESSingular")))
        End Try
    End Function

    ''' <summary>
    ''' Depth-first comma list of checked Tags at any depth. A checked parent is written before its
    ''' checked descendants, so a checked A with a checked child B gives "A,B".
    ''' </summary>
    Private Shared Function CheckAllChildNodes(treeNode As TreeNodeCollection) As String
        Dim Lista As String = String.Empty
        For Each Node As TreeNode In treeNode
            If Node.Checked Then
                If (Lista = String.Empty) Then
                    Lista = String.Format("{0}{1}", Lista, Node.Tag.ToString)
                Else
                    Lista = String.Format("{0},{1}", Lista, Node.Tag.ToString)
                End If
            End If
            ' The child result is appended with a comma only when both parts are non-empty, which
            ' keeps the list free of doubled or leading commas.
            If (Node.Nodes.Count > 0) Then
                Dim Result As String = CheckAllChildNodes(Node.Nodes)
                If Not String.IsNullOrEmpty(Result) Then
                    If (Lista = String.Empty) Then
                        Lista = String.Format("{0}{1}", Lista, Result)
                    Else
                        Lista = String.Format("{0},{1}", Lista, Result)
                    End If
                End If
            End If
        Next
        Return Lista
    End Function

    ''' <summary>
    ''' Counts only the items directly in the collection, not their descendants, so it equals the
    ''' collection's Count.
    ''' </summary>
    Public Shared Function TotalNodeLevelZero(root As TreeNodeCollection) As Integer
        Dim total As Integer = 0
        For Each Node As TreeNode In root
            total += 1
        Next
        Return total
    End Function

    ''' <summary>
    ''' Clears the check mark on every node at every depth, recursing even below nodes that were
    ''' already unchecked.
    ''' </summary>
    Public Shared Sub DesmarcaNode(nodos As TreeNodeCollection)
        For Each NodeChild As TreeNode In nodos
            If (NodeChild.Checked) Then
                NodeChild.Checked = False
            End If
            DesmarcaNode(NodeChild.Nodes)
        Next
    End Sub

    ''' <summary>
    ''' Counts checked leaves under the node; the checked state of inner nodes is ignored.
    ''' </summary>
    Public Shared Function CalculaNumeroDiasSelecionados(node As TreeNode) As Integer
        Return CalculaNumeroFilhosSelecionados(node)
    End Function

    ''' <summary>
    ''' Recursion adds 1 for each checked leaf. For example, a node with two children that hold
    ''' three leaves, two of them checked, gives 2. A leaf passed in directly returns 1 or 0 from
    ''' its own state.
    ''' </summary>
    Private Shared Function CalculaNumeroFilhosSelecionados(node As TreeNode) As Integer
        Dim total As Integer = 0
        If Not node.Nodes.Count = 0 Then
            ' The node is not a leaf, so check any children.
            For Each child As TreeNode In node.Nodes
                total += CalculaNumeroFilhosSelecionados(child)
            Next
        Else
            ' The node is a leaf, so check it.
            If node.Checked Then
                Return 1
            Else
                Return 0
            End If
        End If
        Return total
    End Function

    ''' <summary>
    ''' Returns the warning text unless exactly one grandchild of the node is checked; an empty
    ''' string means the selection is valid.
    ''' </summary>
    Public Shared Function CalculaNumeroMesesSelecionados(node As TreeNode) As String
        If (CalculaNumeroMesesFilhosSelecionados(node) <> 1) Then
            Return "Deve-se selecionar apenas o período de 1 mês para este relatório."
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Counts checked nodes exactly two levels below the node; children and deeper levels are not
    ''' counted. A node without children returns 1 or 0 from its own check mark.
    ''' </summary>
    Public Shared Function CalculaNumeroMesesFilhosSelecionados(node As TreeNode) As Integer
        Dim total As Integer = 0
        If Not node.Nodes.Count = 0 Then
            For Each oChild As TreeNode In node.Nodes
                For Each oSubChild As TreeNode In oChild.Nodes
                    If (oSubChild.Checked) Then
                        total += 1
                    End If
                Next
            Next
        Else
            ' The node is a leaf, so check it.
            If node.Checked Then
                Return 1
            Else
                Return 0
            End If
        End If
        Return total
    End Function

    ''' <summary>
    ''' Wraps ConcatenaItensNaLista; the default separator is a space, and the result keeps the
    ''' separator after the last item.
    ''' </summary>
    Public Shared Function GetSelectedChildrens(node As TreeNode, Optional Separador As Char = " "c) As String
        Dim sb As New System.Text.StringBuilder()
        sb.Append(ConcatenaItensNaLista(node, Separador))
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' A checked child contributes its Text plus the separator and its subtree is skipped; an
    ''' unchecked child is searched recursively. Checked children A and B give "A B ".
    ''' </summary>
    Public Shared Function ConcatenaItensNaLista(node As TreeNode, Optional Separador As Char = " "c) As String
        Dim Lista As String = ""
        For Each Nodefilho As TreeNode In node.Nodes
            If (Nodefilho.Checked) Then
                Lista += Nodefilho.Text + Separador
            ElseIf (Nodefilho.Nodes.Count > 0) Then
                Lista += ConcatenaItensNaLista(Nodefilho, Separador)
            End If
        Next
        Return Lista
    End Function

    Public Shared Function GetSelectedChildrensCID(node As TreeNode) As String
        Dim sb As New System.Text.StringBuilder()
        sb.Append(ConcatenaItensNaListaCID(node))
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Same walk as ConcatenaItensNaLista, but each checked child contributes only the text before
    ''' its first "-", followed by a space. Text without "-" is used whole.
    ''' </summary>
    Public Shared Function ConcatenaItensNaListaCID(node As TreeNode) As String
        Dim Lista As String = ""
        Dim Label As String = String.Empty
        For Each Nodefilho As TreeNode In node.Nodes
            If (Nodefilho.Checked) Then
                Dim newArray As String() = Nodefilho.Text.Split("-"c)
                Lista += newArray(0) + " "
            ElseIf (Nodefilho.Nodes.Count > 0) Then
                Lista += ConcatenaItensNaListaCID(Nodefilho)
            End If
        Next
        Return Lista
    End Function

    ''' <summary>
    ''' Counts the rows the subtree occupies when displayed: a leaf or a collapsed node counts 1,
    ''' and an expanded node counts 1 plus its children's counts. An expanded node with one leaf and
    ''' one collapsed parent gives 3.
    ''' </summary>
    Public Shared Function CalculaTamanhoTree(_node As TreeNode) As Double
        If (_node.Nodes.Count = 0) Then
            Return 1
        ElseIf (Not _node.IsExpanded) Then
            Return 1
        End If
        Dim total As Double = 0
        For Each node As TreeNode In _node.Nodes
            total += CalculaTamanhoTree(node)
        Next
        total += 1
        Return total
    End Function

    ''' <summary>
    ''' Sets every descendant, but not the node itself, to nodeChecked. Each assignment can raise
    ''' the control's BeforeCheck and AfterCheck events, so a handler that calls this reacts to
    ''' these changes too.
    ''' </summary>
    Public Shared Sub CheckAllChildNodes(treeNode As TreeNode, nodeChecked As Boolean)
        For Each Node As TreeNode In treeNode.Nodes
            Node.Checked = nodeChecked
            If (Node.Nodes.Count > 0) Then
                ' If the current node has child nodes, call the CheckAllChildsNodes method recursively.
                CheckAllChildNodes(Node, nodeChecked)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Walks up from the node and checks a parent when all of that parent's children are checked.
    ''' The recursive call repeats the walk from the parent with a fresh flag.
    ''' </summary>
    Public Shared Sub CheckParent(ByVal currNode As TreeNode)
        ' Check if all the sibling nodes are selected

        Dim allSiblingsAreChecked As Boolean = True

        ' The flag is set once before this loop, so after one level with an unchecked child, later
        ' passes of the loop no longer check ancestors; only the recursive call can.
        While Not (currNode.Parent Is Nothing)
            For Each treenod As TreeNode In currNode.Parent.Nodes

                If treenod.Checked = False Then
                    allSiblingsAreChecked = False
                End If

            Next

            If allSiblingsAreChecked Then

                currNode.Parent.Checked = True

            End If

            currNode = currNode.Parent
            CheckParent(currNode)
        End While
    End Sub

    ''' <summary>
    ''' Acts only when the node is unchecked; it then unchecks the parent and repeats from there, so
    ''' every ancestor up to the root ends up unchecked.
    ''' </summary>
    Public Shared Sub UncheckParent(ByVal currNode As TreeNode)
        If currNode.Parent IsNot Nothing Then
            If currNode.Checked = False Then
                currNode.Parent.Checked = False
                currNode = currNode.Parent
                UncheckParent(currNode)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Checks the parent when all its children are checked, then moves one level up whether or not
    ''' it did. It never unchecks anything, so an already checked parent stays checked.
    ''' </summary>
    Public Shared Sub CheckParents(_node As TreeNode)
        If (Not _node.Parent Is Nothing) Then
            Dim todosFilhos As Boolean = True
            For Each node As TreeNode In _node.Parent.Nodes
                If (Not node.Checked) Then
                    todosFilhos = False
                    Exit For
                End If
            Next
            If (todosFilhos) Then
                _node.Parent.Checked = True
            End If
            CheckParents(_node.Parent)
        End If
    End Sub

    ''' <summary>
    ''' Unconditionally unchecks every ancestor up to the root; the node itself is left as it is.
    ''' </summary>
    Public Shared Sub UncheckParents(_node As TreeNode)
        If (Not _node.Parent Is Nothing) Then
            _node.Parent.Checked = False
            UncheckParents(_node.Parent)
        End If
    End Sub

    ''' <summary>
    ''' Unchecks the node and every descendant; inner nodes and leaves get the same treatment.
    ''' </summary>
    Public Shared Sub UncheckChildren(_node As TreeNode)
        If (_node.Nodes.Count > 0) Then
            If (_node.Checked) Then
                _node.Checked = False
            End If
            For Each node As TreeNode In _node.Nodes
                UncheckChildren(node)
            Next
        Else
            If (_node.Checked) Then
                _node.Checked = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' True when the node or any descendant is checked; the search stops at the first match.
    ''' </summary>
    Public Shared Function FilhosChecked(_node As TreeNode) As Boolean
        Dim Retorno As Boolean = False
        If (_node.Checked) Then
            Retorno = True
        Else
            For Each node As TreeNode In _node.Nodes
                If (FilhosChecked(node)) Then
                    Retorno = True
                    Exit For
                End If
            Next
        End If
        Return Retorno
    End Function

    ''' <summary>
    ''' Reads the emergency-type tree. For a TTreeView, each root becomes one entry built by
    ''' CheckFiltroPorTiposSocorro. For a plain TreeView, the result holds at most two entries whose
    ''' keys are comma lists. It returns Nothing for a Nothing argument and for any other object
    ''' type.
    ''' </summary>
    Public Shared Function CheckTreeviewTipoSocorro(ByVal obj As Object, Optional Campo As eTipoCampo = eTipoCampo.Codigo) As Dictionary(Of String, String)
        If (obj Is Nothing) Then
            Return Nothing
        End If
        Dim dic As Dictionary(Of String, String) = Nothing
        Dim Lista As String = String.Empty
        Dim ListaP As String = String.Empty
        Dim ListaF As String = String.Empty
        ' The TTreeView test comes first, so such an object takes this branch even if it is also a
        ' TreeView.
        If TypeOf obj Is SyleNia.TTreeView Then
            Dim oNodeData As SyleNia.TTreeView = obj
            If (Not oNodeData Is Nothing) Then
                dic = New Dictionary(Of String, String)
                For Each Node As TreeNode In oNodeData.Nodes
                    ' The helper returns "codes;P" or "codes;F" in Codigo mode and plain text in
                    ' Descricao mode. For example, "4,7;F" becomes the key "4,7" with the value
                    ' "F".
                    Dim Retorno() As String = CheckFiltroPorTiposSocorro(Node, Campo).Split(";"c)
                    If (Retorno.Count > 0 AndAlso Not String.IsNullOrEmpty(Retorno(0))) Then
                        If (Campo = eTipoCampo.Descricao) Then
                            dic.Add(Retorno(0), "")
                        Else
                            ' In Codigo mode a non-empty result always contains ";", so Retorno(1)
                            ' exists. A duplicate key from two roots makes Add throw.
                            dic.Add(Retorno(0), Retorno(1))
                        End If
                    End If
                Next
            End If
        ElseIf TypeOf obj Is TreeView Then
            ' Root nodes are not examined. Checked second-level nodes go to Lista; the checked
            ' children of unchecked second-level nodes go to ListaF.
            Dim oNodeData As TreeView = obj
            If (Not oNodeData Is Nothing) Then
                For Each Node As TreeNode In oNodeData.Nodes
                    For i As Integer = 0 To Node.Nodes.Count - 1
                        If (Node.Nodes(i).Checked) Then
                            If (Campo = eTipoCampo.Descricao) Then
                                Lista = IIf(Lista = String.Empty, String.Format("{0}{1}", Lista, Node.Nodes(i).Text), String.Format("{0},{1}", Lista, Node.Nodes(i).Text))
                            Else
                                Lista = IIf(Lista = String.Empty, String.Format("{0}{1}", Lista, Node.Nodes(i).Tag.ToString), String.Format("{0},{1}", Lista, Node.Nodes(i).Tag.ToString))
                            End If
                        Else
                            For ii As Integer = 0 To Node.Nodes(i).Nodes.Count - 1
                                If (Node.Nodes(i).Nodes(ii).Checked) Then
                                    If (Campo = eTipoCampo.Descricao) Then
                                        ListaF = IIf(ListaF = String.Empty, String.Format("{0}{1}", ListaF, Node.Nodes(i).Nodes(ii).Text), String.Format("{0},{1}", ListaF, Node.Nodes(i).Nodes(ii).Text))
                                    Else
                                        ListaF = IIf(ListaF = String.Empty, String.Format("{0}{1}", ListaF, Node.Nodes(i).Nodes(ii).Tag.ToString), String.Format("{0},{1}", ListaF, Node.Nodes(i).Nodes(ii).Tag.ToString))
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
                ' The dictionary stays Nothing when nothing is checked. Otherwise Lista is stored
                ' under "P" and ListaF under "F".
                dic = IIf(Lista <> String.Empty OrElse ListaF <> String.Empty, New Dictionary(Of String, String), Nothing)
                If (Lista <> String.Empty) Then
                    dic.Add(Lista, "P")
                End If
                If (ListaF <> String.Empty) Then
                    dic.Add(ListaF, "F")
                End If
            End If
        End If
        Return dic
    End Function

    ''' <summary>
    ''' A checked node yields its own code or text marked P, and its children are not read. An
    ''' unchecked node yields its checked children marked F. Only one of the two lists can be
    ''' filled, so the result holds a single group.
    ''' </summary>
    Public Shared Function CheckFiltroPorTiposSocorro(oNodeData As TreeNode, Optional Campo As eTipoCampo = eTipoCampo.Codigo) As String
        Dim retorno As String = String.Empty
        Dim ListaP As String = String.Empty
        Dim ListaF As String = String.Empty
        Try
            If (Not oNodeData Is Nothing) Then
                If (Not oNodeData.Checked) Then
                    For i As Integer = 0 To oNodeData.Nodes.Count - 1
                        If (oNodeData.Nodes(i).Checked) Then
                            If (Campo = eTipoCampo.Descricao) Then
                                ListaF = IIf(ListaF = String.Empty, String.Format("{0}{1}", ListaF, oNodeData.Nodes(i).Text), String.Format("{0},{1}", ListaF, oNodeData.Nodes(i).Text))
                            Else
                                ListaF = IIf(ListaF = String.Empty, String.Format("{0}{1}", ListaF, oNodeData.Nodes(i).Tag.ToString), String.Format("{0},{1}", ListaF, oNodeData.Nodes(i).Tag.ToString))
                            End If
                        End If
                    Next
                Else
                    ' IIf evaluates both branches, so the node's Tag must be non-null even in
                    ' Descricao mode. Otherwise the call fails and is replaced by the Exception
                    ' below.
                    ListaP = IIf(Campo = eTipoCampo.Descricao, String.Format("{0}{1}", ListaP, oNodeData.Text), String.Format("{0}{1}", ListaP, oNodeData.Tag.ToString))
                End If
            End If
            If (ListaP <> String.Empty) Then
                retorno = IIf(Campo = eTipoCampo.Descricao, ListaP, String.Format("{0};P", ListaP))
            End If
            If (ListaF <> String.Empty) Then
                ' In Descricao mode the marker is dropped and only the comma-joined text is
                ' returned.
                retorno = IIf(Campo = eTipoCampo.Descricao, ListaF, String.Format("{0};F", ListaF))
            End If
            Return retorno
        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Tipos de Socorro.", ML.Valor("TabDECISOESSingular")))
        End Try
    End Function

    ''' <summary>
    ''' Joins the Tags of the given nodes with commas by prefixing each with "," and dropping the
    ''' first character. Tags 10 and 22 give ",10,22" and then "10,22". A Tag of Nothing formats as
    ''' an empty item.
    ''' </summary>
    Public Shared Function CheckFiltroPorCID10(nodes As List(Of TreeNode)) As String
        Try
            Dim SBTexto As New System.Text.StringBuilder
            For Each Node As TreeNode In nodes
                SBTexto.AppendFormat(",{0}", Node.Tag)
            Next
            If (SBTexto.Length > 0) Then
                Return SBTexto.ToString.Substring(1)
            End If
            Return String.Empty
        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Tipos de Socorro.", ML.Valor("TabDECISOESSingular")))
        End Try
    End Function

    ''' <summary>
    ''' A node with children yields its checked children's Tags joined by commas. A leaf yields its
    ''' own Text whether or not it is checked.
    ''' </summary>
    Public Shared Function CheckFiltroPorHoras(oNodeData As TreeNode) As String
        Dim retorno As String = String.Empty
        Dim Lista As String = String.Empty
        Try
            If (Not oNodeData Is Nothing) Then
                If (oNodeData.Nodes.Count > 0) Then
                    For i As Integer = 0 To oNodeData.Nodes.Count - 1
                        If (oNodeData.Nodes(i).Checked) Then
                            Lista = IIf(Lista = String.Empty, String.Format("{0}{1}", Lista, oNodeData.Nodes(i).Tag.ToString), String.Format("{0},{1}", Lista, oNodeData.Nodes(i).Tag.ToString))
                        End If
                    Next
                Else
                    Lista = oNodeData.Text
                End If
            End If
            If (Not String.IsNullOrEmpty(Lista)) Then
                retorno = Lista
            End If
            Return retorno
        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção das Horas.", ML.Valor("TabDECISOESSingular")))
        End Try
    End Function

    ''' <summary>
    ''' Comma list of the Tags of checked direct children, or an empty string for a Nothing node or
    ''' no selection.
    ''' </summary>
    Public Shared Function CheckFiltroPorDiaSemana(oNode As TreeNode) As String
        Dim Lista As String = String.Empty
        Try
            If (Not oNode Is Nothing) Then
                For i As Integer = 0 To oNode.Nodes.Count - 1
                    If (oNode.Nodes(i).Checked) Then
                        Lista = IIf(Lista = String.Empty, String.Format("{0}{1}", Lista, oNode.Nodes(i).Tag.ToString), String.Format("{0},{1}", Lista, oNode.Nodes(i).Tag.ToString))
                    End If
                Next
            End If
            Return Lista
        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos dias da semana.", ML.Valor("TabDECISOESSingular")))
        End Try
    End Function

    ''' <summary>
    ''' Turns each node's Tag into a half-open range. A Tag without "/" that parses as an integer is
    ''' a year, running from 1 January of that year to 1 January of the next. "M/yyyy" is a month,
    ''' running to the same day of the next month. Any other text that parses as a date covers one
    ''' day. A Nothing or empty Tag adds no range.
    ''' </summary>
    Public Shared Function CheckFiltroPorDatas(lNodes As List(Of TreeNode)) As List(Of DataReports)
        Dim oData1, oData2 As DateTime
        Dim lData As New List(Of DataReports)
        Try
            Dim txtData As String
            For Each Node As TreeNode In lNodes
                txtData = Node.Tag
                If (Not String.IsNullOrEmpty(txtData)) Then
                    ' Nothing for a DateTime is DateTime.MinValue, which is the start value kept
                    ' when the year text is not an integer.
                    If (Not txtData.Contains("/")) Then
                        oData1 = Nothing
                        If (Integer.TryParse(txtData, Nothing)) Then
                            oData1 = New Date(txtData, 1, 1)
                            oData2 = oData1.AddYears(1)
                        End If
                    ElseIf (txtData.Count(Function(c) c = "/") = 1) Then
                        ' The month pattern uses the invariant culture, so the text must be month,
                        ' slash, four-digit year.
                        If (Date.TryParseExact(txtData, "M/yyyy", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, oData1)) Then
                            oData2 = oData1.AddMonths(1)
                        End If
                    ElseIf (Date.TryParse(txtData, oData1)) Then
                        oData2 = oData1.AddDays(1)
                    End If
                    ' A range is added for every non-empty Tag, even when none of the parses above
                    ' succeeded.
                    lData.Add(New DataReports With {.DataInicio = oData1, .DataFim = oData2})
                End If
            Next
            Return lData
        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção das Datas.", ML.Valor("TabLIGACOESSingular")))
        End Try
    End Function

    ''' <summary>
    ''' Reads three levels below the node. Checked first-level nodes become Regioes. Checked
    ''' children of unchecked first-level nodes become Cidades. Checked grandchildren of unchecked
    ''' second-level nodes become Bairros. The descendants of a checked node are never read, since
    ''' the node's own code covers them.
    ''' </summary>
    Public Shared Function CheckFiltroPorLocais(oNodeData As TreeNode) As List(Of LocaisReports)
        Dim Lista As String = String.Empty
        Dim ListaB As String = String.Empty
        Dim ListaC As String = String.Empty
        Dim retorno As New List(Of LocaisReports)
        Dim oRetorno As LocaisReports = Nothing
        Try
            If (Not oNodeData Is Nothing) Then
                For i As Integer = 0 To oNodeData.Nodes.Count - 1
                    Dim Texto As String = oNodeData.Nodes(i).Text
                    If (oNodeData.Nodes(i).Checked) Then
                        If (Lista = String.Empty) Then
                            Lista = String.Format("{0}{1}", Lista, oNodeData.Nodes(i).Tag.ToString)
                        Else
                            Lista = String.Format("{0},{1}", Lista, oNodeData.Nodes(i).Tag.ToString)
                        End If
                    Else
                        For ii As Integer = 0 To oNodeData.Nodes(i).Nodes.Count - 1
                            If (oNodeData.Nodes(i).Nodes(ii).Checked) Then
                                If (ListaB = String.Empty) Then
                                    ListaB = String.Format("{0}{1}", ListaB, oNodeData.Nodes(i).Nodes(ii).Tag.ToString)
                                Else
                                    ListaB = String.Format("{0},{1}", ListaB, oNodeData.Nodes(i).Nodes(ii).Tag.ToString)
                                End If
                            Else
                                For iii As Integer = 0 To oNodeData.Nodes(i).Nodes(ii).Nodes.Count - 1
                                    If (oNodeData.Nodes(i).Nodes(ii).Nodes(iii).Checked) Then
                                        If (ListaC = String.Empty) Then
                                            ListaC = String.Format("{0}{1}", ListaC, oNodeData.Nodes(i).Nodes(ii).Nodes(iii).Tag.ToString)
                                        Else
                                            ListaC = String.Format("{0},{1}", ListaC, oNodeData.Nodes(i).Nodes(ii).Nodes(iii).Tag.ToString)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("{0}, Problemas com a seleção dos Locais.", ML.Valor("TabDECISOESSingular")))
        End Try
        ' Groups are added only when non-empty and always in the order Regioes, Cidades, Bairros,
        ' so the result holds zero to three entries.
        If (Lista <> String.Empty) Then
            oRetorno = New LocaisReports
            oRetorno.TipoLocais = eTipoLocais.Regioes
            oRetorno.Locais = Lista
            retorno.Add(oRetorno)
        End If
        If (ListaB <> String.Empty) Then
            oRetorno = New LocaisReports
            oRetorno.TipoLocais = eTipoLocais.Cidades
            oRetorno.Locais = ListaB
            retorno.Add(oRetorno)
        End If
        If (ListaC <> String.Empty) Then
            oRetorno = New LocaisReports
            oRetorno.TipoLocais = eTipoLocais.Bairros
            oRetorno.Locais = ListaC
            retorno.Add(oRetorno)
        End If
        Return retorno
    End Function

    ''' <summary>
    ''' Same leading-comma join as CheckFiltroPorCID10, but any exception propagates unchanged.
    ''' </summary>
    Public Shared Function RetornoDatasSelecionadas(nodes As List(Of TreeNode)) As String
        Dim SBTexto As New System.Text.StringBuilder
        For Each Node As TreeNode In nodes
            SBTexto.AppendFormat(",{0}", Node.Tag)
        Next
        If (SBTexto.Length > 0) Then
            Return SBTexto.ToString.Substring(1)
        End If
        Return String.Empty
    End Function

End Class
