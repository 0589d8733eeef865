' Reads and writes rows of the CHECKLIST_TIPOS table: loading one row by code or by name, listing
' rows as items or objects under optional filters, saving, deleting, and finding the types a user
' may answer. Each public method either gets its own connection from DBControl and releases it at
' the end, or runs on the connection of the transaction passed in Trans and leaves that connection
' open for the caller. Queries are built in a StringBuilder from SqlSelect and extended by
' MontaFiltros or MontaFiltrosCheckListsAResponder, and CarregaDR copies each row into a
' BOChecklistTipo. Errors from the query steps are wrapped in ApplicationException and reach the
' caller only after the connection has been released. Salva uses the INT form of TSTAMP to refuse
' updates to rows changed since they were loaded.
Imports System.Text
Imports SyleNia
Imports TeldeRex
Imports System.Data.SqlClient
Namespace Checklist
''' <summary>
''' All members are Shared and keep no state between calls; the only thing carried from one call to
''' the next is the TSTAMP value stored on the BOChecklistTipo object.
''' </summary>
Public Class DBChecklistTipo

#Region "Carrega"
    ''' <summary>
    ''' Returns True and fills obj only when a row with this code exists; with no match obj is left
    ''' exactly as passed and False is returned. obj must already be an instance, because CarregaDR
    ''' writes its fields.
    ''' </summary>
    Public Overloads Shared Function Carrega(ByRef obj As BOChecklistTipo, ByVal CodChecklistTipo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bExist As Boolean = False

        ' Trans is typed Object, so Trans.Connection and the later assignment to oCmd.Transaction
        ' are resolved late at run time. Only when no transaction is given does this method own
        ' the connection and release it at the end.
        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
            End Try
        Else
            conn = Trans.Connection
        End If

        ' A failure here is stored in oEx instead of thrown, so the connection release below
        ' always runs before the error reaches the caller.
        Try

            sb = New StringBuilder
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_CHECKLIST_TIPO = @COD_CHECKLIST_TIPO ")

            Using oCmd = New SqlCommand(sb.ToString, conn)
                oCmd.Parameters.AddWithValue("@COD_CHECKLIST_TIPO", CodChecklistTipo)
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader

                If oDR.Read Then
                    bExist = True
                    Call CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' The reader may still be open if the failure happened while reading, and it must be
            ' closed before the connection is released.
            Call DBControl.FechaDataReader(oDR)

            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(conn)
        End If

        If oEx IsNot Nothing Then
            Throw oEx
        End If

        Return bExist

    End Function


#End Region

#Region "CarregaAK1"
    ''' <summary>
    ''' Same flow as Carrega, matching NOME exactly instead of the code. The result is the Boolean
    ''' bExist returned through an Object, so True means a row was found and obj was filled. If more
    ''' than one row had this name, only the first one read is loaded.
    ''' </summary>
    Public Overloads Shared Function CarregaAK1(ByRef obj As BOChecklistTipo, ByVal Nome As String, Optional ByVal Trans As Object = Nothing) As Object

        Dim conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bExist As Boolean = False

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
            End Try
        Else
            conn = Trans.Connection
        End If

        Try

            Using oCmd = New SqlCommand

                sb = New StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = conn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bExist = True
                    Call CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR keeps FechaDataReader in the Catch from acting on a reader that was
                ' already closed.
                oDR = Nothing

            End Using

        Catch ex As Exception
            Call DBControl.FechaDataReader(oDR)

            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(conn)
        End If

        If oEx IsNot Nothing Then
            Throw oEx
        End If

        Return bExist

    End Function


#End Region

