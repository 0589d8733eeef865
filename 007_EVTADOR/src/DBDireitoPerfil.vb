' Reads and writes rows of the DIREITOS_PERFIS table, which pairs a COD_DIREITO with a COD_PERFIL
' under its own key COD_DP, and fills list controls with those pairs or with the PERFIS and
' DIREITOS rows on either side of them. The loading, saving and removing methods share one
' pattern: use the connection of a caller's transaction or open one through DBControl, build
' parameterised SQL in a StringBuilder, keep any failure in an ApplicationException, release only
' a connection they opened themselves, and then throw. SqlSelect and MontaFiltros supply the
' shared column list and the WHERE conditions, both written against the alias P, and CarregaDR
' copies one reader row into a BODireitoPerfil. The two SalvaLista methods open one transaction
' and pass it down to the list loader and to each Salva and Remove call, so a whole set of links
' is replaced or rolled back together.
Imports SyleNia
Imports TeldeRex
Imports System.Text
Imports System.Data.SqlClient

''' <summary>
''' The shared methods take the business object by reference and read or write its underscore
''' fields, such as _CodDp, directly, so the record key lives on that object and is filled in here
''' after an insert.
''' </summary>
Public Class DBDireitoPerfil

    Friend BODireitoPerfil As Object

#Region "Carregamento"

    ''' <summary>
    ''' Loads the row whose COD_DP equals CodDp into obj and returns True, or returns False and
    ''' leaves obj untouched when nothing matches. With Trans it runs on that transaction's
    ''' connection and leaves it open; without it, it opens a connection for obj.CurrentDB and
    ''' releases it before returning or throwing.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BODireitoPerfil, _
                                CodDp As Int32 _
                                , Optional ByVal Trans As Object = Nothing) As Boolean

        Dim mySB As StringBuilder
        Dim myConn As SqlClient.SqlConnection
        Dim ExData As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim Achou As Boolean = False


        ' A failure to get a connection is thrown at once, since there is nothing to release yet.
        If Trans Is Nothing Then
            Try
                myConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch Ex As Exception
                Throw New ApplicationException _
                        (String.Format(ML.Valor("WErroDeConexaoBD"), _
                                    ML.Valor("TabDIREITOS_PERFISSingular")), _
                        Ex)
            End Try
        Else
            ' Trans is typed Object, so Connection is resolved late; this connection belongs to
            ' the caller and is not released below.
            myConn = Trans.Connection
        End If

        Try
            mySB = New StringBuilder
            mySB.Append(SqlSelect)
            mySB.Append("WHERE  P.COD_DP = @COD_DP ")
            ' Using disposes the command even when the reader or CarregaDR throws.
            Using myCmd As New SqlClient.SqlCommand(mySB.ToString, myConn)
                myCmd.Parameters.AddWithValue("@COD_DP", CodDp)
                If Not Trans Is Nothing Then
                    myCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                oDR = myCmd.ExecuteReader
                ' Only the first row is read and copied into obj.
                If oDR.Read = True Then
                    Achou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch Ex As Exception
            ' The reader can still be open when a step after ExecuteReader failed, so it is closed
            ' before the error is kept.
            DBControl.FechaDataReader(oDR)
            ' The error is stored rather than thrown so the connection release below still runs
            ' first.
            ExData = New ApplicationException _
                    (String.Format(ML.Valor("WErroDuranteCargaDo"), _
                                 ML.Valor("TabDIREITOS_PERFISSingular")), _
                     Ex)
        End Try
        ' A connection borrowed from Trans is left open for the caller.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(myConn)
        End If

        If Not ExData Is Nothing Then
            Throw ExData
        End If

        Return Achou

    End Function

    ''' <summary>
    ''' Finds the row by the pair COD_DIREITO and COD_PERFIL and fills obj as Carrega does; the
    ''' result is the Boolean found flag returned as Object. Both arguments must hold values,
    ''' because reading Value of an empty Nullable throws, and that error surfaces wrapped as a load
    ''' failure.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BODireitoPerfil _
                                , ByVal CodDireito As Nullable(Of Int32) _
                                , ByVal CodPerfil As Nullable(Of Int32) _
                                , Optional ByVal Trans As Object = Nothing) _
                                As Object

        Dim myCmd As SqlClient.SqlCommand
        Dim mySB As StringBuilder
        Dim myConn As SqlClient.SqlConnection
        Dim ExData As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim Achou As Boolean = False


        If Trans Is Nothing Then
            Try
                myConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch Ex As Exception
                Throw New ApplicationException _
                        (String.Format(ML.Valor("WErroDeConexaoBD"), _
                                    ML.Valor("TabDIREITOS_PERFISSingular")), _
                        Ex)
            End Try
        Else
            myConn = Trans.Connection
        End If

        Try
            myCmd = New SqlClient.SqlCommand
            Try
                mySB = New StringBuilder
                mySB.Append(SqlSelect)
                mySB.Append("WHERE  P.COD_DIREITO = @COD_DIREITO ")
                myCmd.Parameters.AddWithValue("@COD_DIREITO", CodDireito.Value)
                mySB.Append("AND  P.COD_PERFIL = @COD_PERFIL ")
                myCmd.Parameters.AddWithValue("@COD_PERFIL", CodPerfil.Value)
                myCmd.CommandText = mySB.ToString
                myCmd.Connection = myConn
                If Not Trans Is Nothing Then
                    myCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                oDR = myCmd.ExecuteReader
                If oDR.Read = True Then
                    Achou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR after a normal close keeps FechaDataReader in the catch from acting
                ' on a reader that is already closed.
                oDR = Nothing
            Finally
                ' The command is disposed in Finally so a failed query does not leave it behind
                ' before the outer catch wraps the error.
                If Not myCmd Is Nothing Then
                    myCmd.Dispose()
                End If
            End Try
        Catch Ex As Exception
            DBControl.FechaDataReader(oDR)
            ExData = New ApplicationException _
                    (String.Format(ML.Valor("WErroDuranteCargaDo"), _
                                 ML.Valor("TabDIREITOS_PERFISSingular")), _
                     Ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(myConn)
        End If

        If Not ExData Is Nothing Then
            Throw ExData
        End If

        Return Achou

    End Function

#End Region

#Region "Carregamento Lista"

    ''' <summary>
    ''' Efetua o carregamento de uma ListBox com uma lista de DireitosPerfiss. 
    ''' </summary>
    ''' <param name="oList">ListBox a ser preenchida.</param>
    ''' <param name="Filtro">Filtro a ser aplicado na pesquisa</param>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object _
                                      , ByVal Filtro As FiltroDireitoPerfil _
                                      , ByVal oExceptionList As Object _
                                      , Optional ByVal nMaxReg As Int32 = 0 _
                                      , Optional ByVal Trans As Object = Nothing)

        ' oList and oExceptionList are late bound; both need an Items collection, and each item of
        ' oExceptionList must expose a Value holding a COD_DP to leave out. An nMaxReg of zero or
        ' less adds no TOP limit.
        Dim myCmd As SqlClient.SqlCommand
        Dim mySB As StringBuilder
        Dim myConn As SqlClient.SqlConnection
        Dim ExData As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                ' This loader always uses eDatabases.Producao when it opens its own connection,
                ' not an object's CurrentDB.
                myConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException _
                        (String.Format(ML.Valor("WErroDeConexaoBD"), _
                                    ML.Valor("TabDIREITOS_PERFISSingular")), _
                        ex)
            End Try
        Else
            myConn = Trans.Connection
        End If

        Try
            myCmd = New SqlClient.SqlCommand

            Try

                mySB = New StringBuilder

                mySB.Append("SELECT	")
                If nMaxReg > 0 Then
                    mySB.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' The text column joins both codes, so COD_DIREITO 3 with COD_PERFIL 12 shows as
                ' "3 - 12"; VARCHAR(11) is wide enough for any Int32 including its sign.
                mySB.Append("COD_DP, CAST(COD_DIREITO AS VARCHAR(11)) + ' - ' + CAST(COD_PERFIL AS VARCHAR(11)) ")
                mySB.Append("FROM	DIREITOS_PERFIS AS P ")

                ' Filters are added before the exclusion list so that bWhere tells whether the NOT
                ' IN clause opens with WHERE or with AND.
                MontaFiltros(Filtro, mySB, myCmd, bWhere)


                ' An empty exclusion list is skipped entirely, since NOT IN with nothing inside
                ' the brackets is not valid SQL.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        mySB.Append(" WHERE ")
                        bWhere = True
                    Else
                        mySB.Append(" AND ")
                    End If

                    mySB.Append(" COD_DP NOT IN ( ")


                    Dim i As ListItem
                    Dim sb = New StringBuilder
                    Dim nParam As Int32 = 0
                    ' Each excluded value gets its own numbered parameter, so three items give
                    ' "COD_DP NOT IN ( @CodDpExc0,@CodDpExc1,@CodDpExc2 )" with no values pasted
                    ' into the SQL text.
                    For Each i In oExceptionList.Items
                        If sb.Length > 0 Then sb.Append(",")
                        sb.Append("@CodDpExc" & nParam.ToString)
                        myCmd.Parameters.AddWithValue("@CodDpExc" & nParam.ToString, i.Value)
                        nParam += 1
                    Next

                    mySB.Append(sb.ToString)
                    mySB.Append(" ) ")
                End If

                ' Ordering by column 2 sorts on the joined text, so "10 - 1" comes before "3 - 12"
                ' because the comparison runs character by character, not by number.
                mySB.Append("ORDER BY 2 ")

                myCmd.CommandText = mySB.ToString
                myCmd.Connection = myConn
                If Not Trans Is Nothing Then
                    myCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                oDR = myCmd.ExecuteReader
                ' The list is cleared only after ExecuteReader has succeeded, so a query that
                ' fails to execute leaves the old items in place.
                oList.Items.Clear()
                While oDR.Read
                    ' Column 1, the text, is the first ListItem argument and column 0, the key,
                    ' the second; the SalvaLista methods read an item's Value back as the integer
                    ' key.
                    oList.Items.Add(New ListItem(oDR.Item(1), oDR.Item(0)))
                End While
                oDR.Close()
                oDR = Nothing

            Finally
                If Not myCmd Is Nothing Then
                    myCmd.Dispose()
                End If
            End Try

        Catch Ex As Exception
            DBControl.FechaDataReader(oDR)
            ExData = New ApplicationException _
                    (String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                                    ML.Valor("TabDIREITOS_PERFISPlural")), _
                    Ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(myConn)
        End If

        If Not ExData Is Nothing Then
            Throw ExData
        End If

    End Sub

    ''' <summary>
    ''' Lists PERFIS rows by key and NOME: with Dentro True, the profiles linked to CodDireito in
    ''' DIREITOS_PERFIS; with Dentro False, the profiles with no link to it. SalvaListaCodDireito
    ''' calls it with Dentro True and its own transaction to read the current links.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodDireito(ByVal oList As Object _
                                    , ByVal CodDireito As Nullable(Of Int32) _
                                    , ByVal Dentro As Boolean _
                                    , ByVal Filtro As FiltroDireitoPerfil _
                                    , Optional ByVal nMaxReg As Int32 = 0 _
                                    , Optional ByVal Trans As Object = Nothing)

        Dim myCmd As SqlClient.SqlCommand
        Dim mySB As StringBuilder
        Dim myConn As SqlClient.SqlConnection
        Dim ExData As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                myConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException _
                        (String.Format(ML.Valor("WErroDeConexaoBD"), _
                                    ML.Valor("TabDIREITOS_PERFISSingular")), _
                        ex)
            End Try
        Else
            myConn = Trans.Connection
        End If

        Try
            myCmd = New SqlClient.SqlCommand

            Try
                mySB = New StringBuilder

                mySB.Append("SELECT	")
                If nMaxReg > 0 Then
                    mySB.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' In this query alias P names the PERFIS table, so any MontaFiltros condition
                ' applies to PERFIS columns.
                mySB.Append("P.COD_PERFIL, P.NOME ")
                mySB.Append("FROM	PERFIS P ")
                If Dentro Then
                    mySB.Append(" INNER JOIN DIREITOS_PERFIS F  " & _
                                "  ON P.COD_PERFIL = F.COD_PERFIL ")
                Else
                    ' The NOT IN form already opens the WHERE clause, so bWhere is set and every
                    ' later condition is joined with AND.
                    mySB.Append(" WHERE   P.COD_PERFIL NOT IN ( ")
                    mySB.Append("     SELECT  COD_PERFIL ")
                    mySB.Append("     FROM    DIREITOS_PERFIS ")
                    mySB.Append("     WHERE   COD_DIREITO = @CodDireito ")
                    mySB.Append(" ) ")
                    myCmd.Parameters.AddWithValue("@CodDireito", CodDireito)
                    bWhere = True
                End If

                MontaFiltros(Filtro, mySB, myCmd, bWhere)

                ' In the joined form the restriction to CodDireito goes last, and it takes WHERE
                ' or AND from bWhere as MontaFiltros left it.
                If Dentro Then
                    If Not bWhere Then
                        mySB.Append(" WHERE ")
                        bWhere = True
                    Else
                        mySB.Append(" AND ")
                    End If
                    mySB.Append("	F.COD_DIREITO = @CodDireito ")
                    myCmd.Parameters.AddWithValue("@CodDireito", CodDireito)
                End If

                ' Column 2 is NOME, so the list is sorted by name.
                mySB.Append("ORDER BY 2 ")

                myCmd.CommandText = mySB.ToString
                myCmd.Connection = myConn
                If Not Trans Is Nothing Then
                    myCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                oDR = myCmd.ExecuteReader
                oList.Items.Clear()
                While oDR.Read
                    oList.Items.Add(New ListItem(oDR.Item(1), oDR.Item(0)))
                End While
                oDR.Close()
                oDR = Nothing

            Finally
                If Not myCmd Is Nothing Then
                    myCmd.Dispose()
                End If
            End Try

        Catch Ex As Exception
            DBControl.FechaDataReader(oDR)
            ExData = New ApplicationException _
                    (String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                                    ML.Valor("TabDIREITOS_PERFISPlural")), _
                    Ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(myConn)
        End If

        If Not ExData Is Nothing Then
            Throw ExData
        End If

    End Sub

    ''' <summary>
    ''' Lists DIREITOS rows by key and NOME: with Dentro True, the rights linked to CodPerfil in
    ''' DIREITOS_PERFIS; with Dentro False, the rights with no link to it. SalvaListaCodPerfil calls
    ''' it with Dentro True inside its transaction.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodPerfil(ByVal oList As Object _
                                    , ByVal CodPerfil As Nullable(Of Int32) _
                                    , ByVal Dentro As Boolean _
                                    , ByVal Filtro As FiltroDireitoPerfil _
                                    , Optional ByVal nMaxReg As Int32 = 0 _
                                    , Optional ByVal Trans As Object = Nothing)

        Dim myCmd As SqlClient.SqlCommand
        Dim mySB As StringBuilder
        Dim myConn As SqlClient.SqlConnection
        Dim ExData As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                myConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException _
                        (String.Format(ML.Valor("WErroDeConexaoBD"), _
                                    ML.Valor("TabDIREITOS_PERFISSingular")), _
                        ex)
            End Try
        Else
            myConn = Trans.Connection
        End If

        Try
            myCmd = New SqlClient.SqlCommand

            Try
                mySB = New StringBuilder

                mySB.Append("SELECT	")
                If nMaxReg > 0 Then
                    mySB.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                mySB.Append("P.COD_DIREITO, P.NOME ")
                ' Here alias P names the DIREITOS table, so MontaFiltros conditions apply to
                ' DIREITOS columns.
                mySB.Append("FROM	DIREITOS P ")
                If Dentro Then
                    mySB.Append(" INNER JOIN DIREITOS_PERFIS F  " & _
                                "  ON P.COD_DIREITO = F.COD_DIREITO ")
                Else
                    mySB.Append(" WHERE   P.COD_DIREITO NOT IN ( ")
                    mySB.Append("     SELECT  COD_DIREITO ")
                    mySB.Append("     FROM    DIREITOS_PERFIS ")
                    mySB.Append("     WHERE   COD_PERFIL = @CodPerfil ")
                    mySB.Append(" ) ")
                    myCmd.Parameters.AddWithValue("@CodPerfil", CodPerfil)
                    bWhere = True
                End If

                MontaFiltros(Filtro, mySB, myCmd, bWhere)

                If Dentro Then
                    If Not bWhere Then
                        mySB.Append(" WHERE ")
                        bWhere = True
                    Else
                        mySB.Append(" AND ")
                    End If
                    mySB.Append("	F.COD_PERFIL = @CodPerfil ")
                    myCmd.Parameters.AddWithValue("@CodPerfil", CodPerfil)
                End If

                mySB.Append("ORDER BY 2 ")

                myCmd.CommandText = mySB.ToString
                myCmd.Connection = myConn
                If Not Trans Is Nothing Then
                    myCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                oDR = myCmd.ExecuteReader
                oList.Items.Clear()
                While oDR.Read
                    ' NOME is passed through ML.Valor before it is added, unlike the other list
                    ' loaders, which add the column text as read.
                    oList.Items.Add(New ListItem(ML.Valor(oDR.Item(1)), oDR.Item(0)))
                End While
                oDR.Close()
                oDR = Nothing

            Finally
                If Not myCmd Is Nothing Then
                    myCmd.Dispose()
                End If
            End Try

        Catch Ex As Exception
            DBControl.FechaDataReader(oDR)
            ExData = New ApplicationException _
                    (String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                                    ML.Valor("TabDIREITOS_PERFISPlural")), _
                    Ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(myConn)
        End If

        If Not ExData Is Nothing Then
            Throw ExData
        End If

    End Sub

    ''' <summary>
    ''' Makes the set of profiles linked to CodDireito equal to the keys in oList: links missing
    ''' from oList are removed, new keys are inserted and shared ones are left untouched, all inside
    ''' one transaction that is rolled back on any error. It always opens its own connection, so it
    ''' cannot join a caller's transaction.
    ''' </summary>
    Public Shared Sub SalvaListaCodDireito(ByVal oList As Object _
                           , ByVal CodDireito As Nullable(Of Int32))


        Dim myConn As SqlClient.SqlConnection
        Dim ExData As ApplicationException = Nothing
        ' The ListBox only holds the items the list loader adds; it is never shown.
        Dim oListAtual As New System.Windows.Forms.ListBox
        Dim myTrans As SqlClient.SqlTransaction = Nothing


        Dim ArrayListAtual As ArrayList
        Dim oItem As ListItem

        Dim aiListaAtual() As Int32
        Dim aiNovoValores() As Int32

        Dim nAtual As Int32 = 0
        Dim nNovo As Int32 = 0
        Dim bAchou As Boolean = False

        'carrega a conexão
        Try
            myConn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException _
                    (String.Format(ML.Valor("WErroDeConexaoBD"), _
                                ML.Valor("TabDIREITOS_PERFISSingular")), _
                    ex)
        End Try

        'inicia transação
        Try
            myTrans = myConn.BeginTransaction

            ' Filtro Nothing and nMaxReg 0 load every current link, and myTrans keeps this read in
            ' the same transaction as the writes that follow.
            CarregaListaFKCodDireito(oListAtual, CodDireito, True, Nothing, 0, myTrans)

            ArrayListAtual = New ArrayList
            For Each oItem In oListAtual.Items
                ArrayListAtual.Add(CType(oItem.Value, Int32))
            Next
            ' Both arrays are sorted ascending so the loop below can walk them together in a
            ' single pass, like a merge.
            ArrayListAtual.Sort()
            aiListaAtual = DirectCast(ArrayListAtual.ToArray(GetType(Int32)), Int32())

            ArrayListAtual = New ArrayList
            For Each oItem In oList.Items
                ArrayListAtual.Add(CType(oItem.Value, Int32))
            Next
            ArrayListAtual.Sort()
            aiNovoValores = DirectCast(ArrayListAtual.ToArray(GetType(Int32)), Int32())

            'passa por cada valor do vetor novo, comparando com os existentes
            While nNovo < aiNovoValores.Length

                ' With current {2,5,7} and new {5,9}: for 5, current 2 is smaller and is removed,
                ' then 5 matches; for 9, current 7 is smaller and is removed, the current array
                ' runs out and 9 is inserted, leaving {5,9}.
                bAchou = False

                While Not bAchou And nAtual < aiListaAtual.Length

                    'se for menor do que o atual
                    If aiNovoValores(nNovo) < aiListaAtual(nAtual) Then 'não precisa desvincular, procura o proximo
                        ' Leaving before nAtual += 1 keeps this current value so it is compared
                        ' again with the next new value.
                        Exit While
                    ElseIf aiNovoValores(nNovo) = aiListaAtual(nAtual) Then 'se já existe
                        ' After a match nAtual still advances below, so the matched current value
                        ' is not looked at again.
                        bAchou = True
                    Else
                        'se é maior do que o atual (para vinculo)
                        Dim oDPV As New BODireitoPerfil
                        ' A current value smaller than the new one cannot appear later in the
                        ' sorted new array, so its link is loaded by the pair and removed; if the
                        ' load finds nothing, nothing is removed.
                        If oDPV.CarregaAK1(CodDireito, aiListaAtual(nAtual), myTrans) Then
                            oDPV.Remove(myTrans)
                        End If
                    End If

                    nAtual += 1

                End While

                ' No current value matched, because a larger one was met or the current array ran
                ' out, so a new link is written; Salva sees an empty CodDp and inserts.
                If Not bAchou Then
                    Dim oDP As New BODireitoPerfil
                    oDP.CodDireito = CodDireito
                    oDP.CodPerfil = aiNovoValores(nNovo)
                    ' A key repeated in oList reaches this point a second time once its match has
                    ' been consumed, and is sent to Salva again.
                    oDP.Salva(myTrans)
                End If

                nNovo += 1

            End While

            'remove os itens que restaram
            While nAtual < aiListaAtual.Length
                ' Current values larger than every new value are still left after the main loop
                ' and are removed here the same way.
                Dim oDP As New BODireitoPerfil
                If oDP.CarregaAK1(CodDireito, aiListaAtual(nAtual), myTrans) Then
                    oDP.Remove(myTrans)
                End If
                nAtual += 1
            End While

            ' Commit happens only after every insert and removal has succeeded, so the links
            ' change as one unit.
            myTrans.Commit()

        Catch Ex As Exception

            ExData = New ApplicationException _
                    (String.Format(ML.Valor("WErroDuranteGravacaoListaM"), _
                                    ML.Valor("TabDIREITOS_PERFISPlural")), _
                    Ex)
            If Not myTrans Is Nothing Then
                ' A completed transaction has no Connection, so Rollback is skipped when the
                ' transaction has already ended.
                If myTrans.Connection IsNot Nothing Then myTrans.Rollback()
                myTrans.Dispose()
                myTrans = Nothing
            End If
        Finally
            ' The connection opened here is released whether the save succeeded or not, before the
            ' kept error is thrown.
            DBControl.ReleaseDBConnection(myConn)
        End Try

        If Not exData Is Nothing Then
            Throw exData
        End If

    End Sub

    ''' <summary>
    ''' Runs the same merge as SalvaListaCodDireito over the rights linked to CodPerfil. It also
    ''' requires the profile to exist and may log out that profile's devices when links were
    ''' removed, all inside the one transaction.
    ''' </summary>
    Public Shared Sub SalvaListaCodPerfil(ByVal oList As Object _
                           , ByVal CodPerfil As Nullable(Of Int32))


        Dim myConn As SqlClient.SqlConnection
        Dim ExData As ApplicationException = Nothing
        Dim oListAtual As New System.Windows.Forms.ListBox
        Dim myTrans As SqlClient.SqlTransaction = Nothing


        Dim ArrayListAtual As ArrayList
        Dim oItem As ListItem

        Dim aiListaAtual() As Int32
        Dim aiNovoValores() As Int32

        Dim nAtual As Int32 = 0
        Dim nNovo As Int32 = 0
        Dim bAchou As Boolean = False
        Dim boPerfil As New BOPerfil

        Dim bAlterouAcesso As Boolean = False

        'carrega a conexão
        Try
            myConn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException _
                    (String.Format(ML.Valor("WErroDeConexaoBD"), _
                                ML.Valor("TabDIREITOS_PERFISSingular")), _
                    ex)
        End Try

        'inicia transação
        Try
            myTrans = myConn.BeginTransaction

            ' CodPerfil must hold a value; a missing profile aborts the save and rolls back before
            ' anything is written.
            If Not boPerfil.Carrega(CodPerfil.Value, myTrans) Then
                Throw New ApplicationException("Não foi possível obter as informações do Perfil")
            End If

            ' Values here and in oList are COD_DIREITO keys, so CarregaAK1 below takes the right
            ' first and the profile second.
            CarregaListaFKCodPerfil(oListAtual, CodPerfil, True, Nothing, 0, myTrans)

            ArrayListAtual = New ArrayList
            For Each oItem In oListAtual.Items
                ArrayListAtual.Add(CType(oItem.Value, Int32))
            Next
            ArrayListAtual.Sort()
            aiListaAtual = DirectCast(ArrayListAtual.ToArray(GetType(Int32)), Int32())

            ArrayListAtual = New ArrayList
            For Each oItem In oList.Items
                ArrayListAtual.Add(CType(oItem.Value, Int32))
            Next
            ArrayListAtual.Sort()
            aiNovoValores = DirectCast(ArrayListAtual.ToArray(GetType(Int32)), Int32())

            'passa por cada valor do vetor novo, comparando com os existentes
            While nNovo < aiNovoValores.Length

                bAchou = False

                While Not bAchou And nAtual < aiListaAtual.Length

                    'se for menor do que o atual
                    If aiNovoValores(nNovo) < aiListaAtual(nAtual) Then 'não precisa desvincular, procura o proximo
                        Exit While
                    ElseIf aiNovoValores(nNovo) = aiListaAtual(nAtual) Then 'se já existe
                        bAchou = True
                    Else
                        'se é maior do que o atual (para vinculo)
                        Dim oDPV As New BODireitoPerfil
                        ' bAlterouAcesso is set only when a link is actually removed; insertions
                        ' alone never set it.
                        If oDPV.CarregaAK1(aiListaAtual(nAtual), CodPerfil, myTrans) Then
                            bAlterouAcesso = True
                            oDPV.Remove(myTrans)
                        End If
                    End If

                    nAtual += 1

                End While

                If Not bAchou Then
                    Dim oDP As New BODireitoPerfil
                    oDP.CodPerfil = CodPerfil
                    oDP.CodDireito = aiNovoValores(nNovo)
                    oDP.Salva(myTrans)
                End If

                nNovo += 1

            End While

            'remove os itens que restaram
            While nAtual < aiListaAtual.Length
                Dim oDP As New BODireitoPerfil
                If oDP.CarregaAK1(aiListaAtual(nAtual), CodPerfil, myTrans) Then
                    ' Removals of leftover links count as access changes as well.
                    bAlterouAcesso = True
                    oDP.Remove(myTrans)
                End If
                nAtual += 1
            End While

            'só pode deslogar depois de finalizar inserção de todos os direitos
            If bAlterouAcesso Then
                ' A profile with no TipoDireito is compared as 0; the logout takes myTrans, so it
                ' commits or rolls back together with the link changes.
                If boPerfil.TipoDireito.GetValueOrDefault(0) = eTipoDireito.Gestao Then
                    SAPHGestao.DBSAPHGestaoAcesso.DeslogaTodosDispositivosPerfil(CodPerfil.Value, myTrans)
                End If
            End If

            ' Nothing is committed until the logout step, if any, has also succeeded.
            myTrans.Commit()

        Catch Ex As Exception

            ExData = New ApplicationException _
                    (String.Format(ML.Valor("WErroDuranteGravacaoListaM"), _
                                    ML.Valor("TabDIREITOS_PERFISPlural")), _
                    Ex)
            If Not myTrans Is Nothing Then
                If myTrans.Connection IsNot Nothing Then myTrans.Rollback()
                myTrans.Dispose()
                myTrans = Nothing
            End If
        Finally
            DBControl.ReleaseDBConnection(myConn)
        End Try

        If Not exData Is Nothing Then
            Throw exData
        End If

    End Sub


    ''' <summary>
    ''' Carrega uma clausula Where com os filtros do objeto Filtro passado.
    ''' </summary>
    ''' <param name="Filtro">Filtro com os dados a serem aplicados no Where.</param>
    ''' <param name="sb">stringBuilder com a string que será incrementada com os filtros a serem aplicados.</param>
    ''' <param name="oCmd">SqlCommand que será incrementado com os parâmetros para evitar SQL Injection.</param>
    ''' <param name="bWhere">Define se já foi inserido um WHERE e se é necessária a inserção de um AND antes da expressão.</param>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroDireitoPerfil _
                           , ByRef sb As StringBuilder _
                           , ByRef oCmd As SqlClient.SqlCommand _
                           , ByRef bWhere As Boolean)

        ' A Nothing filter adds no condition and leaves bWhere as it was, so the caller's query
        ' runs unfiltered.
        If Filtro Is Nothing Then
            Exit Sub
        End If

        ' Conditions are only ever joined by AND, so setting CodDireito 3 together with
        ' CodDireitoI 5 returns no rows.
        If Filtro.CodDireito.HasValue Then

            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_DIREITO = @CodDireito ")
            oCmd.Parameters.AddWithValue("@CodDireito", Filtro.CodDireito.Value)

        End If

        ' CodDireitoI and CodDireitoF bound an inclusive range and each may be set alone, so
        ' CodDireitoI 10 with no CodDireitoF keeps every code from 10 up.
        If Filtro.CodDireitoI.HasValue Then

            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_DIREITO >= @CodDireitoI ")
            oCmd.Parameters.AddWithValue("@CodDireitoI", Filtro.CodDireitoI.Value)

        End If

        If Filtro.CodDireitoF.HasValue Then

            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_DIREITO <= @CodDireitoF ")
            oCmd.Parameters.AddWithValue("@CodDireitoF", Filtro.CodDireitoF.Value)

        End If


        If Filtro.CodDp.HasValue Then

            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_DP = @CodDp ")
            oCmd.Parameters.AddWithValue("@CodDp", Filtro.CodDp.Value)

        End If

        ' CodDpI and CodDpF bound COD_DP in the same inclusive way as the COD_DIREITO range above.
        If Filtro.CodDpI.HasValue Then

            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_DP >= @CodDpI ")
            oCmd.Parameters.AddWithValue("@CodDpI", Filtro.CodDpI.Value)

        End If

        If Filtro.CodDpF.HasValue Then

            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_DP <= @CodDpF ")
            oCmd.Parameters.AddWithValue("@CodDpF", Filtro.CodDpF.Value)

        End If


        If Filtro.CodPerfil.HasValue Then

            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_PERFIL = @CodPerfil ")
            oCmd.Parameters.AddWithValue("@CodPerfil", Filtro.CodPerfil.Value)

        End If

        ' CodPerfilI and CodPerfilF bound COD_PERFIL inclusively, each end optional.
        If Filtro.CodPerfilI.HasValue Then

            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_PERFIL >= @CodPerfilI ")
            oCmd.Parameters.AddWithValue("@CodPerfilI", Filtro.CodPerfilI.Value)

        End If

        If Filtro.CodPerfilF.HasValue Then

            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_PERFIL <= @CodPerfilF ")
            oCmd.Parameters.AddWithValue("@CodPerfilF", Filtro.CodPerfilF.Value)

        End If

        ' CodUsuario keeps rows whose profile is listed for that user in USUARIOS_PERFIS.
        If Filtro.CodUsuario.HasValue Then

            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_PERFIL IN (SELECT COD_PERFIL FROM USUARIOS_PERFIS WHERE COD_USUARIO = @CodUsuario) ")
            oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)

        End If

        ' TipoDireito keeps rows whose profile has that type in PERFIS, matched through a subquery
        ' on COD_PERFIL.
        If Filtro.TipoDireito.HasValue Then

            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_PERFIL IN (SELECT COD_PERFIL FROM PERFIS WHERE TIPO_DIREITO = @TipoDireito) ")
            oCmd.Parameters.AddWithValue("@TipoDireito", Filtro.TipoDireito.Value)

        End If

    End Sub

    ''' <summary>
    ''' Returns the shared column list with alias P and no WHERE, so callers append their own
    ''' conditions; CarregaDR reads these three columns by name.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As New StringBuilder

        ' CarregaArray adds TOP by replacing the word SELECT, which appears once in this text.
        sb.Append("SELECT	COD_DIREITO ")
        sb.Append("	,COD_DP ")
        sb.Append("	,COD_PERFIL ")
        sb.Append("FROM	DIREITOS_PERFIS P ")

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Copies one reader row into obj, turning DBNull into an empty Nullable; the caller must
    ''' already have called Read and got True.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader _
                                   , ByRef obj As BODireitoPerfil)


        If oDR("COD_DIREITO") IsNot DBNull.Value Then
            ' DirectCast unboxes the value straight into Nullable(Of Int32), which needs the
            ' column to arrive as an Int32; a value of another numeric type would throw
            ' InvalidCastException.
            obj._CodDireito = DirectCast(oDR("COD_DIREITO"), Nullable(Of Int32))
        Else
            obj._CodDireito = Nothing
        End If


        If oDR("COD_DP") IsNot DBNull.Value Then
            obj._CodDp = DirectCast(oDR("COD_DP"), Nullable(Of Int32))
        Else
            obj._CodDp = Nothing
        End If


        If oDR("COD_PERFIL") IsNot DBNull.Value Then
            obj._CodPerfil = DirectCast(oDR("COD_PERFIL"), Nullable(Of Int32))
        Else
            obj._CodPerfil = Nothing
        End If


    End Sub

