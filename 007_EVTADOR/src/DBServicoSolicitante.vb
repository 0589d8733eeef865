' Reads and writes the link table SERVICOS_SOLICITANTES, where each row pairs a COD_SOLICITANTE
' with a COD_SERVICO under its own key COD_SS. Read methods build SQL in a StringBuilder and share
' MontaFiltros for WHERE/AND chaining and parameters. They then fill a BOServicoSolicitante
' through CarregaDR or fill a late-bound list control. Salva and Remove repeat every change on a
' history copy of the table in the UserDW database, inside a transaction they commit only when
' Opcoes reports no outer one. Each public method starts with Opcoes.InicializaConnection; reads
' always end with FinalizaConnection(False), while writes call FinalizaConnection(True) only
' without an outer transaction. SalvaListaCodSolicitante and SalvaListaCodServico reconcile a
' desired list with the stored links by a sorted merge, saving and removing rows through
' BOServicoSolicitante.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex
Imports SyleNia

Public Class DBServicoSolicitante
    Friend BOServicoSolicitante As Object

    ''' <summary>
    ''' The leading space and the alias S are part of the value, because MontaFiltros searches the
    ''' built SQL for this exact text.
    ''' </summary>
    Private Const cTabelaSolicitante As String = " SOLICITANTES S"

    ''' <summary>
    ''' Loads the link whose COD_SS equals CodSS into obj and returns True. Returns False and leaves
    ''' obj unchanged when no row matches. A failure is converted by Opcoes.ExceptionInConsulta and
    ''' thrown only after FinalizaConnection(False), so the connection is finalized on both paths.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOServicoSolicitante, ByVal CodSS As Integer, ByVal Opcoes As BOOpcoes) As Boolean
        Dim sb As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        Opcoes.InicializaConnection(ML.Valor("TabSERVICOS_SOLICITANTESSingular"), eGenero.Masculino)

        Try
            sb = New StringBuilder
            sb.Append(SqlSelect())
            ' SqlSelect ends with a space, so the WHERE clause can be appended directly.
            sb.Append("WHERE  COD_SS = @COD_SS ")
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Parameters.AddWithValue("@COD_SS", CodSS)
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' Closes the reader when reading or CarregaDR failed while it was still open, before
            ' the exception is converted.
            DBControl.FechaDataReader(oDR)
            oApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If oApplicationException IsNot Nothing Then Throw oApplicationException

        Return bRet

    End Function

    ''' <summary>
    ''' Looks up a link by its pair (COD_SOLICITANTE, COD_SERVICO) and fills obj as Carrega does;
    ''' the found flag comes back as a Boolean boxed in an Object. Both arguments must have values:
    ''' .Value on an empty Integer? throws InvalidOperationException inside the Try, so it surfaces
    ''' as the exception built by ExceptionInConsulta.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOServicoSolicitante, ByVal CodSolicitante As Integer?, ByVal CodServico As Integer?, ByVal Opcoes As BOOpcoes) As Object
        Dim sb As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        Opcoes.InicializaConnection(ML.Valor("TabSERVICOS_SOLICITANTESSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  COD_SOLICITANTE = @COD_SOLICITANTE ")
                oCmd.Parameters.AddWithValue("@COD_SOLICITANTE", CodSolicitante.Value)
                sb.Append("AND  COD_SERVICO = @COD_SERVICO ")
                oCmd.Parameters.AddWithValue("@COD_SERVICO", CodServico.Value)
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If oApplicationException IsNot Nothing Then Throw oApplicationException

        Return bRet

    End Function

    ''' <summary>
    ''' Fills oList with links whose COD_SS is not among the item values of oExceptionList. Both
    ''' lists are late-bound and need an Items collection. Item text is the two codes joined as
    ''' "COD_SOLICITANTE - COD_SERVICO", Value is COD_SS, and ORDER BY 2 sorts by that text.
    ''' A MaxReg of 0 or less means no TOP limit.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroServicoSolicitante, ByVal oExceptionList As Object, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0)
        Dim sb As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        Opcoes.InicializaConnection(ML.Valor("TabSERVICOS_SOLICITANTESSingular"), eGenero.Masculino)

        Dim oItem As SyleNia.ListItem
        Dim sbExcecao As StringBuilder
        Dim iExcecao As Integer

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT	")
                If MaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", MaxReg.ToString)
                End If
                ' VARCHAR(11) holds any Integer including its sign; COD_SOLICITANTE 12 and
                ' COD_SERVICO 7 give the text "12 - 7".
                sb.Append("COD_SS, CAST(COD_SOLICITANTE AS VARCHAR(11)) + ' - ' + CAST(COD_SERVICO AS VARCHAR(11)) ")
                sb.Append("FROM	SERVICOS_SOLICITANTES AS P ")

                ' MontaFiltros runs before the exception clause, so bWhere tells the block below
                ' whether to open with WHERE or continue with AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' An empty exception list adds no clause at all, rather than an empty NOT IN ().
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_SS NOT IN ( ")
                    sbExcecao = New StringBuilder
                    iExcecao = 0
                    For Each oItem In oExceptionList.Items
                        If sbExcecao.Length > 0 Then
                            sbExcecao.Append(",")
                        End If
                        ' Each excluded value gets its own numbered parameter: values 4 and 9 give
                        ' "COD_SS NOT IN ( @CodSSExcecao0,@CodSSExcecao1 )" with 4 and 9 bound.
                        ' The loop variable is typed SyleNia.ListItem, so each item must convert
                        ' to it.
                        sbExcecao.Append("@CodSSExcecao" & iExcecao.ToString)
                        oCmd.Parameters.AddWithValue("@CodSSExcecao" & iExcecao.ToString, oItem.Value)
                        iExcecao += 1
                    Next
                    sb.Append(sbExcecao.ToString)
                    sb.Append(" ) ")
                End If

                sb.Append("ORDER BY 2 ")
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                ' The list is cleared only after the query has run, so a failing query leaves the
                ' previous items in place.
                oList.Items.Clear()
                While oDR.Read
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR(1)), CStr(oDR(0))))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If oApplicationException IsNot Nothing Then Throw oApplicationException

    End Sub

    ''' <summary>
    ''' Fills oList with SERVICOS_APOIO rows as SyleNia.ListItemAtivo entries (NOME as text,
    ''' COD_SERVICO as value, ATIVO as flag), ordered by NOME through ORDER BY 2. With Dentro True
    ''' only services linked to CodSolicitante are listed; with Dentro False only services not
    ''' linked to it. A MaxReg above 0 adds TOP.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodSolicitante(ByVal oList As Object, ByVal CodSolicitante As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroServicoSolicitante, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0)
        Dim sb As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        Opcoes.InicializaConnection(ML.Valor("TabSERVICOS_SOLICITANTESSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT	")
                If MaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", MaxReg.ToString)
                End If
                sb.Append("P.COD_SERVICO, P.NOME, P.ATIVO ")
                sb.Append("FROM	SERVICOS_APOIO P ")
                ' In the Dentro branch the join comes first and its WHERE condition waits until
                ' after MontaFiltros. In the other branch the NOT IN subquery already opens the
                ' WHERE, so bWhere is set to make MontaFiltros continue with AND.
                If Dentro Then
                    sb.Append(" INNER JOIN SERVICOS_SOLICITANTES F ON P.COD_SERVICO = F.COD_SERVICO ")
                Else
                    sb.Append(" WHERE   P.COD_SERVICO NOT IN ( ")
                    sb.Append("     SELECT  COD_SERVICO ")
                    sb.Append("     FROM    SERVICOS_SOLICITANTES ")
                    sb.Append("     WHERE   COD_SOLICITANTE = @CodSolicitante ")
                    sb.Append(" ) ")
                    oCmd.Parameters.AddWithValue("@CodSolicitante", CodSolicitante)
                    bWhere = True
                End If

                ' MontaFiltros writes its conditions against alias P, which in this query is
                ' SERVICOS_APOIO.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                If Dentro Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Dentro True with no filter yields "... INNER JOIN SERVICOS_SOLICITANTES F ON
                    ' P.COD_SERVICO = F.COD_SERVICO WHERE F.COD_SOLICITANTE = @CodSolicitante
                    ' ORDER BY 2".
                    sb.Append("	F.COD_SOLICITANTE = @CodSolicitante ")
                    oCmd.Parameters.AddWithValue("@CodSolicitante", CodSolicitante)
                End If

                sb.Append("ORDER BY 2 ")
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                oList.Items.Clear()
                While oDR.Read
                    ' ATIVO is read as the third column and converted with CBool, so a NULL there
                    ' raises an error through the Catch.
                    oList.Items.Add(New SyleNia.ListItemAtivo(CStr(oDR(1)), CStr(oDR(0)), CBool(oDR(2))))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If oApplicationException IsNot Nothing Then Throw oApplicationException

    End Sub

    ''' <summary>
    ''' Works like CarregaListaFKCodSolicitante for the other side of the link. It lists
    ''' SOLICITANTES rows (NOME as text, COD_SOLICITANTE as value, ATIVO as flag) that are linked to
    ''' CodServico when Dentro is True, or not linked to it when False, ordered by NOME.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodServico(ByVal oList As Object, ByVal CodServico As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroServicoSolicitante, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0)
        Dim sb As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        Opcoes.InicializaConnection(ML.Valor("TabSERVICOS_SOLICITANTESSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT	")
                If MaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", MaxReg.ToString)
                End If
                sb.Append("S.COD_SOLICITANTE, S.NOME, S.ATIVO ")
                ' Because the FROM is built from cTabelaSolicitante, the SQL contains that exact
                ' text, and a SolicitanteAtivo filter in MontaFiltros compares S.ATIVO directly.
                sb.AppendFormat("FROM	{0} ", cTabelaSolicitante)
                If Dentro Then
                    ' In the join SERVICOS_SOLICITANTES takes alias P, so the P.* conditions from
                    ' MontaFiltros apply to the link rows.
                    sb.Append(" INNER JOIN SERVICOS_SOLICITANTES P ON P.COD_SOLICITANTE = S.COD_SOLICITANTE ")
                Else
                    sb.Append(" WHERE   S.COD_SOLICITANTE NOT IN ( ")
                    sb.Append("     SELECT  COD_SOLICITANTE ")
                    sb.Append("     FROM    SERVICOS_SOLICITANTES ")
                    sb.Append("     WHERE   COD_SERVICO = @CodServico ")
                    sb.Append(" ) ")
                    oCmd.Parameters.AddWithValue("@CodServico", CodServico)
                    ' The subquery already opened the WHERE clause, so later conditions must start
                    ' with AND.
                    bWhere = True
                End If

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                If Dentro Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SERVICO = @CodServico ")
                    oCmd.Parameters.AddWithValue("@CodServico", CodServico)
                End If

                sb.Append("ORDER BY 2 ")
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                oList.Items.Clear()
                While oDR.Read
                    oList.Items.Add(New SyleNia.ListItemAtivo(CStr(oDR(1)), CStr(oDR(0)), CBool(oDR(2))))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If oApplicationException IsNot Nothing Then Throw oApplicationException

    End Sub

    ''' <summary>
    ''' Makes the stored services of CodSolicitante match the COD_SERVICO values in oList. Stored
    ''' links missing from the list are removed, list values not yet stored are saved as new links,
    ''' and matching links are left as they are. The current links are read into a scratch ListBox
    ''' through CarregaListaFKCodSolicitante. Both value sets are sorted, and one merge pass decides
    ''' each action, with the same Opcoes passed to every nested call.
    ''' </summary>
    Public Shared Sub SalvaListaCodSolicitante(ByVal oList As Object, ByVal CodSolicitante As Integer?, ByVal Opcoes As BOOpcoes)
        Dim oApplicationException As ApplicationException = Nothing
        Dim oListBox As New Windows.Forms.ListBox
        Dim oManip As ArrayList
        Dim oItem As SyleNia.ListItem
        Dim aList() As Integer
        Dim aListBox() As Integer
        Dim iList As Integer = 0
        Dim iListBox As Integer = 0
        Dim bEncontrado As Boolean = False

        Opcoes.InicializaConnection(ML.Valor("TabSERVICOS_SOLICITANTESSingular"), eGenero.Masculino)

        Dim oSolicitante As BOServicoSolicitante

        ' Read before IniciaTransacao. When it is True this method neither commits nor finalizes
        ' the connection, and both are left to the caller.
        Dim bTExterna As Boolean = Opcoes.bTExterna

        Try

            Opcoes.IniciaTransacao()

            'carrega a lista base
            CarregaListaFKCodSolicitante(oListBox, CodSolicitante, True, Nothing, Opcoes)

            'carrega o arraylisbox
            oManip = New ArrayList
            ' Values are read through late binding and converted with CInt. ArrayList.Sort orders
            ' them ascending so the merge below walks each array only once.
            For Each oItem In oListBox.Items
                oManip.Add(CInt(oItem.Value))
            Next
            oManip.Sort()
            aListBox = CType(oManip.ToArray(GetType(Integer)), Integer())

            'carrega o arraylist
            oManip = New ArrayList
            ' oList must expose Items whose entries convert to SyleNia.ListItem and whose Value
            ' converts to Integer; an empty list leaves aList empty, and the trailing loop then
            ' removes every stored link.
            For Each oItem In oList.Items
                oManip.Add(CInt(oItem.Value))
            Next
            oManip.Sort()
            aList = CType(oManip.ToArray(GetType(Integer)), Integer())

            'compara as duas listas
            While iList < aList.Length()
                bEncontrado = False
                ' Stored [2, 5, 7] and desired [3, 5] work out as follows. For 3, stored 2 is
                ' smaller, so link 2 is removed; stored 5 is larger, so the loop exits without
                ' advancing and 3 is saved. For 5, the stored 5 matches and the stored index moves
                ' past it. The trailing loop then removes 7.
                While (Not bEncontrado And iListBox < aListBox.Length())
                    ' Exit While leaves iListBox where it is, so the larger stored value is
                    ' compared again with the next desired value.
                    If aList(iList) < aListBox(iListBox) Then
                        'novo registro
                        Exit While
                    ElseIf aList(iList) = aListBox(iListBox) Then
                        'registro coincidente
                        bEncontrado = True
                    Else
                        'achou excecao na antiga lista - remove
                        oSolicitante = New BOServicoSolicitante()
                        ' The row is reloaded by its pair to obtain its COD_SS before removal; if
                        ' it is not found, nothing is removed.
                        If oSolicitante.CarregaAK1(CodSolicitante, aListBox(iListBox), Opcoes) Then
                            oSolicitante.Remove(Opcoes)
                        End If
                    End If
                    ' This also runs after a match, so a matched stored value is used up. A value
                    ' repeated in oList therefore finds no partner the second time and is saved
                    ' again.
                    iListBox += 1
                End While
                ' Not found means the stored values ran out or the next stored value is larger, so
                ' the desired value is new.
                If Not bEncontrado Then
                    oSolicitante = New BOServicoSolicitante()
                    'grava novo registro
                    oSolicitante.CodSolicitante = CodSolicitante
                    oSolicitante.CodServico = aList(iList)
                    oSolicitante.Salva(Opcoes)
                End If
                iList = iList + 1
            End While
            ' Removes stored values larger than the last desired value.
            While iListBox < aListBox.Length()
                oSolicitante = New BOServicoSolicitante()
                If oSolicitante.CarregaAK1(CodSolicitante, aListBox(iListBox), Opcoes) Then
                    oSolicitante.Remove(Opcoes)
                End If
                iListBox += 1
            End While

            If Not bTExterna Then
                Opcoes.CommitTransacao(True)
            End If

        Catch ex As Exception
            ' The error is converted and rethrown at once, so the commit is skipped; Finally still
            ' finalizes the connection when there is no outer transaction.
            oApplicationException = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmServicosSolicitantes2COLCOD_SS")
            Throw oApplicationException
        Finally
            If Not bTExterna Then
                Opcoes.FinalizaConnection(True)
            End If
        End Try

        If oApplicationException IsNot Nothing Then Throw oApplicationException

    End Sub


    ''' <summary>
    ''' Runs the same merge as SalvaListaCodSolicitante with the roles swapped. oList holds the
    ''' COD_SOLICITANTE values that CodServico should be linked to, and the stored set comes from
    ''' CarregaListaFKCodServico.
    ''' </summary>
    Public Shared Sub SalvaListaCodServico(ByVal oList As Object, ByVal CodServico As Integer?, ByVal Opcoes As BOOpcoes)
        Dim oApplicationException As ApplicationException = Nothing
        Dim oListBox As New Windows.Forms.ListBox
        Dim oManip As ArrayList
        Dim oItem As SyleNia.ListItem
        Dim aList() As Integer
        Dim aListBox() As Integer
        Dim iList As Integer = 0
        Dim iListBox As Integer = 0
        Dim bEncontrado As Boolean = False

        Opcoes.InicializaConnection(ML.Valor("TabSERVICOS_SOLICITANTESSingular"), eGenero.Masculino)

        Dim oSolicitante As BOServicoSolicitante

        Dim bTExterna As Boolean = Opcoes.bTExterna

        Try

            Opcoes.IniciaTransacao()

            'carrega a lista base
            CarregaListaFKCodServico(oListBox, CodServico, True, Nothing, Opcoes)

            'carrega o arraylisbox
            oManip = New ArrayList
            For Each oItem In oListBox.Items
                oManip.Add(CInt(oItem.Value))
            Next
            oManip.Sort()
            aListBox = CType(oManip.ToArray(GetType(Integer)), Integer())

            'carrega o arraylist
            oManip = New ArrayList
            For Each oItem In oList.Items
                oManip.Add(CInt(oItem.Value))
            Next
            oManip.Sort()
            aList = CType(oManip.ToArray(GetType(Integer)), Integer())

            'compara as duas listas
            While iList < aList.Length()
                bEncontrado = False
                While (Not bEncontrado And iListBox < aListBox.Length())
                    If aList(iList) < aListBox(iListBox) Then
                        'novo registro
                        Exit While
                    ElseIf aList(iList) = aListBox(iListBox) Then
                        'registro coincidente
                        bEncontrado = True
                    Else
                        'achou excecao na antiga lista - remove
                        oSolicitante = New BOServicoSolicitante()
                        ' The pair is passed as (solicitante, service), so the stored value goes
                        ' first here.
                        If oSolicitante.CarregaAK1(aListBox(iListBox), CodServico, Opcoes) Then
                            oSolicitante.Remove(Opcoes)
                        End If
                    End If
                    iListBox += 1
                End While
                If Not bEncontrado Then
                    oSolicitante = New BOServicoSolicitante()
                    'grava novo registro
                    oSolicitante.CodServico = CodServico
                    oSolicitante.CodSolicitante = aList(iList)
                    oSolicitante.Salva(Opcoes)
                End If
                iList = iList + 1
            End While
            While iListBox < aListBox.Length()
                oSolicitante = New BOServicoSolicitante()
                If oSolicitante.CarregaAK1(aListBox(iListBox), CodServico, Opcoes) Then
                    oSolicitante.Remove(Opcoes)
                End If
                iListBox += 1
            End While

            If Not bTExterna Then
                Opcoes.CommitTransacao(True)
            End If

        Catch ex As Exception
            oApplicationException = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmServicosSolicitantes2COLCOD_SS")
            Throw oApplicationException
        Finally
            If Not bTExterna Then
                Opcoes.FinalizaConnection(True)
            End If
        End Try

        If oApplicationException IsNot Nothing Then Throw oApplicationException

    End Sub

    ''' <summary>
    ''' Appends one condition for each filter field that has a value and binds a parameter of the
    ''' same name to oCmd. The first condition opens with WHERE when bWhere is False, and each later
    ''' one starts with AND. bWhere is ByRef, so the caller learns whether a WHERE was written and
    ''' can chain its own conditions after it. A Nothing Filtro adds nothing. Conditions use alias P
    ''' (and S for ATIVO), which the caller's FROM must supply.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroServicoSolicitante, ByRef sb As StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If (Filtro.CodSolicitante.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SOLICITANTE = @CodSolicitante ")
                oCmd.Parameters.AddWithValue("@CodSolicitante", Filtro.CodSolicitante.Value)
            End If
            If (Filtro.CodSolicitanteI.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SOLICITANTE >= @CodSolicitanteI ")
                oCmd.Parameters.AddWithValue("@CodSolicitanteI", Filtro.CodSolicitanteI.Value)
            End If
            If (Filtro.CodSolicitanteF.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SOLICITANTE <= @CodSolicitanteF ")
                oCmd.Parameters.AddWithValue("@CodSolicitanteF", Filtro.CodSolicitanteF.Value)
            End If

            If (Filtro.CodSs.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SS = @CodSS ")
                oCmd.Parameters.AddWithValue("@CodSS", Filtro.CodSs.Value)
            End If
            If (Filtro.CodSsI.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SS >= @CodSSI ")
                oCmd.Parameters.AddWithValue("@CodSSI", Filtro.CodSsI.Value)
            End If
            If (Filtro.CodSsF.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SS <= @CodSSF ")
                oCmd.Parameters.AddWithValue("@CodSSF", Filtro.CodSsF.Value)
            End If
            If (Filtro.CodServico.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SERVICO = @CodServico ")
                oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico.Value)
            End If
            If (Filtro.CodServicoI.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SERVICO >= @CodServicoI ")
                oCmd.Parameters.AddWithValue("@CodServicoI", Filtro.CodServicoI.Value)
            End If
            If (Filtro.CodServicoF.HasValue) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")

                End If
                sb.Append("	P.COD_SERVICO <= @CodServicoF ")
                oCmd.Parameters.AddWithValue("@CodServicoF", Filtro.CodServicoF.Value)
            End If

            If Filtro.SolicitanteAtivo.HasValue = True Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The form is chosen from the SQL text built so far. The FROM of
                ' CarregaListaFKCodServico contains cTabelaSolicitante, so S.ATIVO is compared
                ' directly. The FROM in Existe, "SERVICOS_SOLICITANTES P", has an underscore where
                ' the space would be, so there the condition becomes a subquery on SOLICITANTES.
                If sb.ToString.Contains(cTabelaSolicitante) Then
                    sb.Append("	S.ATIVO = @SolicitanteAtivo ")
                Else
                    sb.Append(" P.COD_SOLICITANTE IN ( SELECT COD_SOLICITANTE FROM SOLICITANTES WHERE ATIVO = @SolicitanteAtivo) ")
                End If
                oCmd.Parameters.AddWithValue("@SolicitanteAtivo", Filtro.SolicitanteAtivo.Value)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Column list shared by Carrega and CarregaAK1. CarregaDR reads these columns by name, so all
    ''' three must stay in the select.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        sb.Append("SELECT	COD_SS ")
        sb.Append("	,COD_SERVICO ")
        sb.Append("	,COD_SOLICITANTE ")
        sb.Append("FROM	SERVICOS_SOLICITANTES ")

        SqlSelect = sb.ToString
    End Function

    ''' <summary>
    ''' Copies the three columns into obj's backing fields and maps DBNull to an empty Integer?, so
    ''' a NULL column clears any earlier value in obj.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOServicoSolicitante)
        If oDR.Item("COD_SOLICITANTE") IsNot System.DBNull.Value Then
            obj._CodSolicitante = CType(oDR.Item("COD_SOLICITANTE"), Integer?)
        Else
            obj._CodSolicitante = Nothing
        End If
        If oDR.Item("COD_SS") IsNot System.DBNull.Value Then
            obj._CodSs = CType(oDR.Item("COD_SS"), Integer?)
        Else
            obj._CodSs = Nothing
        End If
        If oDR.Item("COD_SERVICO") IsNot System.DBNull.Value Then
            obj._CodServico = CType(oDR.Item("COD_SERVICO"), Integer?)
        Else
            obj._CodServico = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Inserts obj when _CodSs is empty and updates it otherwise, then applies the same change to
    ''' the history table, all inside the transaction started here. A zero row count from any
    ''' statement is turned into an exception by ExceptionInExecuteNonQuery, and control jumps to
    ''' Fim. Leaving the Try this way still runs Finally, so no commit happens and the connection is
    ''' finalized before the throw.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOServicoSolicitante, ByVal Opcoes As BOOpcoes)

        Dim bInsert As Boolean
        Dim oApplicationException As ApplicationException = Nothing
        Dim iRet As Integer

        Opcoes.InicializaConnection(ML.Valor("TabSERVICOS_SOLICITANTESSingular"), eGenero.Masculino)
        ' As in SalvaListaCodSolicitante, an outer transaction skips both the commit and
        ' FinalizaConnection here.
        Dim bTExterna As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand
                ' With the linked server in use, XACT_ABORT is turned on first, and a result of 0
                ' from that statement is treated as a failure.
                If DBControl.UtilizarLinkServer Then
                    iRet = Opcoes.ExecutaNonQuery(oCmd, "SET XACT_ABORT ON")
                    If iRet = 0 Then
                        oApplicationException = Opcoes.ExceptionInExecuteNonQuery(New System.ApplicationException(""), eMetodoDaException.UtilizarLinkServer)
                        GoTo Fim
                    End If
                End If

                Dim sb As New StringBuilder
                Dim sTabelaHistorico As String

                With oCmd
                    ' The presence of _CodSs chooses the statement. An object loaded by Carrega
                    ' has it and is updated; a new object has Nothing and is inserted, and the
                    ' database assigns COD_SS.
                    If obj._CodSs.HasValue Then
                        sb.Append("UPDATE SERVICOS_SOLICITANTES SET ")
                        sb.Append("	COD_SOLICITANTE = @COD_SOLICITANTE ")
                        sb.Append("	,COD_SERVICO = @COD_SERVICO ")
                        sb.Append("WHERE	COD_SS = @COD_SS ")
                    Else
                        bInsert = True
                        sb.Append("INSERT INTO SERVICOS_SOLICITANTES( ")
                        sb.Append("	COD_SOLICITANTE ")
                        sb.Append("	,COD_SERVICO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_SOLICITANTE ")
                        sb.Append("	,@COD_SERVICO ")
                        sb.Append(") ")
                    End If
                    ParametrosSqlCommand(oCmd, obj)
                    iRet = Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
                    If iRet = 0 Then
                        oApplicationException = Opcoes.ExceptionInExecuteNonQuery(New System.ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        GoTo Fim
                    End If
                End With

                If DBControl.UtilizarLinkServer Then
                    ' The history target is SAPH_Historico.<UserDW>.dbo.SERVICOS_SOLICITANTES
                    ' through the linked server, otherwise <UserDW>.dbo.SERVICOS_SOLICITANTES.
                    sTabelaHistorico = String.Format("SAPH_Historico.{0}.dbo.SERVICOS_SOLICITANTES", DBControl.UserDW)
                Else
                    sTabelaHistorico = String.Format("{0}.dbo.SERVICOS_SOLICITANTES", DBControl.UserDW)
                End If

                sb = New StringBuilder
                If bInsert Then
                    ' Parameters are cleared and rebuilt after the identity is read, so @COD_SS
                    ' now carries the new key. Inserting solicitante 5 and service 9 binds only
                    ' @COD_SOLICITANTE and @COD_SERVICO at first. If @@IDENTITY returns 42, the
                    ' history insert binds @COD_SS 42 together with 5 and 9.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodSs = CInt(oCmd.ExecuteScalar())
                    sb.Append(String.Format("INSERT INTO {0}(COD_SS, COD_SOLICITANTE, COD_SERVICO ", sTabelaHistorico))
                    sb.Append(") VALUES ( ")
                    sb.Append("	@COD_SS ")
                    sb.Append("	,@COD_SOLICITANTE ")
                    sb.Append("	,@COD_SERVICO ")
                    sb.Append(") ")
                Else
                    ' The update branch clears the parameters too, so ParametrosSqlCommand can add
                    ' the same names again.
                    oCmd.Parameters.Clear()
                    sb.Append(String.Format("UPDATE {0} SET ", sTabelaHistorico))
                    sb.Append("	COD_SOLICITANTE = @COD_SOLICITANTE ")
                    sb.Append("	,COD_SERVICO = @COD_SERVICO ")
                    sb.Append("WHERE	COD_SS = @COD_SS ")
                End If
                ParametrosSqlCommand(oCmd, obj)
                oCmd.CommandText = sb.ToString
                iRet = Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
                If iRet = 0 Then
                    oApplicationException = Opcoes.ExceptionInExecuteNonQuery(New System.ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                    GoTo Fim
                End If
            End Using

            If Not bTExterna Then
                Opcoes.CommitTransacao(True)
            End If

        Catch ex As Exception
            oApplicationException = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmServicosSolicitantes2COLCOD_SS")
            Throw oApplicationException
        Finally
            ' On a failed insert the key read from @@IDENTITY is reset, so obj counts as new again
            ' and a later Salva inserts instead of updating.
            If bInsert AndAlso oApplicationException IsNot Nothing Then obj._CodSs = Nothing
            If Not bTExterna Then
                Opcoes.FinalizaConnection(True)
            End If
        End Try
Fim:
        If oApplicationException IsNot Nothing Then Throw oApplicationException

    End Sub

    ''' <summary>
    ''' Deletes the link with obj's COD_SS from SERVICOS_SOLICITANTES and then from the history
    ''' table chosen as in Salva, in one transaction. _CodSs must have a value; otherwise .Value
    ''' throws inside the Try. The row counts of the two deletes are not checked, so removing an
    ''' absent row completes without error. Failures are converted by ExceptionInExclusao and thrown
    ''' after FinalizaConnection, which sits after the Fim label and not in a Finally.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOServicoSolicitante, ByVal Opcoes As BOOpcoes)
        Dim oApplicationException As ApplicationException = Nothing

        Opcoes.InicializaConnection(ML.Valor("TabSERVICOS_SOLICITANTESSingular"), eGenero.Masculino)
        Dim bTExterna As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand
                If DBControl.UtilizarLinkServer Then
                    Dim iRet As Integer
                    iRet = Opcoes.ExecutaNonQuery(oCmd, "SET XACT_ABORT ON")
                    If iRet = 0 Then
                        oApplicationException = Opcoes.ExceptionInExecuteNonQuery(New System.ApplicationException(""), eMetodoDaException.UtilizarLinkServer)
                        GoTo Fim
                    End If
                End If

                Dim sb As New StringBuilder
                sb.Append("DELETE FROM SERVICOS_SOLICITANTES ")
                sb.Append("WHERE	COD_SS = @COD_SS ")

                oCmd.Parameters.AddWithValue("@COD_SS", obj._CodSs.Value)

                Opcoes.ExecutaNonQuery(oCmd, sb.ToString)

                sb = New StringBuilder
                If DBControl.UtilizarLinkServer Then
                    sb.Append(String.Format("DELETE FROM {1} WHERE COD_SS = {0} ", obj._CodSs.Value, String.Format("SAPH_Historico.{0}.dbo.SERVICOS_SOLICITANTES", DBControl.UserDW)))
                Else
                    sb.Append(String.Format("DELETE FROM {1} WHERE COD_SS = {0} ", obj._CodSs.Value, String.Format("{0}.dbo.SERVICOS_SOLICITANTES", DBControl.UserDW)))
                End If
                ' The command still holds @COD_SS from the first delete, while the history
                ' statement carries the key in its text.
                Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
            End Using

            If Not bTExterna Then
                Opcoes.CommitTransacao(True)
            End If

        Catch ex As Exception
            oApplicationException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
        End Try
Fim:
        If Not bTExterna Then
            Opcoes.FinalizaConnection(True)
        End If
        If oApplicationException IsNot Nothing Then Throw oApplicationException

    End Sub

    ''' <summary>
    ''' Returns True when at least one link matches Filtro, and TOP 1 limits the read to a single
    ''' row. With a Nothing Filtro no WHERE is written, so it reports whether the table has any row
    ''' at all.
    ''' </summary>
    Public Shared Function Existe(ByVal Filtro As FiltroServicoSolicitante, ByVal Opcoes As BOOpcoes) As Boolean
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRet As Boolean = False
        Dim bWhere As Boolean = False

        Opcoes.InicializaConnection(ML.Valor("TabSERVICOS_SOLICITANTESSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                Dim sb As New StringBuilder
                sb.Append("SELECT TOP 1 P.COD_SERVICO ")
                sb.Append("FROM SERVICOS_SOLICITANTES P ")

                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                If oDR.Read Then
                    bRet = True
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If oApplicationException IsNot Nothing Then Throw oApplicationException

        Return bRet

    End Function
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOServicoSolicitante)
        If obj._CodSs.HasValue Then
            oCmd.Parameters.AddWithValue("@COD_SS", obj._CodSs.Value)
        End If

        If obj._CodSolicitante Is Nothing Then
            oCmd.Parameters.Add("@COD_SOLICITANTE", SqlDbType.Int)
            oCmd.Parameters("@COD_SOLICITANTE").Value = DBNull.Value
        Else
            oCmd.Parameters.AddWithValue("@COD_SOLICITANTE", obj._CodSolicitante.Value)
        End If
        If obj._CodServico Is Nothing Then
            oCmd.Parameters.Add("@COD_SERVICO", SqlDbType.Int)
            oCmd.Parameters("@COD_SERVICO").Value = DBNull.Value
        Else
            oCmd.Parameters.AddWithValue("@COD_SERVICO", obj._CodServico.Value)
        End If
    End Sub
End Class