#Region "Carrega Lista"
    ''' <summary>
    ''' Fills oList.Items with one entry per matching type, ordered by NOME, skipping every code
    ''' found in oExceptionList.Items. oList and oExceptionList are typed Object, so their Items
    ''' members are bound late. nMaxReg of 0 or less means no row limit.
    ''' </summary>
    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistTipo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

        Dim conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
            End Try
        Else
            conn = Trans.Connection
        End If

        Try

            Using oCmd = New SqlCommand

                sb = New StringBuilder
                sb.Append("SELECT	")
                ' For nMaxReg = 20 the text becomes "SELECT TOP 20 COD_CHECKLIST_TIPO, NOME ...".
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("COD_CHECKLIST_TIPO, NOME ")
                ' The alias P is required because MontaFiltros writes its conditions as P.column.
                sb.Append("FROM	CHECKLIST_TIPOS AS P ")
                ' bWhere tells the exception clause below whether MontaFiltros already wrote a
                ' WHERE.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' A Nothing or empty exception list adds no clause. With three items the text
                ' becomes "COD_CHECKLIST_TIPO NOT IN ( @Excecao0,@Excecao1,@Excecao2 )", and each
                ' parameter carries the Value of the matching item, so the codes are never placed
                ' in the SQL text.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_CHECKLIST_TIPO NOT IN ( ")
                    Dim sb_in As New StringBuilder
                    Dim nExcecao As Integer = 0
                    For Each Item As ListItem In oExceptionList.Items
                        If sb_in.Length > 0 Then sb_in.Append(",")
                        sb_in.Append("@Excecao" & nExcecao.ToString)
                        oCmd.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, Item.Value)
                        nExcecao += 1
                    Next
                    sb.Append(sb_in.ToString)
                    sb.Append(" ) ")
                End If

                sb.Append("ORDER BY NOME ")

                oCmd.CommandText = sb.ToString
                oCmd.Connection = conn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader

                ' The list is cleared only after the query has run, so if the query fails the
                ' earlier items stay; a failure partway through reading leaves the list partly
                ' filled.
                oList.Items.Clear()
                Do While oDR.Read
                    ' The item is built from NOME (column 1) and then COD_CHECKLIST_TIPO (column
                    ' 0), following the column order of the SELECT above.
                    oList.Items.Add(New ListItem(oDR.Item(1), oDR.Item(0)))
                Loop

                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            Call DBControl.FechaDataReader(oDR)

            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(conn)
        End If

        If oEx IsNot Nothing Then
            Throw oEx
        End If

    End Sub

#End Region

#Region "Carrega Array"

    ''' <summary>
    ''' Returns every matching row as a BOChecklistTipo, in the order the database returns them,
    ''' since no ORDER BY is added. An empty match gives an empty array, not Nothing.
    ''' </summary>
    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroChecklistTipo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistTipo()

        Dim conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim ArrayList As New ArrayList
        Dim obj As BOChecklistTipo

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
            End Try
        Else
            conn = Trans.Connection
        End If

        Try

            Using oCmd = New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' Replace rewrites each "SELECT" in the builder. It runs before MontaFiltros
                    ' appends anything, so only the single SELECT from SqlSelect is affected; for
                    ' nMaxReg = 5 it becomes "SELECT TOP 5".
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = conn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader
                Do While oDR.Read
                    obj = New BOChecklistTipo
                    CarregaDR(oDR, obj)
                    ArrayList.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            Call DBControl.FechaDataReader(oDR)

            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(conn)
        End If

        If oEx IsNot Nothing Then
            Throw oEx
        End If

        ' The ArrayList is converted to a typed array, so the result has exactly the rows read.
        Return CType(ArrayList.ToArray(GetType(BOChecklistTipo)), BOChecklistTipo())

    End Function
#End Region

#Region "MontaFiltros"
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistTipo, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

        If Filtro Is Nothing Then Return

        If Filtro.Ativo.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ATIVO = @Ativo ")
            oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
        End If

        If Filtro.CodChecklistTipo.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CHECKLIST_TIPO = @CodChecklistTipo ")
            oCmd.Parameters.AddWithValue("@CodChecklistTipo", Filtro.CodChecklistTipo.Value)
        End If

        ' In VB a Nothing string compares equal to String.Empty, so a Nome of Nothing also adds no
        ' condition. The value is used as the LIKE pattern just as given, so any wildcards must
        ' already be in Filtro.Nome.
        If Filtro.Nome <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.NOME LIKE @Nome ")
            oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
        End If

        If Filtro.TipoObjeto.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.TIPO_OBJETO = @TipoObjeto ")
            oCmd.Parameters.AddWithValue("@TipoObjeto", Filtro.TipoObjeto.Value)
        End If

        ' Compares against the INT form of TSTAMP, the same form SqlSelect returns. A stamp taken
        ' from an earlier load therefore selects only rows whose stamp is higher.
        If Filtro.Timestamp.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
        End If

    End Sub

#End Region

#Region "SqlSelect"
    ''' <summary>
    ''' The text ends with "FROM CHECKLIST_TIPOS P " and a trailing space, so callers can append a
    ''' WHERE or joins directly. It contains the word SELECT only once, which the Replace calls in
    ''' CarregaArray and ChecklistsAResponder depend on.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As New StringBuilder

        sb.Append("SELECT	P.ATIVO ")
        sb.Append("	,P.COD_CHECKLIST_TIPO ")
        sb.Append("	,P.NOME ")
        sb.Append("	,P.TIPO_OBJETO ")
        ' TSTAMP is returned as an INT so it fits the object's Integer? field and can be compared
        ' as INT on update.
        sb.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	CHECKLIST_TIPOS P ")

        Return sb.ToString

    End Function

#End Region

#Region "CarregaDR"
    ''' <summary>
    ''' Reads columns by name, so it works with any query returning these five columns under these
    ''' names, whatever their order. Each NULL becomes Nothing, except NOME, which becomes
    ''' String.Empty.
    ''' </summary>
    Protected Overloads Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOChecklistTipo)

        If oDR.Item("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = CType(oDR.Item("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If

        If oDR.Item("COD_CHECKLIST_TIPO") IsNot DBNull.Value Then
            obj._CodChecklistTipo = CType(oDR.Item("COD_CHECKLIST_TIPO"), Integer?)
        Else
            obj._CodChecklistTipo = Nothing
        End If

        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = CStr(oDR.Item("NOME"))
        Else
            obj._Nome = String.Empty
        End If

        If oDR.Item("TIPO_OBJETO") IsNot DBNull.Value Then
            obj._TipoObjeto = CType(oDR.Item("TIPO_OBJETO"), Integer?)
        Else
            obj._TipoObjeto = Nothing
        End If

        ' TSTAMP arrives already cast to INT by SqlSelect, which is why the Integer? conversion
        ' works.
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub


#End Region

#Region "Salva"
    ''' <summary>
    ''' Inserts when obj has no code and updates otherwise. After success, obj holds the generated
    ''' code on insert and, in both cases, the stamp now stored in the row. Without Trans it opens
    ''' its own transaction and commits or rolls it back here; with Trans it never commits or rolls
    ''' back and leaves that decision to the caller.
    ''' </summary>
    Public Overloads Shared Sub Salva(ByRef obj As BOChecklistTipo, Optional ByVal Trans As Object = Nothing)

        Dim conn As SqlConnection = Nothing
        Dim bTransExterna As Boolean
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bInsert As Boolean

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            conn = Trans.Connection
        End If

        Try
            ' The transaction is started here and not earlier, so a failure to get a connection
            ' above needs no rollback.
            If Not bTransExterna Then
                Trans = conn.BeginTransaction
            End If

            Using oCmd = New SqlCommand
                oCmd.Connection = conn
                oCmd.Transaction = Trans

                sb = New StringBuilder

                With oCmd
                    ' A missing code is the only sign of a new row. The INSERT leaves out
                    ' COD_CHECKLIST_TIPO and TSTAMP, whose values are read back afterwards.
                    If Not obj._CodChecklistTipo.HasValue Then
                        bInsert = True

                        sb.Append("INSERT INTO CHECKLIST_TIPOS( ")
                        sb.Append("	ATIVO ")
                        sb.Append("	,NOME ")
                        sb.Append("	,TIPO_OBJETO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@ATIVO ")
                        sb.Append("	,@NOME ")
                        sb.Append("	,@TIPO_OBJETO ")
                        sb.Append(") ")

                    Else
                        sb.Append("UPDATE CHECKLIST_TIPOS SET ")
                        sb.Append("	ATIVO = @ATIVO ")
                        sb.Append("	,NOME = @NOME ")
                        sb.Append("	,TIPO_OBJETO = @TIPO_OBJETO ")
                        sb.Append("WHERE	COD_CHECKLIST_TIPO = @COD_CHECKLIST_TIPO ")
                        ' The TSTAMP read by SqlSelect as an INT is compared with the row's INT stamp
                        ' here, so the update only matches if the row is unchanged since it was
                        ' loaded; otherwise no row is affected.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' @TSTAMP is added before ParametrosSqlCommand, which adds the
                        ' @COD_CHECKLIST_TIPO the WHERE needs, because the update has a code.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sb.ToString

                    ' Zero affected rows on an update means the stamp no longer matched or the row
                    ' is gone. The error is stored in oEx, a transaction owned here is rolled
                    ' back, and Exit Try skips reading back the code and stamp; the Finally then
                    ' runs and oEx is thrown after the Try.
                    If .ExecuteNonQuery = 0 Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_TIPOSSingular")))
                        If Not bTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                If bInsert Then
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction, right after the
                    ' INSERT, so it returns the identity value created in this session.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodChecklistTipo = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                oCmd.Parameters.Clear()
                ' This read runs for inserts and updates alike. It uses the code just obtained for
                ' a new row, so it must come after the identity read.
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_TIPOS WHERE COD_CHECKLIST_TIPO = @COD_CHECKLIST_TIPO"
                oCmd.Parameters.AddWithValue("@COD_CHECKLIST_TIPO", obj._CodChecklistTipo.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())

            End Using

            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch objSQLE As SqlException
            ' The two duplicate-key error numbers are reported as a repeated name, building the
            ' message from the NOME column label; every other SqlException gets the general save
            ' error.
            If objSQLE.Number = SQL_CHAVE_DUPLICADA Or objSQLE.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_TIPOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmChecklistTiposColNOME"))), objSQLE)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_TIPOSSingular")), objSQLE)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction's Connection is Nothing once the transaction has been committed
                ' or rolled back, so Rollback is attempted only on a transaction still in
                ' progress.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from the Catch still runs the Finally, which releases the connection and
            ' resets a failed insert before the exception leaves the method.
            Throw oEx
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bInsert AndAlso oEx IsNot Nothing Then obj._CodChecklistTipo = Nothing : obj._Tstamp = Nothing
            ' Only a connection obtained here is released; a caller's transaction keeps its
            ' connection.
            If Not bTransExterna Then
                Call DBControl.ReleaseDBConnection(conn)
            End If
        End Try

        If oEx IsNot Nothing Then
            Throw oEx
        End If

    End Sub


