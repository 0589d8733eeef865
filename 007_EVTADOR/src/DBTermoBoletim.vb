' Reads and writes rows of the TERMOS_BOLETIM table for BOTermoBoletim objects. Reads come in
' several shapes: one row by code or by name, a list of name/code pairs, an array of objects, or a
' DataTable. SqlSelect supplies the shared column list, MontaFiltros appends the optional WHERE
' conditions, and CarregaDR copies a reader row into the object's underscore fields. Salva and
' Remove write the main table and a copy of it in the DBControl.UserDW database, both inside one
' transaction. Every public method takes a pooled connection only when no transaction is passed.
' It keeps any failure in excecao, releases that connection, and only then throws.
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex

Public Class DBTermoBoletim

    Friend BOTermoBoletim As Object
    ''' <summary>
    ''' Returns True and fills obj through CarregaDR when a row with the given code exists. It
    ''' returns False and leaves obj untouched otherwise. obj must not be Nothing even when a
    ''' transaction is passed, because without one its CurrentDB picks the database.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTermoBoletim, ByVal CodTermoBoletim As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim Conn As SqlConnection = Nothing
        Dim stSQL As System.Text.StringBuilder
        Dim excecao As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim encontrou As Boolean = False

        ' Connection ownership decides cleanup: a connection fetched here is released below, while
        ' a caller's transaction connection is left open for the caller.
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                ' A connection failure is thrown at once, since there is nothing yet to release.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            stSQL = New System.Text.StringBuilder
            stSQL.Append(SqlSelect)
            stSQL.Append("WHERE  COD_TERMO_BOLETIM = @COD_TERMO_BOLETIM ")

            Using cmd As New SqlCommand(stSQL.ToString, Conn)
                cmd.Parameters.AddWithValue("@COD_TERMO_BOLETIM", CodTermoBoletim)
                ' Trans is late-bound. A command on a connection with a pending transaction has to
                ' be given that transaction before it can run.
                If Trans IsNot Nothing Then cmd.Transaction = Trans

                dr = cmd.ExecuteReader()

                ' Only the first row is read; a code matches at most one row, so a second Read is
                ' not needed.
                If dr.Read() Then
                    encontrou = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()

            End Using

        Catch e As Exception
            ' The error is stored instead of thrown so the connection release below still runs
            ' before the caller sees it.
            DBControl.FechaDataReader(dr)
            excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not excecao Is Nothing Then
            Throw excecao
        Else
            Return encontrou
        End If

    End Function
    ''' <summary>
    ''' Works like Carrega but matches NOME by exact equality. It is declared without a return type,
    ''' so callers receive the Boolean as an Object.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTermoBoletim, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)

        Dim Conn As SqlConnection = Nothing
        Dim stSQL As System.Text.StringBuilder
        Dim excecao As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim encontrou As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            Using theCmd As New SqlCommand
                stSQL = New System.Text.StringBuilder
                stSQL.Append(SqlSelect)
                stSQL.Append("WHERE  NOME = @NOME ")

                theCmd.Parameters.AddWithValue("@NOME", Nome)
                theCmd.CommandText = stSQL.ToString
                theCmd.Connection = Conn
                If Trans IsNot Nothing Then theCmd.Transaction = Trans

                dr = theCmd.ExecuteReader()

                ' With no ORDER BY, if several rows share the name, which one is loaded is up to
                ' the server.
                If dr.Read() Then
                    encontrou = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
                dr = Nothing
            End Using

        Catch e As Exception
            DBControl.FechaDataReader(dr)
            excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not excecao Is Nothing Then
            Throw excecao
        Else
            Return encontrou
        End If

    End Function
    ''' <summary>
    ''' Replaces the contents of oList.Items with one item per matching row, holding NOME as text
    ''' and the code as value. Rows whose code appears among the values of oExceptionList.Items are
    ''' left out. A positive nMaxReg caps the row count.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTermoBoletim, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim Conn As SqlConnection = Nothing
        Dim stSQL As System.Text.StringBuilder
        Dim excecao As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using theCmd As New SqlCommand
                stSQL = New System.Text.StringBuilder
                stSQL.Append("SELECT	")
                ' TOP must sit directly after SELECT, so it is written before the column list;
                ' zero or a negative number means no limit.
                If nMaxReg > 0 Then
                    stSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                stSQL.Append("COD_TERMO_BOLETIM, NOME ")
                ' The alias P is required because MontaFiltros qualifies every column with P.
                stSQL.Append("FROM	TERMOS_BOLETIM AS P ")
                ' MontaFiltros sets bWhere when it wrote a WHERE, which tells the exclusion clause
                ' below whether to open with WHERE or join with AND.
                MontaFiltros(Filtro, stSQL, theCmd, bWhere)
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        stSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        stSQL.Append(" AND ")
                    End If
                    ' Each excluded value gets its own numbered parameter. For two items the
                    ' clause reads NOT IN ( @Excecao0,@Excecao1 ), with the values bound in list
                    ' order.
                    stSQL.Append(" COD_TERMO_BOLETIM NOT IN ( ")
                    Dim sbItens As New System.Text.StringBuilder
                    Dim nItem As Integer = 0
                    For Each Item As SyleNia.ListItem In oExceptionList.Items
                        If sbItens.Length > 0 Then
                            sbItens.Append(",")
                        End If
                        sbItens.Append("@Excecao" & nItem.ToString)
                        theCmd.Parameters.AddWithValue("@Excecao" & nItem.ToString, Item.Value)
                        nItem += 1
                    Next
                    stSQL.Append(sbItens.ToString)
                    stSQL.Append(" ) ")
                End If
                ' Column 2 of this select is NOME, so the list comes back sorted by name.
                stSQL.Append("ORDER BY 2 ")
                theCmd.CommandText = stSQL.ToString
                theCmd.Connection = Conn
                If Trans IsNot Nothing Then theCmd.Transaction = Trans

                dr = theCmd.ExecuteReader()
                ' Clearing happens only after the query has run, so a failing query leaves the
                ' previous list contents in place.
                oList.Items.Clear()
                Do While dr.Read()
                    ' A NULL NOME becomes an empty text, because DBNull.ToString returns an empty
                    ' string.
                    oList.Items.Add(New SyleNia.ListItem(dr(1).ToString(), CStr(dr(0))))
                Loop

                dr.Close()
                dr = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(dr)
            excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not excecao Is Nothing Then
            Throw excecao
        End If

    End Sub
    ''' <summary>
    ''' Returns every matching row as a new BOTermoBoletim whose CurrentDB is set to UseDB, so a
    ''' later Salva on it goes to the same database. No match gives an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTermoBoletim, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTermoBoletim()

        Dim Conn As SqlConnection = Nothing
        Dim stSQL As System.Text.StringBuilder
        Dim excecao As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alRetorno As New ArrayList
        Dim obj As BOTermoBoletim

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using theCmd As New SqlCommand
                stSQL = New System.Text.StringBuilder
                stSQL.Append(SqlSelect)
                If nMaxReg > 0 Then
                    ' The replace runs while the builder holds only the SqlSelect text, which has
                    ' one SELECT. With nMaxReg 10 it becomes SELECT TOP 10 followed by the
                    ' columns.
                    stSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, stSQL, theCmd, bWhere)
                theCmd.CommandText = stSQL.ToString
                theCmd.Connection = Conn
                If Trans IsNot Nothing Then theCmd.Transaction = Trans
                dr = theCmd.ExecuteReader()
                Do While dr.Read()
                    obj = New BOTermoBoletim
                    obj.CurrentDB = UseDB
                    CarregaDR(dr, obj)
                    alRetorno.Add(obj)
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(dr)
            excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not excecao Is Nothing Then
            Throw excecao
        End If
        ' ToArray with the element type builds a typed BOTermoBoletim array, which DirectCast can
        ' then return unchanged.
        Return DirectCast(alRetorno.ToArray(GetType(BOTermoBoletim)), BOTermoBoletim())

    End Function
    ''' <summary>
    ''' Same filtering and row cap as CarregaArray, but the rows are loaded by SqlDataAdapter into a
    ''' DataTable with the SqlSelect columns. No business objects are built.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroTermoBoletim, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable

        Dim Conn As SqlConnection = Nothing
        Dim stSQL As System.Text.StringBuilder
        Dim excecao As ApplicationException = Nothing
        Dim dt As New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using theCmd As New SqlCommand
                stSQL = New System.Text.StringBuilder
                stSQL.Append(SqlSelect)
                If nMaxReg > 0 Then
                    stSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, stSQL, theCmd, bWhere)
                theCmd.CommandText = stSQL.ToString
                theCmd.Connection = Conn
                If Trans IsNot Nothing Then
                    theCmd.Transaction = Trans
                End If
                Dim da As New SqlDataAdapter(theCmd)
                da.Fill(dt)
                da.Dispose()
            End Using
        Catch e As Exception
            ' There is no reader here to close, so the error is only recorded before the
            ' connection is released.
            excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not excecao Is Nothing Then
            Throw excecao
        Else
            Return dt
        End If

    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTermoBoletim, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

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

        If Filtro.CodTermoBoletim.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TERMO_BOLETIM = @CodTermoBoletim ")
            oCmd.Parameters.AddWithValue("@CodTermoBoletim", Filtro.CodTermoBoletim.Value)
        End If

        ' CodTermoBoletimI and CodTermoBoletimF are inclusive bounds; setting both selects a
        ' closed range of codes.
        If Filtro.CodTermoBoletimI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TERMO_BOLETIM >= @CodTermoBoletimI ")
            oCmd.Parameters.AddWithValue("@CodTermoBoletimI", Filtro.CodTermoBoletimI.Value)
        End If

        If Filtro.CodTermoBoletimF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TERMO_BOLETIM <= @CodTermoBoletimF ")
            oCmd.Parameters.AddWithValue("@CodTermoBoletimF", Filtro.CodTermoBoletimF.Value)
        End If

        ' In VB, comparing Nothing with String.Empty using = is True, so a Nothing Nome is skipped
        ' like an empty one. The value goes to LIKE unchanged, so the caller supplies any %
        ' wildcards; without them it matches the whole name.
        If Not Filtro.Nome = String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.NOME LIKE @Nome ")
            oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
        End If

        If Not Filtro.Texto = String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.TEXTO LIKE @Texto ")
            oCmd.Parameters.AddWithValue("@Texto", Filtro.Texto)
        End If

    End Sub
    ''' <summary>
    ''' Builds the column list shared by Carrega, CarregaAK1, CarregaArray and CarregaDT. CarregaDR
    ''' reads these columns by name, so every column it expects must stay in this list.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sbSQL As New System.Text.StringBuilder

        sbSQL.Append("SELECT	ATIVO ")
        sbSQL.Append("	,COD_TERMO_BOLETIM ")
        sbSQL.Append("	,NOME ")
        sbSQL.Append("	,TEXTO ")
        ' TSTAMP is cast to INT so CarregaDR can read it as Int32. Salva compares it in the
        ' same INT form for the concurrency check.
        sbSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' MontaFiltros relies on this alias P in its P.-qualified conditions.
        sbSQL.Append("FROM	TERMOS_BOLETIM P ")

        Return sbSQL.ToString

    End Function
    ''' <summary>
    ''' Copies the current reader row into obj's fields. NULL becomes Nothing for the boolean and
    ''' integer fields and String.Empty for the text fields, so an empty and a NULL text load the
    ''' same way. Each DirectCast needs the exact runtime type: Boolean for ATIVO and Int32 for the
    ''' code and the cast TSTAMP.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTermoBoletim)

        If oDR.Item("ATIVO") Is DBNull.Value Then
            obj._Ativo = Nothing
        Else
            obj._Ativo = DirectCast(oDR.Item("ATIVO"), Boolean)
        End If

        If oDR.Item("COD_TERMO_BOLETIM") Is DBNull.Value Then
            obj._CodTermoBoletim = Nothing
        Else
            obj._CodTermoBoletim = DirectCast(oDR.Item("COD_TERMO_BOLETIM"), Int32)
        End If

        If oDR.Item("NOME") Is DBNull.Value Then
            obj._Nome = String.Empty
        Else
            obj._Nome = CStr(oDR.Item("NOME"))
        End If

        If oDR.Item("TEXTO") Is DBNull.Value Then
            obj._Texto = String.Empty
        Else
            obj._Texto = CStr(oDR.Item("TEXTO"))
        End If

        If oDR.Item("TSTAMP") Is DBNull.Value Then
            obj._Tstamp = Nothing
        Else
            obj._Tstamp = DirectCast(oDR.Item("TSTAMP"), Int32)
        End If

    End Sub
    ''' <summary>
    ''' Inserts when obj has no code and updates otherwise. It then re-reads TSTAMP into obj and,
    ''' unless the connection's database name contains DW, writes the same values into the copy of
    ''' the table in the DBControl.UserDW database. Without a caller transaction all of this runs in
    ''' its own transaction, which is committed only when every step succeeded.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTermoBoletim, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim stSQL As System.Text.StringBuilder
        Dim excecao As ApplicationException = Nothing
        Dim boolNovo As Boolean
        Dim TemTransExterna As Boolean

        If Trans Is Nothing Then
            TemTransExterna = False
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
            End Try
        Else
            TemTransExterna = True
            Conn = Trans.Connection
        End If

        Try
            If Not TemTransExterna Then
                ' Own transaction: begun on the connection fetched above and committed, or rolled
                ' back, here.
                Trans = Conn.BeginTransaction
            End If

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = Conn
                cmd.Transaction = Trans

                ' Unlike Remove, this is also skipped when the connection itself is to a DW
                ' database, the same case in which the copy step below is skipped.
                If DBControl.UtilizarLinkServer AndAlso Not Conn.Database.ToUpper.Contains("DW") Then
                    cmd.CommandText = "SET XACT_ABORT ON"
                    cmd.ExecuteNonQuery()
                End If

                stSQL = New System.Text.StringBuilder
                With cmd
                    ' New versus existing is decided only by whether the code has a value.
                    If Not obj._CodTermoBoletim.HasValue Then
                        boolNovo = True
                        stSQL.Append("INSERT INTO TERMOS_BOLETIM( ")
                        stSQL.Append("	ATIVO ")
                        stSQL.Append("	,NOME ")
                        stSQL.Append("	,TEXTO ")
                        stSQL.Append(") VALUES ( ")
                        stSQL.Append("	@ATIVO ")
                        stSQL.Append("	,@NOME ")
                        stSQL.Append("	,@TEXTO ")
                        stSQL.Append(") ")
                    Else
                        stSQL.Append("UPDATE TERMOS_BOLETIM SET ")
                        stSQL.Append("	ATIVO = @ATIVO ")
                        stSQL.Append("	,NOME = @NOME ")
                        stSQL.Append("	,TEXTO = @TEXTO ")
                        stSQL.Append("WHERE	COD_TERMO_BOLETIM = @COD_TERMO_BOLETIM ")
                        ' This is the concurrency check. SqlSelect reads TSTAMP as INT and the
                        ' column is cast to INT here too, so the update only matches if nobody has saved the row
                        ' since it was loaded. For example, a row loaded with TSTAMP 1500 and then
                        ' saved by another user no longer matches, and zero rows are affected.
                        stSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")

                        ' @COD_TERMO_BOLETIM for the WHERE comes from ParametrosSqlCommand, which
                        ' adds it because the code has a value; for an insert it is not added and
                        ' not needed.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    'Cria os parametros para o comando
                    ParametrosSqlCommand(cmd, obj)

                    .CommandText = stSQL.ToString
                    ' For an update, zero rows means the code is gone or the TSTAMP check failed.
                    ' Only an own transaction is rolled back; a caller's transaction is left for
                    ' the caller. Exit Try goes through Finally, and the stored error is thrown at
                    ' the end of the method.
                    If .ExecuteNonQuery() = 0 Then
                        excecao = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTERMOS_BOLETIMSingular")))
                        If Not TemTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' For an insert, @@IDENTITY selects the row just created; for an update the
                    ' code parameter is still on the command.
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TERMOS_BOLETIM WHERE COD_TERMO_BOLETIM = " & If(boolNovo, "@@IDENTITY", "@COD_TERMO_BOLETIM")
                    ' Refreshing the stamp lets the same object be saved again without failing the
                    ' concurrency check.
                    obj._Tstamp = CInt(.ExecuteScalar)
                End With

                ' ToUpper makes the DW test case-insensitive; on such a connection only the
                ' identity read below remains.
                If Not Conn.Database.ToUpper.Contains("DW") Then

                    Dim sTBDW As String

                    ' Through the link server the copy is reached by a four-part name, otherwise
                    ' by a three-part name on the same server.
                    If DBControl.UtilizarLinkServer Then
                        sTBDW = String.Format("SAPH_Historico.{0}.dbo.TERMOS_BOLETIM", DBControl.UserDW)
                    Else
                        sTBDW = String.Format("{0}.dbo.TERMOS_BOLETIM", DBControl.UserDW)
                    End If

                    stSQL = New System.Text.StringBuilder
                    If boolNovo Then
                        ' Parameters are cleared so ParametrosSqlCommand can add them again
                        ' without duplicate names, this time including the code.
                        cmd.Parameters.Clear()

                        'Controle para Inserts
                        cmd.CommandText = "SELECT @@IDENTITY"
                        ' The new code is read on the same connection and transaction because the
                        ' history insert below writes it explicitly. A failed save clears it
                        ' again in Finally.
                        obj._CodTermoBoletim = CInt(cmd.ExecuteScalar)

                        ' The copy receives the code explicitly, so both tables hold the same key
                        ' for the row.
                        stSQL.Append(String.Format("INSERT INTO {0}(ATIVO, COD_TERMO_BOLETIM, NOME, TEXTO ", sTBDW))
                        stSQL.Append(") VALUES ( ")
                        stSQL.Append("	@ATIVO ")
                        stSQL.Append("	,@COD_TERMO_BOLETIM ")
                        stSQL.Append("	,@NOME ")
                        stSQL.Append("	,@TEXTO ")
                        stSQL.Append(") ")
                    Else
                        cmd.Parameters.Clear()

                        stSQL.Append(String.Format("UPDATE {0} SET ", sTBDW))
                        stSQL.Append("	ATIVO = @ATIVO ")
                        stSQL.Append("	,NOME = @NOME ")
                        stSQL.Append("	,TEXTO = @TEXTO ")
                        stSQL.Append("WHERE	COD_TERMO_BOLETIM = @COD_TERMO_BOLETIM ")
                    End If

                    'Cria os parametros para o comando
                    ParametrosSqlCommand(cmd, obj)

                    cmd.CommandText = stSQL.ToString
                    ' A copy row that is missing on update also counts as changed data, so the
                    ' whole save is undone. For example, a row present in TERMOS_BOLETIM but
                    ' absent from the copy can never be saved.
                    If cmd.ExecuteNonQuery() = 0 Then
                        excecao = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTERMOS_BOLETIMSingular")))
                        If Not TemTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                ElseIf boolNovo Then
                    ' On a DW connection the copy is skipped, but a new object still receives its
                    ' generated code.
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodTermoBoletim = CInt(cmd.ExecuteScalar)
                End If

            End Using
            ' With a caller transaction nothing is committed here; the caller commits or rolls
            ' back both tables together.
            If Not TemTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch eSql As SqlException
            ' Duplicate-key errors get a message saying NOME may not repeat; every other SQL error
            ' gets the generic save message.
            If eSql.Number = SQL_CHAVE_DUPLICADA Or eSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                excecao = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTERMOS_BOLETIMSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTermosBoletimColNOME"))), eSql)
            Else
                excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTERMOS_BOLETIMSingular")), eSql)
            End If
            ' A SqlTransaction's Connection becomes Nothing once the server has ended the
            ' transaction, and then there is nothing left to roll back.
            If Not TemTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Finally still runs before this exception leaves, releasing the connection and
            ' clearing a new object's code.
            Throw excecao
        Catch excecao_Generica As Exception
            excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTERMOS_BOLETIMSingular")), excecao_Generica)
            If Not TemTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw excecao
        Finally
            ' A new object keeps no code after a failed save, so a retry takes the insert path
            ' again instead of updating a row that was rolled back.
            If boolNovo AndAlso excecao IsNot Nothing Then obj._CodTermoBoletim = Nothing
            If Not TemTransExterna Then
                DBControl.ReleaseDBConnection(Conn)
            End If
        End Try

        ' Reached with an error only through the Exit Try paths, which stored the error without
        ' throwing.
        If Not excecao Is Nothing Then
            Throw excecao
        End If

    End Sub
    ''' <summary>
    ''' Deletes the row from TERMOS_BOLETIM and from the copy in the DBControl.UserDW database in
    ''' one transaction. Without a caller transaction it always connects to eDatabases.Producao,
    ''' whatever obj.CurrentDB holds.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTermoBoletim, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim stSQL As System.Text.StringBuilder
        Dim excecao As ApplicationException = Nothing
        Dim TemTransExterna As Boolean

        If Trans Is Nothing Then
            TemTransExterna = False
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
            End Try
        Else
            TemTransExterna = True
            Conn = Trans.Connection
        End If

        Try
            If Not TemTransExterna Then
                Trans = Conn.BeginTransaction
            End If

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = Conn
                cmd.Transaction = Trans

                With cmd

                    If DBControl.UtilizarLinkServer Then
                        'Modificações para contemplar a conexão via Link Server com o Datawarehouse
                        'Linha adicionada para contemplar a colocação obrigatória do SET XACT_ABORT ON, pois a falta dela na 
                        'conexão com o linkserver ocasiona o erro java.sql.sqlexception: Transaction aborted...
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    stSQL = New System.Text.StringBuilder
                    stSQL.Append("DELETE FROM TERMOS_BOLETIM ")
                    stSQL.Append("WHERE	COD_TERMO_BOLETIM = @COD_TERMO_BOLETIM ")

                    ' Nullable.Value throws when obj has no code. The generic handler below then
                    ' reports it as a removal error.
                    .Parameters.AddWithValue("@COD_TERMO_BOLETIM", obj._CodTermoBoletim.Value)

                    .CommandText = stSQL.ToString
                    ' The affected row count is not checked, so deleting a code that no longer
                    ' exists still succeeds.
                    .ExecuteNonQuery()

                    stSQL = New System.Text.StringBuilder
                    ' Unlike Salva, the copy delete runs no matter which database the connection
                    ' points to.
                    If DBControl.UtilizarLinkServer Then
                        ' The integer code is written into the text instead of a parameter. For
                        ' code 42 the statement ends in WHERE COD_TERMO_BOLETIM = 42.
                        stSQL.Append(String.Format("DELETE FROM {1} WHERE COD_TERMO_BOLETIM = {0} ", obj._CodTermoBoletim.Value, String.Format("SAPH_Historico.{0}.dbo.TERMOS_BOLETIM", DBControl.UserDW)))
                    Else
                        stSQL.Append(String.Format("DELETE FROM {1} WHERE COD_TERMO_BOLETIM = {0} ", obj._CodTermoBoletim.Value, String.Format("{0}.dbo.TERMOS_BOLETIM", DBControl.UserDW)))
                    End If

                    .CommandText = stSQL.ToString
                    .ExecuteNonQuery()
                End With

            End Using
            If Not TemTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch eSql As SqlException
            ' A dependency error gets its own message; other SQL errors get the generic removal
            ' message.
            If eSql.Number = SQL_POSSUI_DEPENDENCIAS Then
                excecao = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTERMOS_BOLETIMSingular")), eSql)
            Else
                excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTERMOS_BOLETIMSingular")), eSql)
            End If
            If Not TemTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch e As Exception
            excecao = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTERMOS_BOLETIMSingular")), e)
            If Not TemTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Remove does not throw from its handlers, so this release always runs before the stored
        ' error is thrown.
        If Not TemTransExterna Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not excecao Is Nothing Then
            Throw excecao
        End If

    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BOTermoBoletim)

        With oCmd

            If obj._CodTermoBoletim.HasValue Then
                .Parameters.AddWithValue("@COD_TERMO_BOLETIM", obj._CodTermoBoletim.Value)
            End If

            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = System.DBNull.Value
            End If

            ' <> against String.Empty treats Nothing as empty too, so both are written as NULL.
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = System.DBNull.Value
            End If

            If obj._Texto <> String.Empty Then
                .Parameters.AddWithValue("@TEXTO", obj._Texto)
            Else
                .Parameters.Add("@TEXTO", SqlDbType.VarChar)
                .Parameters("@TEXTO").Value = System.DBNull.Value
            End If
        End With

    End Sub

End Class
