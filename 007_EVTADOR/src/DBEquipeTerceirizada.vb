' Reads and writes rows of EQUIPES_TERCEIRIZADAS, the table that links EQUIPES to TERCEIRIZADAS,
' and fills BOEquipeTerceirizada objects or list controls from them. Every method either opens its
' own connection through DBControl.GetDBConnection when Trans is Nothing, or runs on
' Trans.Connection inside the caller's transaction and then leaves that connection open. Errors
' are wrapped in an ApplicationException, and most methods hold it until any connection they
' opened is released. SqlSelect, MontaFiltros and CarregaDR are shared by the loaders, so a query
' built from SqlSelect must keep the alias P and all three columns that CarregaDR reads.
' SalvaListaCodTerceirizada uses the list loader, CarregaArray and the business object's
' Salva/Remove in one transaction to make the stored links match a list.
Imports TeldeRex

Public Class DBEquipeTerceirizada

#Region "Métodos de Carga"
    ''' <summary>
    ''' Loads a single link by its key into obj and returns True only when a row came back. When no
    ''' row matches, obj keeps whatever values it already had.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOEquipeTerceirizada, ByVal CodEquipeTerceirizada As Integer, ByVal Optional Trans As Object = Nothing) As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim eAppException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRecordExists As Boolean = False

        ' Trans is typed Object, so Trans.Connection and the later assignment to oCmd.Transaction
        ' are resolved late-bound at run time. An argument without those members fails only when
        ' these lines run.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)

            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)
            End Try

        Else
            ' A borrowed connection belongs to the caller, which is why the release further down
            ' is skipped when Trans is given.
            oConn = Trans.Connection

        End If

        Try
            sb = New Text.StringBuilder
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_EQUIPE_TERCEIRIZADA = @COD_EQUIPE_TERCEIRIZADA ")

            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_EQUIPE_TERCEIRIZADA", CodEquipeTerceirizada)

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                ' Only the first row is read, and COD_EQUIPE_TERCEIRIZADA is the key in the WHERE
                ' clause, so at most one row is expected.
                If (oDR.Read) Then
                    bRecordExists = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' The exception is stored instead of thrown so that an owned connection is still
            ' released before it leaves the method.
            DBControl.FechaDataReader(oDR)
            eAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)

        End Try


        ' Only a connection this method opened itself is released here.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        ' The error is thrown after the release so that neither path leaks the pooled connection.
        If eAppException IsNot Nothing Then
            Throw eAppException
        End If

        Return bRecordExists
    End Function

    ''' <summary>
    ''' Returns every link that matches Filtro, optionally capped at nMaxReg rows. No match gives an
    ''' empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEquipeTerceirizada, ByVal Optional nMaxReg As Integer = 0, ByVal Optional Trans As Object = Nothing) As BOEquipeTerceirizada()
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim eAppException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim bFirst As Boolean = False
        ' An untyped ArrayList collects the objects, and the ToArray call at the end converts them
        ' to a typed array.
        Dim ArrayList As New ArrayList
        Dim BaseObject As BOEquipeTerceirizada

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)

            Catch ex As Exception
                Throw New ApplicationException("Equipe/Terceirizada: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            oCmd = New SqlClient.SqlCommand()

            Try
                sb = New Text.StringBuilder
                sb.Append(SqlSelect())

                ' The TOP clause is added by text replacement, so this must run before
                ' MontaFiltros appends anything. At this point the builder holds only SqlSelect's
                ' single "SELECT". For example, nMaxReg = 10 turns it into "SELECT TOP 10"
                ' followed by the column list, while 0 or a negative value leaves the query
                ' unlimited.
                If (nMaxReg > 0) Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' bFirst starts False, so the first active filter writes WHERE and any later one
                ' writes AND.
                MontaFiltros(Filtro, sb, oCmd, bFirst)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                Do While oDR.Read
                    BaseObject = New BOEquipeTerceirizada()
                    CarregaDR(oDR, BaseObject)
                    ArrayList.Add(BaseObject)
                Loop
                oDR.Close()
                oDR = Nothing

            Finally
                ' The command is disposed here whether the read succeeds or fails, and any failure
                ' then continues to the outer Catch.
                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                End If
            End Try

        Catch ex As Exception
            ' The reader is closed on failure, and the error is held until the connection is
            ' released.
            DBControl.FechaDataReader(oDR)
            eAppException = New ApplicationException("Erro durante a carga do array de Equipe Terceirizada. ", ex)

        End Try


        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If eAppException IsNot Nothing Then
            Throw eAppException
        End If

        ' The loop added only BOEquipeTerceirizada instances, so the cast to the typed array
        ' holds.
        Return CType(ArrayList.ToArray(GetType(BOEquipeTerceirizada)), BOEquipeTerceirizada())
    End Function

    ''' <summary>
    ''' Looks up a link by COD_EQUIPE alone and loads the first row into obj. The result is a
    ''' Boolean boxed as Object. UseDB chooses the database only when the method opens its own
    ''' connection.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOEquipeTerceirizada _
                                , ByVal CodEquipe As System.Nullable(Of System.Int32) _
                                , ByVal Optional Trans As Object = Nothing _
                                , ByVal Optional UseDB As eDatabases = eDatabases.Producao) As Object
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim eAppException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim bRecordExists As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)

            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)
            End Try

        Else
            oConn = Trans.Connection

        End If

        Try
            oCmd = New SqlClient.SqlCommand()

            Try
                sb = New Text.StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  COD_EQUIPE = @COD_EQUIPE ")

                ' CodEquipe.Value throws when CodEquipe has no value. That happens inside the Try,
                ' so it surfaces as the wrapped load error.
                oCmd.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe.Value)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                ' COD_EQUIPE is not the table key and the query has no ORDER BY. If several rows
                ' share the code, which one is loaded first is up to the database.
                If (oDR.Read) Then
                    bRecordExists = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            Finally
                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                End If
            End Try


        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            eAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)

        End Try


        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If eAppException IsNot Nothing Then
            Throw eAppException
        End If

        Return bRecordExists
    End Function

    ''' <summary>
    ''' Fills oList with links, skipping any whose key appears in oExceptionList's items. Both lists
    ''' are typed Object and reached late-bound through .Items.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object _
                                , ByVal Filtro As FiltroEquipeTerceirizada _
                                , ByVal oExceptionList As Object _
                                , ByVal Optional nMaxReg As Integer = 0 _
                                , ByVal Optional Trans As Object = Nothing _
                                , ByVal Optional UseDB As eDatabases = eDatabases.Producao)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim eAppException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim bWhere As Boolean = False


        If Trans Is Nothing Then
            Try
                ' UseDB picks the database here and in CarregaAK1. The other loaders always use Producao.
                oConn = DBControl.GetDBConnection(UseDB)

            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If


        Try
            oCmd = New SqlClient.SqlCommand

            Try
                sb = New Text.StringBuilder
                sb.Append("SELECT	")
                If (nMaxReg > 0) Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' The second column is a display string built from the two codes. For example,
                ' COD_EQUIPE 12 and COD_TERCEIRIZADA 7 become "12 - 7".
                sb.Append("COD_EQUIPE_TERCEIRIZADA, CAST(COD_EQUIPE AS VARCHAR(11)) + ' - ' + CAST(COD_TERCEIRIZADA AS VARCHAR(11)) ")
                sb.Append("FROM	EQUIPES_TERCEIRIZADAS AS P ")
                ' The filters refer to alias P, which here is EQUIPES_TERCEIRIZADAS. bWhere then
                ' tells the exclusion block below whether a WHERE already exists.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' The exclusion clause is added only when the exception list has at least one
                ' item. An empty list would otherwise produce "NOT IN ( )".
                If (oExceptionList IsNot Nothing) AndAlso (oExceptionList.Items.Count > 0) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append(" COD_EQUIPE_TERCEIRIZADA NOT IN ( ")
                    Dim oExceptionIds As New Text.StringBuilder
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If oExceptionIds.Length > 0 Then
                            oExceptionIds.Append(",")
                        End If

                        ' Each item value goes through CInt before being joined into the SQL text.
                        ' Values "4" and "9" give "NOT IN ( 4,9 )". A non-numeric value makes CInt
                        ' throw, which is reported as the list-load error.
                        oExceptionIds.Append(CInt(oItem.Value))
                    Next
                    sb.Append(oExceptionIds.ToString)
                    sb.Append(" ) ")
                End If

                ' ORDER BY 2 sorts on the concatenated text, so the order is by string, not by
                ' number. For example, "10 - 1" comes before "9 - 1".
                sb.Append("ORDER BY 2 ")


                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                ' The list is cleared only after ExecuteReader succeeds, so a failing query leaves
                ' the previous items in place.
                oList.Items.Clear()
                Do While oDR.Read
                    ' The key column is passed second. SalvaListaCodTerceirizada reads that same
                    ' position back through ListItem.Value.
                    oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                Loop
                oDR.Close()
                oDR = Nothing

            Finally
                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            eAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabEQUIPES_TERCEIRIZADASPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If eAppException IsNot Nothing Then
            Throw eAppException
        End If

    End Sub

    ''' <summary>
    ''' Fills oList with TERCEIRIZADAS rows, ordered by NOME, that are linked to CodEquipe when
    ''' Dentro is True and not linked when it is False. Filter conditions resolve against alias P,
    ''' which here is TERCEIRIZADAS.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodEquipe(ByVal oList As Object _
                                , ByVal CodEquipe As System.Nullable(Of System.Int32) _
                                , ByVal Dentro As Boolean _
                                , ByVal Filtro As FiltroEquipeTerceirizada _
                                , ByVal Optional nMaxReg As Integer = 0 _
                                , ByVal Optional Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim eAppException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)

            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            oCmd = New SqlClient.SqlCommand

            Try
                sb = New Text.StringBuilder
                sb.Append("SELECT	")
                If (nMaxReg > 0) Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("P.COD_TERCEIRIZADA, P.NOME ")
                sb.Append("FROM	TERCEIRIZADAS P ")

                ' The JOIN must come before any WHERE, so when Dentro is True the condition on
                ' CodEquipe is added only after MontaFiltros. With Filtro Nothing, the query ends
                ' "INNER JOIN ... WHERE F.COD_EQUIPE = @CodEquipe ORDER BY 2".
                If Dentro Then
                    sb.Append(" INNER JOIN EQUIPES_TERCEIRIZADAS F    ON P.COD_TERCEIRIZADA = F.COD_TERCEIRIZADA ")
                Else
                    ' The NOT IN subquery already opens the WHERE clause. Setting bWhere makes
                    ' MontaFiltros join its conditions with AND.
                    sb.Append(" WHERE   P.COD_TERCEIRIZADA NOT IN ( ")
                    sb.Append("     SELECT  COD_TERCEIRIZADA ")
                    sb.Append("     FROM    EQUIPES_TERCEIRIZADAS ")
                    sb.Append("     WHERE   COD_EQUIPE = @CodEquipe ")
                    sb.Append(" ) ")
                    oCmd.Parameters.AddWithValue("@CodEquipe", CodEquipe)
                    bWhere = True
                End If

                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' Each branch adds @CodEquipe exactly once.
                If (Dentro) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	F.COD_EQUIPE = @CodEquipe ")
                    oCmd.Parameters.AddWithValue("@CodEquipe", CodEquipe)
                End If

                sb.Append("ORDER BY 2 ")


                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                oList.Items.Clear()
                Do While oDR.Read
                    ' NOME goes through Convert.ToString for the display text, and the code column
                    ' goes in the second position.
                    oList.Items.Add(New SyleNia.ListItem(Convert.ToString(oDR(1)), oDR(0)))
                Loop
                oDR.Close()
                oDR = Nothing

            Finally
                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                End If
            End Try

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            eAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabEQUIPES_TERCEIRIZADASPlural")), ex)

        End Try


        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If eAppException IsNot Nothing Then
            Throw eAppException
        End If

    End Sub

    ''' <summary>
    ''' Mirror of CarregaListaFKCodEquipe, with the roles swapped. It lists EQUIPES, ordered by
    ''' NOME, that are linked or not linked to CodTerceirizada, and here alias P is EQUIPES.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodTerceirizada(ByVal oList As Object _
                                , ByVal CodTerceirizada As System.Nullable(Of System.Int32) _
                                , ByVal Dentro As Boolean _
                                , ByVal Filtro As FiltroEquipeTerceirizada _
                                , ByVal Optional nMaxReg As Integer = 0 _
                                , ByVal Optional Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim eAppException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim oCmd As SqlClient.SqlCommand
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)

            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            oCmd = New SqlClient.SqlCommand

            Try
                sb = New Text.StringBuilder
                sb.Append("SELECT	")
                If (nMaxReg > 0) Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("P.COD_EQUIPE, P.NOME ")
                sb.Append("FROM	EQUIPES P ")

                ' As in the CodEquipe version, Dentro joins first and adds its condition after the
                ' filters, while the other branch opens WHERE with the NOT IN subquery.
                If Dentro Then
                    sb.Append(" INNER JOIN EQUIPES_TERCEIRIZADAS F    ON P.COD_EQUIPE = F.COD_EQUIPE ")
                Else
                    sb.Append(" WHERE   P.COD_EQUIPE NOT IN ( ")
                    sb.Append("     SELECT  COD_EQUIPE ")
                    sb.Append("     FROM    EQUIPES_TERCEIRIZADAS ")
                    sb.Append("     WHERE   COD_TERCEIRIZADA = @CodTerceirizada ")
                    sb.Append(" ) ")
                    oCmd.Parameters.AddWithValue("@CodTerceirizada", CodTerceirizada)
                    bWhere = True
                End If

                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' This is the only place @CodTerceirizada is added when Dentro is True.
                If (Dentro) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	F.COD_TERCEIRIZADA = @CodTerceirizada ")
                    oCmd.Parameters.AddWithValue("@CodTerceirizada", CodTerceirizada)
                End If

                sb.Append("ORDER BY 2 ")


                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                oList.Items.Clear()
                Do While oDR.Read
                    oList.Items.Add(New SyleNia.ListItem(Convert.ToString(oDR(1)), oDR(0)))
                Loop
                oDR.Close()
                oDR = Nothing

            Finally
                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                End If
            End Try

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            eAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabEQUIPES_TERCEIRIZADASPlural")), ex)

        End Try


        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If eAppException IsNot Nothing Then
            Throw eAppException
        End If

    End Sub

    ''' <summary>
    ''' Makes the stored links for CodTerceirizada match the team codes in oList, inside one
    ''' transaction it always opens itself. It deletes links to codes that are no longer listed and
    ''' inserts the newly listed ones. Codes present in both are left untouched.
    ''' </summary>
    Public Shared Sub SalvaListaCodTerceirizada(ByVal oList As Object _
                                , ByVal CodTerceirizada As System.Nullable(Of System.Int32))

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim eAppException As ApplicationException = Nothing
        ' The ListBox only holds the items that CarregaListaFKCodTerceirizada fills in. It is
        ' never shown.
        Dim oExistingList As New System.Windows.Forms.ListBox
        Dim oTrans As SqlClient.SqlTransaction = Nothing
        Dim ArrayList As ArrayList
        Dim oItem As SyleNia.ListItem
        Dim ArrayListaExistente() As Integer
        Dim ArrayListaAtualizada() As Integer
        Dim nPosicao1, nPosicao2 As Integer
        Dim bAchou As Boolean
        Dim BaseObject As BOEquipeTerceirizada
        nPosicao1 = 0
        nPosicao2 = 0
        bAchou = False

        Try
            oConn = DBControl.GetDBConnection(eDatabases.Producao)

        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)
        End Try

        Try
            ' All reads and writes below pass oTrans. The current links are therefore read in the
            ' same transaction that changes them.
            oTrans = oConn.BeginTransaction

            ' Dentro = True with no filter and no limit returns every team currently linked to
            ' CodTerceirizada.
            CarregaListaFKCodTerceirizada(oExistingList, CodTerceirizada, True, Nothing, 0, oTrans)
            ArrayList = New ArrayList
            For Each oItem In oExistingList.Items
                ArrayList.Add(CType(oItem.Value, Integer))
            Next
            ' Both code arrays are sorted ascending, which the single-pass merge below relies on.
            ArrayList.Sort()
            ArrayListaExistente = CType(ArrayList.ToArray(GetType(Integer)), Integer())

            ArrayList = New ArrayList
            For Each oItem In oList.Items
                ArrayList.Add(CType(oItem.Value, Integer))
            Next
            ArrayList.Sort()
            ArrayListaAtualizada = CType(ArrayList.ToArray(GetType(Integer)), Integer())

            ' The loop walks both sorted arrays together. nPosicao1 moves through the new codes
            ' and nPosicao2 through the stored ones. For example, stored [2,5,7] and new [3,5,9]
            ' delete 2, insert 3, keep 5, delete 7 and insert 9.
            Do While nPosicao1 < ArrayListaAtualizada.Length

                bAchou = False
                ' The inner loop deletes every stored code smaller than the current new code. It
                ' stops on a match or when the stored array runs out.
                Do Until bAchou Or nPosicao2 > (ArrayListaExistente.Length - 1)

                    ' A stored code greater than the current new code must wait for a later new
                    ' code. Exit Do therefore leaves nPosicao2 where it is.
                    If (ArrayListaAtualizada(nPosicao1) < ArrayListaExistente(nPosicao2)) Then

                        Exit Do

                    ElseIf (ArrayListaAtualizada(nPosicao1) = ArrayListaExistente(nPosicao2)) Then
                        bAchou = True                   'if item existente, não faz nada

                    Else
                        '------ EXCLUI ITEM DA TABELA  
                        BOEquipeTerceirizada.PodeExcluirEquipe(ArrayListaExistente(nPosicao2), oTrans)

                        Dim oFiltro As New FiltroEquipeTerceirizada
                        oFiltro.CodEquipe = ArrayListaExistente(nPosicao2)
                        oFiltro.CodTerceirizada = CodTerceirizada
                        For Each BaseObject In CarregaArray(oFiltro, 0, oTrans)
                            BaseObject.Remove(oTrans)
                        Next


                    End If

                    ' This step also passes a matched stored code, so that code is not compared
                    ' again.
                    nPosicao2 += 1

                Loop


                '------ INCLUI ITEM NA TABELA

                If (Not bAchou) Then

                    ' Any exception from this check or from the save goes to the Catch, which
                    ' rolls back every change made so far in this call.
                    BOEquipeTerceirizada.PodeIncluirEquipe(ArrayListaAtualizada(nPosicao1), oTrans)

                    BaseObject = New BOEquipeTerceirizada

                    BaseObject.CodTerceirizada = CodTerceirizada
                    BaseObject.CodEquipe = ArrayListaAtualizada(nPosicao1)
                    BaseObject.Salva(oTrans)

                End If
                nPosicao1 += 1
            Loop

            ' Stored codes left after all new codes are processed are greater than every new code,
            ' so each one is deleted.
            Do While (nPosicao2 < ArrayListaExistente.Length)

                '------ EXCLUI ITEM DO BD

                BOEquipeTerceirizada.PodeExcluirEquipe(ArrayListaExistente(nPosicao2), oTrans)


                Dim oFiltro As New FiltroEquipeTerceirizada
                oFiltro.CodEquipe = ArrayListaExistente(nPosicao2)
                oFiltro.CodTerceirizada = CodTerceirizada
                ' When no link is found, nothing is deleted for that code and the walk
                ' goes on.
                For Each BaseObject In CarregaArray(oFiltro, 0, oTrans)
                    BaseObject.Remove(oTrans)
                Next

                nPosicao2 += 1
            Loop

            ' The commit happens only after every insert and delete has succeeded.
            oTrans.Commit()

        Catch ex As Exception
            eAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaF"), ML.Valor("TabEQUIPES_TERCEIRIZADASPlural")), ex)

            ' After a commit or rollback, or if the connection has broken, Transaction.Connection
            ' returns Nothing. The guard avoids rolling back such a transaction again.
            If oTrans IsNot Nothing Then
                If oTrans.Connection IsNot Nothing Then oTrans.Rollback()
                oTrans.Dispose()
                oTrans = Nothing
            End If

        Finally
            ' This method always opens its own connection, so it always releases it, on success
            ' and on failure.
            DBControl.ReleaseDBConnection(oConn)
        End Try

        If eAppException IsNot Nothing Then
            Throw eAppException
        End If
    End Sub
#End Region

#Region "Métodos auxiliares de carga"
    ''' <summary>
    ''' Appends one condition for each filter field that has a value, in a fixed order: CodEquipe,
    ''' CodEquipeTerceirizada, then CodTerceirizada. Each condition gets a matching parameter.
    ''' bWhere is ByRef so the caller learns whether WHERE was written. With Filtro Nothing, nothing
    ''' is appended and bWhere is unchanged.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEquipeTerceirizada, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If (Filtro IsNot Nothing) Then

            ' For example, CodEquipe = 4 and CodTerceirizada = 9 with bWhere False produce "WHERE
            ' P.COD_EQUIPE = @CodEquipe AND P.COD_TERCEIRIZADA = @CodTerceirizada".
            If (Filtro.CodEquipe.HasValue) Then
                If Not (bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If


                sb.Append("	P.COD_EQUIPE = @CodEquipe ")
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If

            If (Filtro.CodEquipeTerceirizada.HasValue) Then
                If Not (bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If


                sb.Append("	P.COD_EQUIPE_TERCEIRIZADA = @CodEquipeTerceirizada ")
                oCmd.Parameters.AddWithValue("@CodEquipeTerceirizada", Filtro.CodEquipeTerceirizada.Value)
            End If

            If (Filtro.CodTerceirizada.HasValue) Then
                If Not (bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If


                sb.Append("	P.COD_TERCEIRIZADA = @CodTerceirizada ")
                oCmd.Parameters.AddWithValue("@CodTerceirizada", Filtro.CodTerceirizada.Value)
            End If

        End If
    End Sub

    ''' <summary>
    ''' The shared SELECT returns all three columns that CarregaDR reads by name. It aliases the
    ''' table as P, the alias MontaFiltros refers to.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New Text.StringBuilder

        sb.Append("SELECT	P.COD_EQUIPE ")
        sb.Append("	,P.COD_EQUIPE_TERCEIRIZADA ")
        sb.Append("	,P.COD_TERCEIRIZADA ")
        ' The trailing space lets callers append WHERE or filter text directly.
        sb.Append("FROM	EQUIPES_TERCEIRIZADAS P ")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Copies the three columns of the reader's current row straight into obj's backing fields. The
    ''' reader must be positioned on a row and must expose all three column names.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOEquipeTerceirizada)
        ' A database NULL becomes Nothing in the Integer? field. Otherwise the value is cast from
        ' the column.
        If (oDR("COD_EQUIPE") IsNot DBNull.Value) Then
            obj._CodEquipe = CType(oDR("COD_EQUIPE"), Integer?)
        Else
            obj._CodEquipe = Nothing
        End If

        If (oDR("COD_EQUIPE_TERCEIRIZADA") IsNot DBNull.Value) Then
            obj._CodEquipeTerceirizada = CType(oDR("COD_EQUIPE_TERCEIRIZADA"), Integer?)
        Else
            obj._CodEquipeTerceirizada = Nothing
        End If

        If (oDR("COD_TERCEIRIZADA") IsNot DBNull.Value) Then
            obj._CodTerceirizada = CType(oDR("COD_TERCEIRIZADA"), Integer?)
        Else
            obj._CodTerceirizada = Nothing
        End If

    End Sub

#End Region

#Region "Métodos de gravação"
    ''' <summary>
    ''' Saves obj: it inserts when _CodEquipeTerceirizada has no value and updates that key
    ''' otherwise. After an insert, the new identity is written back into obj. With no Trans, the
    ''' method runs in its own transaction and connection.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEquipeTerceirizada, ByVal Optional Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim eAppException As ApplicationException = Nothing
        Dim bLocalTrans As Boolean
        Dim bInsert As Boolean
        Dim oUpd As SqlClient.SqlCommand

        ' bLocalTrans records whether this method owns the transaction and connection. Only then
        ' does it commit, roll back or release them.
        If Trans Is Nothing Then
            bLocalTrans = True
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)

            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)
            End Try
        Else
            bLocalTrans = False
            oConn = Trans.Connection
        End If


        Try
            If bLocalTrans Then
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                sb = New Text.StringBuilder
                oUpd = oCmd
                ' The presence of the key decides between INSERT and UPDATE. Only UPDATE needs the
                ' key parameter.
                If Not obj._CodEquipeTerceirizada.HasValue Then
                    bInsert = True
                    sb.Append("INSERT INTO EQUIPES_TERCEIRIZADAS( ")
                    sb.Append("	COD_EQUIPE ")
                    sb.Append("	,COD_TERCEIRIZADA ")
                    sb.Append(") VALUES ( ")
                    sb.Append("	@COD_EQUIPE ")
                    sb.Append("	,@COD_TERCEIRIZADA ")
                    sb.Append(") ")
                Else
                    sb.Append("UPDATE EQUIPES_TERCEIRIZADAS SET ")
                    sb.Append("	COD_EQUIPE = @COD_EQUIPE ")
                    sb.Append("	,COD_TERCEIRIZADA = @COD_TERCEIRIZADA ")
                    sb.Append("WHERE	COD_EQUIPE_TERCEIRIZADA = @COD_EQUIPE_TERCEIRIZADA ")
                    oUpd.Parameters.AddWithValue("@COD_EQUIPE_TERCEIRIZADA", obj._CodEquipeTerceirizada.Value)
                End If

                ' A missing code is sent as DBNull on a parameter typed explicitly as Int.
                If (obj._CodEquipe.HasValue) Then
                    oUpd.Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
                Else
                    oUpd.Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                    oUpd.Parameters("@COD_EQUIPE").Value = DBNull.Value
                End If

                If (obj._CodTerceirizada.HasValue) Then
                    oUpd.Parameters.AddWithValue("@COD_TERCEIRIZADA", obj._CodTerceirizada.Value)
                Else
                    oUpd.Parameters.Add("@COD_TERCEIRIZADA", SqlDbType.Int)
                    oUpd.Parameters("@COD_TERCEIRIZADA").Value = DBNull.Value
                End If

                oUpd.CommandText = sb.ToString
                ' Zero affected rows is treated as a failure. For an UPDATE, that means no row has
                ' the given key.
                If oUpd.ExecuteNonQuery() = 0 Then

                    eAppException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")))
                    ' A caller's transaction is not rolled back here, and the caller receives the
                    ' exception. Exit Try still runs Finally, and the check at the end of the
                    ' method throws.
                    If bLocalTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                Else
                    oUpd = Nothing
                End If


                ' After an INSERT, the same command is reused on the same connection and
                ' transaction to read @@IDENTITY, the last identity value generated in that
                ' session. The parameters are cleared first because the scalar query takes none.
                If (bInsert) Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodEquipeTerceirizada = CType(oCmd.ExecuteScalar(), Integer)
                End If
            End Using

            If bLocalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' Both duplicate-key error numbers give one message, which names the captions of the
            ' two code columns.
            If (ex.Number = SQL_CHAVE_DUPLICADA) Or (ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
                eAppException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmEquipesTerceirizadasColCOD_EQUIPE"), ML.Valor("frmEquipesTerceirizadasColCOD_TERCEIRIZADA"))), ex)
            Else
                eAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)
            End If

            ' Only an owned transaction is rolled back here. This Catch throws directly, and
            ' Finally still releases an owned connection before the exception leaves.
            If bLocalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw eAppException

        Catch ex As Exception
            eAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)

            If bLocalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw eAppException

        Finally
            ' A caller's connection is left open for the caller's transaction.
            If bLocalTrans Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        ' This is reached only through the Exit Try after the zero-row update.
        If eAppException IsNot Nothing Then
            Throw eAppException
        End If


    End Sub

    ''' <summary>
    ''' Deletes the row whose key is obj._CodEquipeTerceirizada. If the key has no value, .Value
    ''' throws inside the Try, and the error is reported as a removal error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEquipeTerceirizada, ByVal Optional Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim eAppException As ApplicationException = Nothing
        Dim bLocalTrans As Boolean

        If Trans Is Nothing Then
            bLocalTrans = True
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)

            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)
            End Try
        Else
            bLocalTrans = False
            oConn = Trans.Connection
        End If


        Try
            If bLocalTrans Then
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlClient.SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = Trans


                With oCmd
                    sb = New Text.StringBuilder
                    sb.Append("DELETE FROM EQUIPES_TERCEIRIZADAS ")
                    sb.Append("WHERE	COD_EQUIPE_TERCEIRIZADA = @COD_EQUIPE_TERCEIRIZADA ")
                    .Parameters.AddWithValue("@COD_EQUIPE_TERCEIRIZADA", obj._CodEquipeTerceirizada.Value)
                    .CommandText = sb.ToString
                    ' The affected-row count is not checked, so deleting a key with no row
                    ' completes without an error.
                    .ExecuteNonQuery()
                End With
            End Using

            If bLocalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' A failure caused by dependent rows gets its own message. Every other SQL error gets
            ' the generic removal message.
            If (ex.Number = SQL_POSSUI_DEPENDENCIAS) Then
                eAppException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)

            Else
                eAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)

            End If
            If bLocalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If


        Catch ex As Exception
            eAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabEQUIPES_TERCEIRIZADASingular")), ex)
            If bLocalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        ' Unlike Salva, this method keeps the error until after an owned connection is released,
        ' and then throws.
        If bLocalTrans Then
            DBControl.ReleaseDBConnection(oConn)
        End If


        If eAppException IsNot Nothing Then
            Throw eAppException
        End If

    End Sub

#End Region

End Class