#End Region

#Region "Remove"
    ''' <summary>
    ''' Deletes the row with obj's code inside a transaction owned here unless Trans is given. A row
    ''' that no longer exists affects nothing and is not reported, and the stamp is not checked, so
    ''' a delete succeeds even if the row changed since it was loaded. obj must have a code: .Value
    ''' on an empty code throws, and that is caught below as a removal error.
    ''' </summary>
    Public Overloads Shared Sub Remove(ByRef obj As BOChecklistTipo, Optional ByVal Trans As Object = Nothing)

        Dim conn As SqlConnection = Nothing
        Dim bTransExterna As Boolean
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            conn = Trans.Connection
        End If

        Try
            If Not bTransExterna Then
                Trans = conn.BeginTransaction
            End If

            Using oCmd = New SqlCommand
                oCmd.Connection = conn
                oCmd.Transaction = Trans

                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM CHECKLIST_TIPOS ")
                    sb.Append("WHERE	COD_CHECKLIST_TIPO = @COD_CHECKLIST_TIPO ")
                    .Parameters.AddWithValue("@COD_CHECKLIST_TIPO", obj._CodChecklistTipo.Value)

                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch objSQLE As SqlException
            ' A dependency error number gets a message naming the table; other SQL errors get the
            ' general removal message.
            If objSQLE.Number = SQL_POSSUI_DEPENDENCIAS Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_TIPOSSingular")), objSQLE)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_TIPOSSingular")), objSQLE)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            ' Unlike Salva, neither Catch throws here; the error is kept in oEx, the connection is
            ' released below, and then the error is thrown.
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bTransExterna Then
            Call DBControl.ReleaseDBConnection(conn)
        End If

        If oEx IsNot Nothing Then
            Throw oEx
        End If

    End Sub