#End Region


    ''' <summary>
    ''' Returns every row that passes Filtro as a new BODireitoPerfil, or an empty array when none
    ''' do; unlike the list loaders, the database to open can be chosen through UseDB.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroDireitoPerfil, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BODireitoPerfil()

        Dim myCmd As SqlClient.SqlCommand
        Dim mySB As StringBuilder
        Dim myConn As SqlClient.SqlConnection
        Dim ExData As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alObj As New ArrayList
        Dim newObj As BODireitoPerfil

        If Trans Is Nothing Then
            Try
                myConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException _
                        (String.Format(ML.Valor("WErroDeConexaoBD"), _
                                    ML.Valor("TabDIREITOS_PERFISSingular")), _
                        ex)
            End Try
        Else
            myConn = Trans.Connection
        End If

        Try
            myCmd = New SqlClient.SqlCommand

            Try

                mySB = New StringBuilder
                mySB.Append(SqlSelect)

                If nMaxReg > 0 Then
                    ' The replace runs before MontaFiltros because the subqueries added for
                    ' CodUsuario and TipoDireito also contain SELECT and would otherwise get TOP
                    ' too; with nMaxReg 50 the text starts "SELECT TOP 50".
                    mySB.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, mySB, myCmd, bWhere)

                ' No ORDER BY is added, so with TOP the rows kept are whichever the server returns
                ' first.
                myCmd.CommandText = mySB.ToString
                myCmd.Connection = myConn
                If Not Trans Is Nothing Then
                    myCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                oDR = myCmd.ExecuteReader

                While oDR.Read
                    newObj = New BODireitoPerfil
                    CarregaDR(oDR, newObj)
                    alObj.Add(newObj)
                End While
                oDR.Close()
                oDR = Nothing

            Finally
                If Not myCmd Is Nothing Then
                    myCmd.Dispose()
                End If
            End Try

        Catch Ex As Exception
            DBControl.FechaDataReader(oDR)
            ExData = New ApplicationException _
                    (String.Format(ML.Valor("WErroDuranteCargaDo"), _
                                 ML.Valor("TabDIREITOS_PERFISSingular")), _
                     Ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(myConn)
        End If

        If Not ExData Is Nothing Then
            Throw ExData
        End If

        ' ToArray with the element type gives a typed BODireitoPerfil array rather than Object().
        Return DirectCast(alObj.ToArray(GetType(BODireitoPerfil)), BODireitoPerfil())
    End Function


#Region "Salvamento"

    ''' <summary>
    ''' Inserts obj when _CodDp is empty and then stores the new identity in _CodDp; otherwise
    ''' updates the row with that COD_DP. Without Trans it opens a connection and its own
    ''' transaction and commits it; with Trans it only writes inside it and leaves commit or
    ''' rollback to the caller.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BODireitoPerfil _
                            , Optional ByVal Trans As Object = Nothing)

        Dim myConn As SqlClient.SqlConnection
        Dim ExData As ApplicationException = Nothing
        Dim myCmd As SqlClient.SqlCommand
        Dim mySB As StringBuilder
        Dim bExterno As Boolean
        Dim bPrimeiraVez As Boolean

        If Trans Is Nothing Then
            bExterno = False
            Try
                myConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch Ex As Exception
                Throw New ApplicationException _
                        (String.Format(ML.Valor("WErroDeConexaoBD"), _
                                    ML.Valor("TabDIREITOS_PERFISSingular")), _
                        Ex)
            End Try
        Else
            bExterno = True
            myConn = Trans.Connection
        End If

        Try

            ' The new SqlTransaction goes into the same Object variable, so every later step
            ' treats an owned transaction and a caller's one alike.
            If Not bExterno Then
                Trans = myConn.BeginTransaction
            End If

            myCmd = New SqlClient.SqlCommand
            Try
                myCmd.Connection = myConn
                myCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                mySB = New StringBuilder

                With myCmd
                    ' bPrimeiraVez records the INSERT branch so the new key can be read back after
                    ' the write.
                    If obj._CodDp Is Nothing Then
                        bPrimeiraVez = True
                        mySB.Append("INSERT INTO DIREITOS_PERFIS( ")
                        mySB.Append("	COD_DIREITO ")
                        mySB.Append("	,COD_PERFIL ")
                        mySB.Append(") VALUES ( ")
                        mySB.Append("	@COD_DIREITO ")
                        mySB.Append("	,@COD_PERFIL ")
                        mySB.Append(") ")
                    Else
                        mySB.Append("UPDATE DIREITOS_PERFIS SET ")
                        mySB.Append("	COD_DIREITO = @COD_DIREITO ")
                        mySB.Append("	,COD_PERFIL = @COD_PERFIL ")
                        mySB.Append("WHERE	COD_DP = @COD_DP ")
                        .Parameters.AddWithValue("@COD_DP", obj._CodDp.Value)
                    End If

                    ' An empty code is sent as a typed Int parameter holding DBNull, so the column
                    ' is written as NULL.
                    If Not obj._CodDireito Is Nothing Then
                        .Parameters.AddWithValue("@COD_DIREITO", obj._CodDireito.Value)
                    Else
                        .Parameters.Add("@COD_DIREITO", SqlDbType.Int)
                        .Parameters("@COD_DIREITO").Value = DBNull.Value
                    End If

                    If Not obj._CodPerfil Is Nothing Then
                        .Parameters.AddWithValue("@COD_PERFIL", obj._CodPerfil.Value)
                    Else
                        .Parameters.Add("@COD_PERFIL", SqlDbType.Int)
                        .Parameters("@COD_PERFIL").Value = DBNull.Value
                    End If


                    .CommandText = mySB.ToString
                    ' Zero affected rows means the UPDATE found no row with that COD_DP; it is
                    ' reported with the WDadoAlteradoM message and an owned transaction is rolled
                    ' back.
                    If .ExecuteNonQuery = 0 Then
                        ExData = New ApplicationException _
                                (String.Format(ML.Valor("WDadoAlteradoM"), _
                                                ML.Valor("TabDIREITOS_PERFISSingular")))
                        If Not bExterno Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' GoTo leaves both Try blocks, so the inner Finally disposes the command
                        ' and the outer Finally releases an owned connection before the label
                        ' throws ExData.
                        GoTo FechaConexaoTrans
                    End If
                End With

                If bPrimeiraVez Then
                    myCmd.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction right after the
                    ' insert, with the old parameters cleared first.
                    myCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodDp = CInt(myCmd.ExecuteScalar)
                End If

            Finally
                If Not myCmd Is Nothing Then
                    myCmd.Dispose()
                End If
            End Try

            If Not bExterno Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch SqlEx As SqlClient.SqlException
            ' Either duplicate-key number means the pair already exists; the message names
            ' COD_DIREITO and COD_PERFIL as the columns that cannot repeat together.
            If SqlEx.Number = SQL_CHAVE_DUPLICADA Or SqlEx.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ExData = New ApplicationException _
                            (String.Format(ML.Valor("WErroJaCadastradoM"), _
                                           ML.Valor("TabDIREITOS_PERFISSingular"), _
                                           String.Format("{0} {1},{2}.", _
                                                         ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                                                         ML.Valor("frmDireitosPerfisColCOD_DIREITO"), _
                                                         ML.Valor("frmDireitosPerfisColCOD_PERFIL"))), _
                        SqlEx)
            Else
                ExData = New ApplicationException _
                            (String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                                            ML.Valor("TabDIREITOS_PERFISSingular")), _
                            SqlEx)
            End If
            ' A caller's transaction is never rolled back here; that is left to the caller.
            If Not bExterno AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from the Catch still runs Finally, so an owned connection is released.
            Throw ExData
        Catch Ex As Exception
            ExData = New ApplicationException _
                    (String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                                    ML.Valor("TabDIREITOS_PERFISSingular")), _
                    Ex)
            If Not bExterno AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ExData
        Finally
            If Not bExterno Then
                DBControl.ReleaseDBConnection(myConn)
            End If
        End Try

