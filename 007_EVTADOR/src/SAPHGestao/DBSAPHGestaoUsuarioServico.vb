' Loads, lists, saves and deletes rows of GESTAO_USUARIOS_SERVICOS, each row linking a COD_USUARIO
' to a COD_SERVICO under its own key COD_USUARIO_SERVICO. Every method takes an optional Trans:
' without one it opens a connection through DBControl.GetDBConnection and releases it at the end;
' with one it borrows Trans.Connection and leaves it open. SqlSelect and MontaFiltros build the
' shared SELECT text and WHERE clauses, and CarregaDR copies a reader row into the business
' object's fields. The two SalvaLista methods work out a difference between the links now stored
' and the codes in a list, then call the object methods inside one transaction.
Imports System.Data.SqlClient
Imports System.Text

Namespace SAPHGestao
    ''' <summary>
    ''' Holds only Shared methods and no fields, so nothing is kept between calls; all state travels
    ''' in the obj, oList and Trans arguments.
    ''' </summary>
    Public Class DBSAPHGestaoUsuarioServico

        ''' <summary>
        ''' Looks up one row by its key and fills obj through CarregaDR. Returns True when a row was
        ''' read and False when none matched, in which case obj is left as it was. Any failure after
        ''' the connection is obtained is wrapped in an ApplicationException carrying the original
        ''' as inner exception.
        ''' </summary>
        Public Shared Function Carrega(ByRef obj As BOSAPHGestaoUsuarioServico, ByVal CodUsuarioServico As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
            Dim oConn As SqlConnection = Nothing
            Dim sm As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bRet As Boolean = False

            ' Trans is typed Object, so Trans.Connection and the later assignment to
            ' oCmd.Transaction resolve at run time; only a caller-supplied transaction decides
            ' whether this method owns the connection.
            If Trans Is Nothing Then
                Try
                    oConn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                End Try
            Else
                oConn = Trans.Connection
            End If

            ' Errors are stored in oEx rather than thrown at once, so the connection release below
            ' still runs before the exception leaves the method.
            Try
                sm = New StringBuilder
                sm.Append(SqlSelect())
                sm.Append("WHERE  COD_USUARIO_SERVICO = @COD_USUARIO_SERVICO ")
                Using oCmd As New SqlCommand(sm.ToString, oConn)
                    oCmd.Parameters.AddWithValue("@COD_USUARIO_SERVICO", CodUsuarioServico)
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If
                    oDR = oCmd.ExecuteReader
                    ' Only the first row is read; the key lookup matches at most one row of the
                    ' table.
                    If oDR.Read Then
                        bRet = True
                        CarregaDR(oDR, obj)
                    End If
                    oDR.Close()
                End Using
            Catch ex As Exception
                ' Passes the reader to DBControl.FechaDataReader, since an exception may leave it
                ' open and an open reader keeps the connection busy.
                DBControl.FechaDataReader(oDR)
                oEx = New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                    ex)
            End Try
            ' Only a connection this method opened is released; a borrowed one stays with the
            ' caller's transaction.
            If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

            If Not oEx Is Nothing Then Throw oEx
            Return bRet
        End Function

        ''' <summary>
        ''' Looks up a row by the pair COD_USUARIO and COD_SERVICO and fills obj as Carrega does.
        ''' Declared without an As clause, so the Boolean result comes back typed as Object; the
        ''' SalvaLista methods call this lookup through the business object and test its result with
        ''' If.
        ''' </summary>
        Public Shared Function CarregaAK1(ByRef obj As BOSAPHGestaoUsuarioServico, ByVal CodUsuario As Nullable(Of Integer), ByVal CodServico As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing)
            Dim oConn As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sm As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bRet As Boolean = False

            If Trans Is Nothing Then
                Try
                    oConn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                End Try
            Else
                oConn = Trans.Connection
            End If

            Try
                oCmd = New SqlCommand
                Try
                    sm = New StringBuilder
                    sm.Append(SqlSelect())
                    sm.Append("WHERE  COD_USUARIO = @COD_USUARIO ")
                    ' Both keys must have a value: Nullable .Value throws
                    ' InvalidOperationException when empty, and that error is then wrapped as a
                    ' load failure.
                    oCmd.Parameters.AddWithValue("@COD_USUARIO", CodUsuario.Value)
                    sm.Append("AND  COD_SERVICO = @COD_SERVICO ")
                    oCmd.Parameters.AddWithValue("@COD_SERVICO", CodServico.Value)
                    oCmd.CommandText = sm.ToString
                    oCmd.Connection = oConn
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If
                    oDR = oCmd.ExecuteReader
                    If oDR.Read Then
                        bRet = True
                        CarregaDR(oDR, obj)
                    End If
                    oDR.Close()
                    oDR = Nothing
                Finally
                    ' The command is disposed in Finally so it is freed on both success and
                    ' failure before the outer Catch runs.
                    If Not oCmd Is Nothing Then oCmd.Dispose()
                End Try
            Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                oEx = New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                    ex)
            End Try
            If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

            If Not oEx Is Nothing Then Throw oEx
            Return bRet
        End Function

        ''' <summary>
        ''' Fills oList with every link except those whose keys appear in oExceptionList, optionally
        ''' restricted by Filtro and capped at nMaxReg rows. Each entry shows the text "COD_USUARIO
        ''' - COD_SERVICO", for example "12 - 7", and carries COD_USUARIO_SERVICO as its value.
        ''' </summary>
        Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroSAPHGestaoUsuarioServico, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
            Dim oConn As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sm As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bWhere As Boolean = False
            Dim oItem As SyleNia.ListItem
            Dim smEx As StringBuilder

            If Trans Is Nothing Then
                Try
                    oConn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                End Try
            Else
                oConn = Trans.Connection
            End If


            Try
                oCmd = New SqlCommand
                Try
                    sm = New StringBuilder
                    sm.Append("SELECT	")
                    ' nMaxReg of zero or less means no limit; for 50 the text becomes "SELECT TOP
                    ' 50 ".
                    If nMaxReg > 0 Then
                        sm.AppendFormat("TOP {0} ", nMaxReg.ToString)
                    End If
                    ' VARCHAR(11) is wide enough for any INT including the sign, so the cast never
                    ' truncates a code.
                    sm.Append("COD_USUARIO_SERVICO, CAST(COD_USUARIO AS VARCHAR(11)) + ' - ' + CAST(COD_SERVICO AS VARCHAR(11)) ")
                    sm.Append("FROM	GESTAO_USUARIOS_SERVICOS AS P ")
                    MontaFiltros(Filtro, sm, oCmd, bWhere)

                    ' Skipped when the list is Nothing or empty, so an empty exclusion list never
                    ' produces an invalid "NOT IN ( )" clause.
                    If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            sm.Append(" WHERE ")
                            bWhere = True
                        Else
                            sm.Append(" AND ")
                        End If
                        sm.Append(" COD_USUARIO_SERVICO NOT IN ( ")
                        smEx = New StringBuilder
                        Dim nEx As Integer = 0
                        ' Each excluded key becomes its own parameter; for two items the clause
                        ' reads "COD_USUARIO_SERVICO NOT IN ( @EX0,@EX1 )" with @EX0 and @EX1
                        ' bound to the items' values.
                        For Each oItem In oExceptionList.Items
                            If smEx.Length > 0 Then
                                smEx.Append(",")
                            End If
                            smEx.AppendFormat("@EX{0}", nEx)
                            oCmd.Parameters.AddWithValue("@EX" & nEx.ToString, oItem.Value)
                            nEx += 1
                        Next
                        sm.Append(smEx.ToString)
                        sm.Append(" ) ")
                    End If

                    ' Column 2 is the concatenated text, so rows are sorted as strings: "10 - 3"
                    ' comes before "2 - 5".
                    sm.Append("ORDER BY 2 ")
                    oCmd.CommandText = sm.ToString
                    oCmd.Connection = oConn
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If
                    oDR = oCmd.ExecuteReader
                    ' The list is cleared only after the query has run, so a failed query leaves
                    ' the caller's list as it was.
                    oList.Items.Clear()
                    While oDR.Read
                        ' Column 1, the display text, is passed first and the key from column 0
                        ' second; the SalvaLista methods read that key back through oItem.Value.
                        oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                    End While
                    oDR.Close()
                    oDR = Nothing
                Finally
                    If Not oCmd Is Nothing Then oCmd.Dispose()
                End Try
            Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                oEx = New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaM"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSPlural")), _
                    ex)
            End Try
            If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

            If Not oEx Is Nothing Then Throw oEx
        End Sub

        ''' <summary>
        ''' Returns every row matching Filtro as a new business object, with at most nMaxReg rows
        ''' when it is above zero. An empty result gives an empty array, never Nothing.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroSAPHGestaoUsuarioServico, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOSAPHGestaoUsuarioServico()
            Dim oConn As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sm As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bWhere As Boolean = False
            Dim al As New List(Of BOSAPHGestaoUsuarioServico)

            If Trans Is Nothing Then
                Try
                    oConn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                End Try
            Else
                oConn = Trans.Connection
            End If

            Try
                oCmd = New SqlCommand
                Try
                    sm = New StringBuilder
                    sm.Append(SqlSelect())
                    If nMaxReg > 0 Then
                        ' SqlSelect begins with "SELECT" followed by a tab, seven characters in
                        ' all, so position 7 is just after the tab; with nMaxReg 10 the text
                        ' becomes "SELECT<tab>TOP 10 COD_USUARIO ...".
                        sm.Insert(7, String.Format("TOP {0} ", nMaxReg.ToString))
                    End If
                    ' MontaFiltros appends after the FROM clause that SqlSelect ends with, so no
                    ' ORDER BY is present and row order is whatever the server returns.
                    MontaFiltros(Filtro, sm, oCmd, bWhere)

                    oCmd.CommandText = sm.ToString
                    oCmd.Connection = oConn
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If
                    oDR = oCmd.ExecuteReader
                    While oDR.Read
                        ' A fresh object per row is needed because CarregaDR writes into the
                        ' instance it is given; reusing one would leave every array slot pointing
                        ' to the same data.
                        Dim two As New BOSAPHGestaoUsuarioServico
                        CarregaDR(oDR, two)
                        al.Add(two)
                    End While
                    oDR.Close()
                    oDR = Nothing
                Finally
                    If Not oCmd Is Nothing Then oCmd.Dispose()
                End Try
            Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                oEx = New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaM"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSPlural")), _
                    ex)
            End Try
            If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

            If Not oEx Is Nothing Then Throw oEx
            Return al.ToArray
        End Function

        ''' <summary>
        ''' Appends one condition for each of CodUsuario, CodUsuarioServico and CodServico that has
        ''' a value, each with its own parameter. bWhere tells whether the text already has a WHERE:
        ''' the first condition adds " WHERE ", later ones add " AND ", and the updated flag is
        ''' returned to the caller through ByRef. A Filtro of Nothing, or one with all three fields
        ''' empty, adds nothing.
        ''' </summary>
        Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSAPHGestaoUsuarioServico, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
            If Not Filtro Is Nothing Then
                If Not Filtro.CodUsuario Is Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    ' Conditions name the alias P, so every caller must alias its main table as P
                    ' for the text to compile.
                    sb.Append("	P.COD_USUARIO = @CodUsuario ")
                    oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
                End If
                If Not Filtro.CodUsuarioServico Is Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_USUARIO_SERVICO = @CodUsuarioServico ")
                    oCmd.Parameters.AddWithValue("@CodUsuarioServico", Filtro.CodUsuarioServico.Value)
                End If
                If Not Filtro.CodServico Is Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SERVICO = @CodServico ")
                    oCmd.Parameters.AddWithValue("@CodServico", Filtro.CodServico.Value)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Builds the common column list ending with "FROM ... P " and a trailing space, without
        ''' WHERE or ORDER BY, so callers can append filters directly.
        ''' </summary>
        Protected Shared Function SqlSelect() As String
            Dim sm As New StringBuilder

            sm.Append("SELECT	COD_USUARIO ")
            sm.Append("	,COD_USUARIO_SERVICO ")
            sm.Append("	,COD_SERVICO ")
            ' TSTAMP is cast to INT so it fits the Integer _Tstamp, and Salva compares it as
            ' INT for its update check.
            sm.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
            sm.Append("FROM	GESTAO_USUARIOS_SERVICOS P ")

            Return sm.ToString
        End Function

        ''' <summary>
        ''' Reads columns by name, so the column order in SqlSelect does not matter. Each DBNull
        ''' becomes Nothing in the matching nullable field instead of failing in the cast.
        ''' </summary>
        Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSAPHGestaoUsuarioServico)
            If oDR("COD_USUARIO") IsNot DBNull.Value Then
                obj._CodUsuario = CType(oDR("COD_USUARIO"), Nullable(Of Integer))
            Else
                obj._CodUsuario = Nothing
            End If
            If oDR("COD_USUARIO_SERVICO") IsNot DBNull.Value Then
                obj._CodUsuarioServico = CType(oDR("COD_USUARIO_SERVICO"), Nullable(Of Integer))
            Else
                obj._CodUsuarioServico = Nothing
            End If
            If oDR("COD_SERVICO") IsNot DBNull.Value Then
                obj._CodServico = CType(oDR("COD_SERVICO"), Nullable(Of Integer))
            Else
                obj._CodServico = Nothing
            End If
            If oDR("TSTAMP") IsNot DBNull.Value Then
                obj._Tstamp = CType(oDR("TSTAMP"), Nullable(Of Integer))
            Else
                obj._Tstamp = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Inserts obj when it has no COD_USUARIO_SERVICO, otherwise updates the row with that key
        ''' only if its TSTAMP still matches. On success obj gets the stored TSTAMP and, for an
        ''' insert, its new key. Without Trans the method runs in its own transaction and commits
        ''' it; every error is rethrown as an ApplicationException.
        ''' </summary>
        Public Shared Sub Salva(ByRef obj As BOSAPHGestaoUsuarioServico, Optional ByVal Trans As Object = Nothing)
            Dim oConn As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sm As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim bNew As Boolean
            Dim bExternalTrans As Boolean

            If Trans Is Nothing Then
                bExternalTrans = False
                Try
                    oConn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                End Try
            Else
                ' bExternalTrans is True when the caller passed Trans. In that case this method never
                ' commits, rolls back or releases the connection, and the caller owns all three.
                bExternalTrans = True
                oConn = Trans.Connection
            End If

            Try
                ' The transaction starts before any command is built, so the write, the TSTAMP
                ' reread and the identity read below all run inside it.
                If Not bExternalTrans Then Trans = oConn.BeginTransaction
                oCmd = New SqlCommand
                Try
                    oCmd.Connection = oConn
                    oCmd.Transaction = Trans
                    sm = New StringBuilder
                    With oCmd
                        ' The key alone decides insert or update; COD_USUARIO_SERVICO is never in
                        ' the INSERT column list, so the database assigns it.
                        If obj._CodUsuarioServico Is Nothing Then
                            bNew = True
                            sm.Append("INSERT INTO GESTAO_USUARIOS_SERVICOS( ")
                            sm.Append("	COD_USUARIO ")
                            sm.Append("	,COD_SERVICO ")
                            sm.Append(") VALUES ( ")
                            sm.Append("	@COD_USUARIO ")
                            sm.Append("	,@COD_SERVICO ")
                            sm.Append(") ")
                        Else
                            sm.Append("UPDATE GESTAO_USUARIOS_SERVICOS SET ")
                            sm.Append("	COD_USUARIO = @COD_USUARIO ")
                            sm.Append("	,COD_SERVICO = @COD_SERVICO ")
                            sm.Append("WHERE	COD_USUARIO_SERVICO = @COD_USUARIO_SERVICO ")
                            .Parameters.AddWithValue("@COD_USUARIO_SERVICO", obj._CodUsuarioServico.Value)
                            ' TSTAMP is read as INT in SqlSelect and compared as INT here, so the row is
                            ' updated only if it still carries the stamp that was loaded with it.
                            sm.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                        End If
                        ' An empty nullable is sent as an Int parameter set to DBNull.Value so the
                        ' column receives NULL; the same is done for COD_SERVICO below.
                        If Not obj._CodUsuario Is Nothing Then
                            .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                        Else
                            .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                            .Parameters("@COD_USUARIO").Value = DBNull.Value
                        End If
                        If Not obj._CodServico Is Nothing Then
                            .Parameters.AddWithValue("@COD_SERVICO", obj._CodServico.Value)
                        Else
                            .Parameters.Add("@COD_SERVICO", SqlDbType.Int)
                            .Parameters("@COD_SERVICO").Value = DBNull.Value
                        End If
                        .CommandText = sm.ToString
                        ' Zero rows affected on an update means the key is gone or TSTAMP has
                        ' changed since obj was loaded; the error uses the changed-data message
                        ' rather than a generic one.
                        If .ExecuteNonQuery = 0 Then
                            oEx = New ApplicationException( _
                                String.Format(TeldeRex.ML.Valor("WDadoAlteradoM"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")))
                            If Not bExternalTrans Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If
                            ' The jump leaves the Try, so the Finally still runs first: it clears
                            ' the new key and releases an owned connection, and the stored oEx is
                            ' thrown at Fim.
                            GoTo Fim
                        End If
                        ' For an update the key parameter is already bound; for an insert the key
                        ' is still Nothing at this point, so @@IDENTITY is used to find the row
                        ' just added.
                        .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM GESTAO_USUARIOS_SERVICOS WHERE COD_USUARIO_SERVICO = " & If(obj._CodUsuarioServico.HasValue, "@COD_USUARIO_SERVICO", "@@IDENTITY")
                        obj._Tstamp = CInt(.ExecuteScalar)
                    End With

                    ' Parameters are cleared because the command text changes completely; the new
                    ' key is read on the same connection and transaction as the INSERT.
                    If bNew Then
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodUsuarioServico = CInt(oCmd.ExecuteScalar)
                    End If
                Finally
                    If Not oCmd Is Nothing Then oCmd.Dispose()
                End Try
                ' Commit happens only after the command is disposed and only for a transaction
                ' begun here; a caller's transaction stays open.
                If Not bExternalTrans Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As SqlException
                ' A duplicate-key error gets a message naming COD_USUARIO and COD_SERVICO, since
                ' the same pair cannot be stored twice; any other SqlException gets the generic
                ' save message.
                If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                    oEx = New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroJaCadastradoM"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular"), _
                                      String.Format("{0} {1},{2}.", TeldeRex.ML.Valor("WNaoPodeHaverRepeticaoEntre"), TeldeRex.ML.Valor("frmHospitaisServicosColCOD_USUARIO"), TeldeRex.ML.Valor("frmHospitaisServicosColCOD_SERVICO"))), _
                        ex)
                Else
                    oEx = New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                End If
                ' SqlTransaction.Connection becomes Nothing once the transaction has ended on the
                ' server, so Rollback is attempted only while it is still active.
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw oEx
            Catch ex As Exception
                oEx = New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                    ex)
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw oEx
            Finally
                ' A failed insert leaves obj without a key, so calling Salva again still inserts
                ' instead of updating a row that was never committed.
                If bNew AndAlso oEx IsNot Nothing Then obj._CodUsuarioServico = Nothing
                ' Runs on success, on failure and after the jump to Fim, so an owned connection is
                ' always handed back.
                If Not bExternalTrans Then DBControl.ReleaseDBConnection(oConn)
            End Try

Fim:
            ' Reached only by the jump on zero affected rows; the Catch blocks throw directly
            ' instead.
            If Not oEx Is Nothing Then Throw oEx
        End Sub

        ''' <summary>
        ''' Deletes the row whose key is in obj, inside its own transaction unless Trans is given.
        ''' obj must have a key, since .Value on an empty nullable throws and that error surfaces as
        ''' a removal failure.
        ''' </summary>
        Public Shared Sub Remove(ByRef obj As BOSAPHGestaoUsuarioServico, Optional ByVal Trans As Object = Nothing)
            Dim oConn As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sm As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim bExternalTrans As Boolean

            If Trans Is Nothing Then
                bExternalTrans = False
                Try
                    oConn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                End Try
            Else
                bExternalTrans = True
                oConn = Trans.Connection
            End If

            Try
                If Not bExternalTrans Then Trans = oConn.BeginTransaction
                oCmd = New SqlCommand
                Try
                    oCmd.Connection = oConn
                    oCmd.Transaction = Trans
                    With oCmd
                        sm = New StringBuilder
                        sm.Append("DELETE FROM GESTAO_USUARIOS_SERVICOS ")
                        sm.Append("WHERE	COD_USUARIO_SERVICO = @COD_USUARIO_SERVICO ")
                        .Parameters.AddWithValue("@COD_USUARIO_SERVICO", obj._CodUsuarioServico.Value)

                        .CommandText = sm.ToString
                        ' The affected row count is not checked, so removing a key that no longer
                        ' exists finishes without an error.
                        .ExecuteNonQuery()
                    End With
                Finally
                    If Not oCmd Is Nothing Then oCmd.Dispose()
                End Try
                If Not bExternalTrans Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As SqlException
                ' A delete blocked by rows depending on this one gets its own message through
                ' SQL_POSSUI_DEPENDENCIAS; other SqlExceptions get the generic removal message.
                If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                    oEx = New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDependenciaM"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                Else
                    oEx = New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                End If
                ' Unlike Salva, the Catch blocks only record oEx; the throw comes after the
                ' connection release below.
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As Exception
                oEx = New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                    ex)
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try

            If Not bExternalTrans Then DBControl.ReleaseDBConnection(oConn)
            If Not oEx Is Nothing Then Throw oEx
        End Sub

        ''' <summary>
        ''' Deletes every row matching filtro in one statement, using the same conditions as the
        ''' listing methods. The transaction rules match the key-based Remove.
        ''' </summary>
        Public Shared Sub Remove(ByVal filtro As FiltroSAPHGestaoUsuarioServico, Optional ByVal Trans As Object = Nothing)
            Dim oConn As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sm As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim bExternalTrans As Boolean

            If Trans Is Nothing Then
                bExternalTrans = False
                Try
                    oConn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                End Try
            Else
                bExternalTrans = True
                oConn = Trans.Connection
            End If

            Try
                If Not bExternalTrans Then Trans = oConn.BeginTransaction
                oCmd = New SqlCommand
                Try
                    Dim bWhere As Boolean = False
                    oCmd.Connection = oConn
                    oCmd.Transaction = Trans
                    With oCmd
                        sm = New StringBuilder
                        ' The alias form "DELETE P FROM ... AS P" lets MontaFiltros' P.-qualified
                        ' conditions apply to the deleted table.
                        sm.Append("DELETE P FROM GESTAO_USUARIOS_SERVICOS AS P ")
                        ' With filtro Nothing or with all its fields empty, no WHERE is added and
                        ' every row of the table is deleted.
                        MontaFiltros(filtro, sm, oCmd, bWhere)

                        .CommandText = sm.ToString
                        .ExecuteNonQuery()
                    End With
                Finally
                    If Not oCmd Is Nothing Then oCmd.Dispose()
                End Try
                If Not bExternalTrans Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As SqlException
                If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                    oEx = New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDependenciaM"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                Else
                    oEx = New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                End If
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As Exception
                oEx = New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                    ex)
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try

            If Not bExternalTrans Then DBControl.ReleaseDBConnection(oConn)
            If Not oEx Is Nothing Then Throw oEx
        End Sub

        ''' <summary>
        ''' Fills oList with SERVICOS_APOIO rows, showing NOME and carrying COD_SERVICO as value.
        ''' With Dentro True it lists the services linked to CodUsuario; with Dentro False it lists
        ''' those not linked to it. Filtro, nMaxReg and Trans work as in the other listing methods.
        ''' </summary>
        Public Shared Sub CarregaListaFKCodUsuario(ByVal oList As Object, ByVal CodUsuario As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroSAPHGestaoUsuarioServico, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
            Dim oConn As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sm As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bWhere As Boolean = False

            If Trans Is Nothing Then
                Try
                    oConn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                End Try
            Else
                oConn = Trans.Connection
            End If

            Try
                oCmd = New SqlCommand
                Try
                    sm = New StringBuilder
                    sm.Append("SELECT	")
                    If nMaxReg > 0 Then
                        sm.AppendFormat("TOP {0} ", nMaxReg.ToString)
                    End If
                    sm.Append("P.COD_SERVICO, P.NOME ")
                    sm.Append("FROM	SERVICOS_APOIO P ")
                    ' Dentro True joins the link table and adds its CodUsuario condition after the
                    ' filters; Dentro False uses a NOT IN subquery that already opens the WHERE,
                    ' so bWhere is set and any filters are joined with AND.
                    If Dentro Then
                        sm.Append(" INNER JOIN GESTAO_USUARIOS_SERVICOS F    ON P.COD_SERVICO = F.COD_SERVICO ")
                    Else
                        sm.Append(" WHERE   P.COD_SERVICO NOT IN ( ")
                        sm.Append("     SELECT  COD_SERVICO ")
                        sm.Append("     FROM    GESTAO_USUARIOS_SERVICOS ")
                        sm.Append("     WHERE   COD_USUARIO = @CodUsuario ")
                        sm.Append(" ) ")
                        ' CodUsuario is added as a parameter in only one of the two branches, so
                        ' @CodUsuario is never declared twice.
                        oCmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
                        bWhere = True
                    End If
                    MontaFiltros(Filtro, sm, oCmd, bWhere)
                    ' With Dentro True and no filters the text ends "... ON P.COD_SERVICO =
                    ' F.COD_SERVICO WHERE F.COD_USUARIO = @CodUsuario ORDER BY 2".
                    If Dentro Then
                        If Not bWhere Then
                            sm.Append(" WHERE ")
                            bWhere = True
                        Else
                            sm.Append(" AND ")
                        End If
                        sm.Append("	F.COD_USUARIO = @CodUsuario ")
                        oCmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
                    End If

                    ' Column 2 is NOME, so entries come sorted by name.
                    sm.Append("ORDER BY 2 ")
                    oCmd.CommandText = sm.ToString
                    oCmd.Connection = oConn
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If
                    oDR = oCmd.ExecuteReader
                    oList.Items.Clear()
                    While oDR.Read
                        oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                    End While
                    oDR.Close()
                    oDR = Nothing
                Finally
                    If Not oCmd Is Nothing Then oCmd.Dispose()
                End Try
            Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                oEx = New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaM"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSPlural")), _
                    ex)
            End Try
            If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

            If Not oEx Is Nothing Then Throw oEx
        End Sub

        ''' <summary>
        ''' Mirror of CarregaListaFKCodUsuario with the roles swapped: lists USUARIOS rows with NOME
        ''' as text and COD_USUARIO as value, either linked to CodServico (Dentro True) or not
        ''' linked to it (Dentro False).
        ''' </summary>
        Public Shared Sub CarregaListaFKCodServico(ByVal oList As Object, ByVal CodServico As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroSAPHGestaoUsuarioServico, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
            Dim oConn As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sm As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bWhere As Boolean = False

            If Trans Is Nothing Then
                Try
                    oConn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                        ex)
                End Try
            Else
                oConn = Trans.Connection
            End If

            Try
                oCmd = New SqlCommand
                Try
                    sm = New StringBuilder
                    sm.Append("SELECT	")
                    If nMaxReg > 0 Then
                        sm.AppendFormat("TOP {0} ", nMaxReg.ToString)
                    End If
                    sm.Append("P.COD_USUARIO, P.NOME ")
                    sm.Append("FROM	USUARIOS P ")
                    If Dentro Then
                        sm.Append(" INNER JOIN GESTAO_USUARIOS_SERVICOS F    ON P.COD_USUARIO = F.COD_USUARIO ")
                    Else
                        sm.Append(" WHERE   P.COD_USUARIO NOT IN ( ")
                        sm.Append("     SELECT  COD_USUARIO ")
                        sm.Append("     FROM    GESTAO_USUARIOS_SERVICOS ")
                        sm.Append("     WHERE   COD_SERVICO = @CodServico ")
                        sm.Append(" ) ")
                        oCmd.Parameters.AddWithValue("@CodServico", CodServico)
                        bWhere = True
                    End If
                    MontaFiltros(Filtro, sm, oCmd, bWhere)
                    If Dentro Then
                        If Not bWhere Then
                            sm.Append(" WHERE ")
                            bWhere = True
                        Else
                            sm.Append(" AND ")
                        End If
                        sm.Append("	F.COD_SERVICO = @CodServico ")
                        oCmd.Parameters.AddWithValue("@CodServico", CodServico)
                    End If

                    sm.Append("ORDER BY 2 ")
                    oCmd.CommandText = sm.ToString
                    oCmd.Connection = oConn
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If
                    oDR = oCmd.ExecuteReader
                    oList.Items.Clear()
                    While oDR.Read
                        oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                    End While
                    oDR.Close()
                    oDR = Nothing
                Finally
                    If Not oCmd Is Nothing Then oCmd.Dispose()
                End Try
            Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                oEx = New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaM"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSPlural")), _
                    ex)
            End Try
            If Trans Is Nothing Then DBControl.ReleaseDBConnection(oConn)

            If Not oEx Is Nothing Then Throw oEx
        End Sub


        ''' <summary>
        ''' Makes the stored services of CodUsuario match the codes in oList: links missing from the
        ''' list are deleted, and codes not yet stored are inserted. Everything runs in one
        ''' transaction owned by this method, so either all changes are committed or none. When any
        ''' link is deleted, DBSAPHGestaoAcesso.DeslogaTodosDispositivosUsuario is called for the
        ''' user before the commit.
        ''' </summary>
        Public Shared Sub SalvaListaCodUsuario(ByVal oList As Object, ByVal CodUsuario As Nullable(Of Integer))
            Dim oConn As SqlConnection = Nothing
            Dim oEx As ApplicationException = Nothing
            Dim listOld As New SyleNia.TListBox
            Dim Trans As SqlTransaction = Nothing
            Dim items As ArrayList
            Dim oItem As SyleNia.ListItem
            Dim idNew() As Integer
            Dim idOld() As Integer
            Dim posNew As Integer = 0
            Dim posOld As Integer = 0
            Dim achou As Boolean = False
            Dim o As BOSAPHGestaoUsuarioServico
            Dim bDesloga As Boolean = False

            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                    ex)
            End Try

            Try
                ' The current links are read inside the same transaction that will change them, so
                ' the comparison and the writes see the same data.
                Trans = oConn.BeginTransaction

                ' Dentro True with no filter and no limit loads every service currently linked to
                ' CodUsuario; each item's value is a COD_SERVICO.
                CarregaListaFKCodUsuario(listOld, CodUsuario, True, Nothing, 0, Trans)
                items = New ArrayList
                For Each oItem In listOld.Items
                    items.Add(CInt(oItem.Value))
                Next
                ' Both arrays must be sorted ascending for the two-pointer walk below to pair
                ' equal codes.
                items.Sort()
                idOld = CType(items.ToArray(GetType(Integer)), Integer())
                items = New ArrayList
                For Each oItem In oList.Items
                    items.Add(CInt(oItem.Value))
                Next
                items.Sort()
                idNew = CType(items.ToArray(GetType(Integer)), Integer())

                ' Walks both sorted arrays at once. Example: old [3,5,8], new [2,5,9]: 2 is below
                ' 3 and is inserted; 5 passes 3, which is removed, then matches 5; 9 passes 8,
                ' which is removed, and is inserted. A code repeated in oList finds no old entry
                ' the second time and goes to the insert branch again.
                While posNew < idNew.Length
                    achou = False
                    While Not achou And posOld < idOld.Length
                        ' Exit While leaves before posOld is incremented, so the old code being
                        ' compared is kept for the next new code.
                        If idNew(posNew) < idOld(posOld) Then
                            ' incluido (codigo nao existe na lista atual)
                            Exit While
                        ElseIf idNew(posNew) = idOld(posOld) Then
                            ' nada a fazer
                            achou = True
                        Else
                            ' removido (codigo existente na lista atual nao consta
                            ' do listbox no form)
                            o = New BOSAPHGestaoUsuarioServico
                            ' An old code is removed only when the business object's CarregaAK1
                            ' finds the pair; bDesloga records that at least one removal happened.
                            If o.CarregaAK1(CodUsuario, New Nullable(Of Integer)(idOld(posOld)), Trans) Then
                                bDesloga = True
                                o.Remove(Trans)
                            End If
                        End If
                        ' Advances past an old code that was either matched or removed, so each
                        ' old code is looked at once.
                        posOld += 1
                    End While
                    ' achou is still False when the new code was below the current old code or
                    ' when the old array ran out; either way the pair is not stored yet.
                    If Not achou Then
                        ' incluido (codigo nao existe na lista atual)
                        o = New BOSAPHGestaoUsuarioServico
                        o.CodUsuario = CodUsuario
                        o.CodServico = idNew(posNew)
                        o.Salva(Trans)
                    End If
                    posNew += 1
                End While
                ' Old codes left after the last new code are above every new code, so all of them
                ' are removed.
                While posOld < idOld.Length
                    ' removido (codigo existente na lista atual nao consta
                    ' do listbox no form)
                    o = New BOSAPHGestaoUsuarioServico
                    If o.CarregaAK1(CodUsuario, New Nullable(Of Integer)(idOld(posOld)), Trans) Then
                        bDesloga = True
                        o.Remove(Trans)
                    End If
                    posOld += 1
                End While

                If bDesloga Then
                    ' CodUsuario.Value requires CodUsuario to have a value whenever a removal took
                    ' place; the call shares Trans, so a failure there rolls back the link changes
                    ' as well.
                    DBSAPHGestaoAcesso.DeslogaTodosDispositivosUsuario(CodUsuario.Value, Nothing, Trans)
                End If
                Trans.Commit()
            Catch ex As Exception
                oEx = New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoListaM"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSPlural")), _
                    ex)
                ' On any failure the whole sync is undone; the Connection check skips Rollback
                ' when the transaction has already ended.
                If Not Trans Is Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Finally
                ' The connection is released in Finally, after the commit or rollback and before
                ' the wrapped exception is thrown.
                DBControl.ReleaseDBConnection(oConn)
            End Try

            If Not oEx Is Nothing Then Throw oEx
        End Sub

        ''' <summary>
        ''' Same sync as SalvaListaCodUsuario with the roles swapped: oList holds user codes and
        ''' CodServico is fixed, so links are inserted or deleted for that service. No
        ''' device-related call is made when links are removed.
        ''' </summary>
        Public Shared Sub SalvaListaCodServico(ByVal oList As Object, ByVal CodServico As Nullable(Of Integer))
            Dim oConn As SqlConnection = Nothing
            Dim oEx As ApplicationException = Nothing
            ' Any object with an Items collection works here, since CarregaListaFKCodServico only
            ' clears it and adds SyleNia.ListItem entries.
            Dim listOld As New System.Windows.Forms.ListBox
            Dim Trans As SqlTransaction = Nothing
            Dim items As ArrayList
            Dim oItem As SyleNia.ListItem
            Dim idNew() As Integer
            Dim idOld() As Integer
            Dim posNew As Integer = 0
            Dim posOld As Integer = 0
            Dim achou As Boolean = False
            Dim o As BOSAPHGestaoUsuarioServico

            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSSingular")), _
                    ex)
            End Try

            Try
                Trans = oConn.BeginTransaction

                ' Loads every user currently linked to CodServico; each item's value is a
                ' COD_USUARIO.
                CarregaListaFKCodServico(listOld, CodServico, True, Nothing, 0, Trans)
                items = New ArrayList
                For Each oItem In listOld.Items
                    items.Add(CInt(oItem.Value))
                Next
                items.Sort()
                idOld = CType(items.ToArray(GetType(Integer)), Integer())
                items = New ArrayList
                For Each oItem In oList.Items
                    items.Add(CInt(oItem.Value))
                Next
                items.Sort()
                idNew = CType(items.ToArray(GetType(Integer)), Integer())

                ' Same two-pointer walk over sorted user codes; old [4,7] and new [7,9] removes 4,
                ' keeps 7 and inserts 9.
                While posNew < idNew.Length
                    achou = False
                    While Not achou And posOld < idOld.Length
                        If idNew(posNew) < idOld(posOld) Then
                            ' incluido (codigo nao existe na lista atual)
                            Exit While
                        ElseIf idNew(posNew) = idOld(posOld) Then
                            ' nada a fazer
                            achou = True
                        Else
                            ' removido (codigo existente na lista atual nao consta
                            ' do listbox no form)
                            o = New BOSAPHGestaoUsuarioServico
                            ' The user code comes from the old array and the service is fixed, the
                            ' reverse of the argument order in SalvaListaCodUsuario.
                            If o.CarregaAK1(New Nullable(Of Integer)(idOld(posOld)), CodServico, Trans) Then
                                o.Remove(Trans)
                            End If
                        End If
                        posOld += 1
                    End While
                    If Not achou Then
                        ' incluido (codigo nao existe na lista atual)
                        o = New BOSAPHGestaoUsuarioServico
                        o.CodServico = CodServico
                        o.CodUsuario = idNew(posNew)
                        o.Salva(Trans)
                    End If
                    posNew += 1
                End While
                ' User codes still left in the old array have no counterpart in oList and are
                ' removed.
                While posOld < idOld.Length
                    ' removido (codigo existente na lista atual nao consta
                    ' do listbox no form)
                    o = New BOSAPHGestaoUsuarioServico
                    If o.CarregaAK1(New Nullable(Of Integer)(idOld(posOld)), CodServico, Trans) Then
                        o.Remove(Trans)
                    End If
                    posOld += 1
                End While

                ' Commits only after every insert and delete has succeeded; any exception before
                ' this point goes to the rollback below.
                Trans.Commit()
            Catch ex As Exception
                oEx = New ApplicationException( _
                    String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoListaM"), TeldeRex.ML.Valor("TabGESTAO_USUARIOS_SERVICOSPlural")), _
                    ex)
                If Not Trans Is Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Finally
                DBControl.ReleaseDBConnection(oConn)
            End Try

            If Not oEx Is Nothing Then Throw oEx
        End Sub


    End Class
End Namespace