#End Region

#Region "ParametrosSqlCommand"
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOChecklistTipo)

        With oCmd
            If obj._CodChecklistTipo.HasValue Then
                .Parameters.AddWithValue("@COD_CHECKLIST_TIPO", obj._CodChecklistTipo.Value)
            End If
            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If
            ' An empty Nome is saved as NULL. Since CarregaDR turns a NULL NOME into String.Empty,
            ' both an empty and a NULL name load as "" and save back as NULL.
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
            If obj._TipoObjeto.HasValue Then
                .Parameters.AddWithValue("@TIPO_OBJETO", obj._TipoObjeto.Value)
            Else
                .Parameters.Add("@TIPO_OBJETO", SqlDbType.Int)
                .Parameters("@TIPO_OBJETO").Value = DBNull.Value
            End If
        End With

    End Sub

#End Region

#Region "Checklists a responder"
    ''' <summary>
    ''' Appends the joins and the WHERE that keep types a user may answer. The path runs from type
    ''' to group link, group, team permission, user permission and permission. It requires a
    ''' Responder permission for CodUsuario, a team type that is either unset or equal to
    ''' CodTipoEquipe, active permission, group and type, and the same TIPO_OBJETO on type and
    ''' group. sb must end at the FROM clause with alias P and no WHERE yet, because this writes its
    ''' own WHERE.
    ''' </summary>
    Protected Shared Sub MontaFiltrosCheckListsAResponder(ByVal CodUsuario As Integer, ByVal CodTipoEquipe As Integer, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand)

        sb.Append("	INNER JOIN	CHECKLIST_GRUPOS_TIPOS TG	ON P.COD_CHECKLIST_TIPO = TG.COD_CHECKLIST_TIPO ")
        sb.Append("	INNER JOIN	CHECKLIST_GRUPOS G	ON TG.COD_CHECKLIST_GRUPO = G.COD_CHECKLIST_GRUPO ")
        sb.Append("	INNER JOIN	CHECKLIST_PERMISSOES_EQUIPES PE		ON G.COD_CHECKLIST_GRUPO = PE.COD_CHECKLIST_GRUPO ")
        sb.Append("	INNER JOIN	CHECKLIST_PERMISSOES_USUARIOS PU	ON PE.COD_CHECKLIST_PERMISSAO = PU.COD_CHECKLIST_PERMISSAO ")
        sb.Append("	INNER JOIN	CHECKLIST_PERMISSOES CP	ON PU.COD_CHECKLIST_PERMISSAO = CP.COD_CHECKLIST_PERMISSAO ")
        sb.AppendFormat("WHERE	CP.TIPO_PERMISSAO = {0} ", CStr(eChecklistTipoPermissao.Responder))
        sb.Append("AND		PU.COD_USUARIO = @CodUsuario ")
        sb.Append("AND		(PE.COD_TIPO_EQUIPE IS NULL OR PE.COD_TIPO_EQUIPE = @CodTipoEquipe ) ")
        sb.Append("AND		CP.ATIVO = 1")
        sb.Append("AND		G.ATIVO = 1")
        sb.Append("AND		P.ATIVO = 1")
        sb.Append("AND		P.TIPO_OBJETO = G.TIPO_OBJETO ")

        oCmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
        oCmd.Parameters.AddWithValue("@CodTipoEquipe", CodTipoEquipe)

    End Sub
    ''' <summary>
    ''' Returns True if at least one type passes the answer filters. TOP 1 stops at the first match,
    ''' and ExecuteScalar returns Nothing when no row comes back, which gives False.
    ''' </summary>
    Public Shared Function ExistemChecklistsAResponder(CodUsuario As Integer, ByVal CodTipoEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim result As Boolean = False

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
            End Try
        Else
            conn = Trans.Connection
        End If

        ' No reader is opened here, so the Catch only needs to wrap the error.
        Try

            Using oCmd = New SqlCommand

                sb = New StringBuilder
                sb.Append("SELECT	TOP 1 P.COD_CHECKLIST_TIPO ")
                sb.Append("FROM	CHECKLIST_TIPOS P ")
                MontaFiltrosCheckListsAResponder(CodUsuario, CodTipoEquipe, sb, oCmd)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = conn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                result = oCmd.ExecuteScalar IsNot Nothing

            End Using

        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(conn)
        End If

        If oEx IsNot Nothing Then
            Throw oEx
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns the full objects for the types the user may answer, or an empty list when there are
    ''' none.
    ''' </summary>
    Public Overloads Shared Function ChecklistsAResponder(ByVal CodUsuario As Integer, ByVal CodTipoEquipe As Integer, Optional ByVal Trans As Object = Nothing) As List(Of BOChecklistTipo)

        Dim conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim result As New List(Of BOChecklistTipo)
        Dim obj As BOChecklistTipo

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(eDatabases.CHK)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
            End Try
        Else
            conn = Trans.Connection
        End If

        Try

            Using oCmd = New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())
                ' DISTINCT is needed because a type reached through several groups or permissions
                ' would otherwise appear once per join path. The Replace runs before the joins are
                ' appended, so only the SqlSelect text changes.
                sb.Replace("SELECT", "SELECT DISTINCT")
                MontaFiltrosCheckListsAResponder(CodUsuario, CodTipoEquipe, sb, oCmd)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = conn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader
                Do While oDR.Read
                    obj = New BOChecklistTipo
                    CarregaDR(oDR, obj)
                    result.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            Call DBControl.FechaDataReader(oDR)

            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_TIPOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            Call DBControl.ReleaseDBConnection(conn)
        End If

        If oEx IsNot Nothing Then
            Throw oEx
        End If

        Return result

    End Function
#End Region

End Class
End Namespace