FechaConexaoTrans:


        If Not ExData Is Nothing Then
            Throw ExData
        End If

    End Sub
#End Region

#Region "Remoção"
    ''' <summary>
    ''' Deletes the row with obj._CodDp, which must hold a value. The affected row count is not
    ''' checked, so removing a row that no longer exists raises no error. Connection and transaction
    ''' ownership follow Salva.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BODireitoPerfil _
                                        , Optional ByVal Trans As Object = Nothing)

        Dim myConn As SqlClient.SqlConnection
        Dim ExData As ApplicationException = Nothing
        Dim myCmd As SqlClient.SqlCommand
        Dim mySB As StringBuilder
        Dim bExterno As Boolean

        If Trans Is Nothing Then
            bExterno = False
            Try
                myConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch Ex As Exception
                Throw New ApplicationException _
                        (String.Format(ML.Valor("WErroDeConexaoBD"), _
                                    ML.Valor("TabDIREITOS_PERFISSingular")), _
                        Ex)
            End Try
        Else
            bExterno = True
            myConn = Trans.Connection
        End If

        Try

            If Not bExterno Then
                Trans = myConn.BeginTransaction
            End If

            myCmd = New SqlClient.SqlCommand
            Try
                myCmd.Connection = myConn
                myCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                With myCmd
                    mySB = New StringBuilder
                    mySB.Append("DELETE FROM DIREITOS_PERFIS ")
                    mySB.Append("WHERE	COD_DP = @COD_DP ")
                    .Parameters.AddWithValue("@COD_DP", obj._CodDp.Value)

                    .CommandText = mySB.ToString
                    .ExecuteNonQuery()
                End With
            Finally
                If Not myCmd Is Nothing Then
                    myCmd.Dispose()
                End If
            End Try

            If Not bExterno Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch sqlex As SqlClient.SqlException
            ' A match with SQL_POSSUI_DEPENDENCIAS gets the WErroDependenciaM message; every other
            ' SQL error gets the generic removal message.
            If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ExData = New ApplicationException _
                            (String.Format(ML.Valor("WErroDependenciaM"), _
                                            ML.Valor("TabDIREITOS_PERFISSingular")), _
                             sqlex)
            Else
                ExData = New ApplicationException _
                            (String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                                            ML.Valor("TabDIREITOS_PERFISSingular")), _
                            sqlex)
            End If
            If Not bExterno AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch Ex As Exception
            ExData = New ApplicationException _
                    (String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                                    ML.Valor("TabDIREITOS_PERFISSingular")), _
                    Ex)
            If Not bExterno AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Here the errors are kept and thrown only after an owned connection has been released.
        If Not bExterno Then
            DBControl.ReleaseDBConnection(myConn)
        End If

        If Not ExData Is Nothing Then
            Throw ExData
        End If

    End Sub
#End Region

#Region "Validações"

    ''' <summary>
    ''' Returns True when at least one DIREITOS_PERFIS row passes Filtro; TOP 1 lets the server stop
    ''' at the first match. A Nothing filter gives True whenever the table has any row. Without
    ''' Trans it opens a Producao connection.
    ''' </summary>
    Public Shared Function Existe(ByVal Filtro As FiltroDireitoPerfil, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim myCmd As SqlClient.SqlCommand
        Dim mySB As StringBuilder
        Dim myConn As SqlClient.SqlConnection
        Dim ExData As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bExiste As Boolean = False
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                myConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException _
                        (String.Format(ML.Valor("WErroDeConexaoBD"), _
                                    ML.Valor("TabDIREITOS_PERFISSingular")), _
                        ex)
            End Try
        Else
            myConn = Trans.Connection
        End If

        Try
            myCmd = New SqlClient.SqlCommand
            Try

                mySB = New StringBuilder
                mySB.Append("SELECT TOP 1 P.COD_PERFIL ")
                mySB.Append("FROM DIREITOS_PERFIS P ")

                MontaFiltros(Filtro, mySB, myCmd, bWhere)

                myCmd.CommandText = mySB.ToString
                myCmd.Connection = myConn
                If Not Trans Is Nothing Then
                    myCmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If
                oDR = myCmd.ExecuteReader
                ' Only whether a row was returned matters; the COD_PERFIL value is not read.
                If oDR.Read Then
                    bExiste = True
                End If
                oDR.Close()

            Finally
                If Not myCmd Is Nothing Then
                    myCmd.Dispose()
                End If
            End Try

        Catch Ex As Exception
            DBControl.FechaDataReader(oDR)
            ExData = New ApplicationException _
                    (String.Format(ML.Valor("WErroDuranteCargaDo"), _
                                 ML.Valor("TabDIREITOS_PERFISSingular")), _
                     Ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(myConn)
        End If

        If Not ExData Is Nothing Then
            Throw ExData
        End If

        Return bExiste

    End Function
#End Region
End Class
