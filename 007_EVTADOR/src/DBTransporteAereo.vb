' Reads, lists, inserts, updates and deletes rows of the TRANSPORTES_AEREOS table for
' BOTransporteAereo objects through SqlClient. Each public method either reuses the connection of
' a transaction passed in Trans or opens its own through GetDBConnection, and releases only a
' connection it opened itself. Errors are wrapped in ApplicationException and rethrown only after
' that release. Loading goes through SqlSelect for the columns and CarregaDR to copy one row into
' the object. Salva and Remove change the main table and then the same row in a second
' TRANSPORTES_AEREOS table named from DBControl.UserDW, inside one transaction.
Imports System.Text
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex


Public Class DBTransporteAereo


    Friend BOTransporteAereo As Object

#Region "Carrega Objeto"

    ''' <summary>
    ''' Loads the row whose COD_TRANSP_AEREO equals CodTranspAereo into obj and returns True. With
    ''' no match it returns False and leaves obj's fields as they were. Without Trans, the database
    ''' is chosen by obj.CurrentDB.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTransporteAereo, ByVal CodTranspAereo As Int32, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim DB As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing

        Dim dr As SqlDataReader = Nothing
        Dim Achou As Boolean = False

        ' A connection failure is thrown at once, before the main Try, so there is nothing to
        ' release yet.
        If Trans Is Nothing Then
            Try
                DB = GetDBConnection(obj.CurrentDB)
            Catch erdb As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTRANSPORTES_AEREOSSingular")), erdb)
            End Try
        Else
            ' Trans is typed Object, so Connection and the later Transaction assignment are
            ' resolved at run time.
            DB = Trans.Connection
        End If


        Try

            sb = New StringBuilder()
            sb.Append(SqlSelect())

            sb.Append("WHERE  COD_TRANSP_AEREO = @COD_TRANSP_AEREO ")

            Using cmd As New SqlCommand(sb.ToString(), DB)

                cmd.Parameters.AddWithValue("@COD_TRANSP_AEREO", CodTranspAereo)

                If Trans IsNot Nothing Then
                    ' SqlClient refuses to run a command on a connection with a pending
                    ' transaction unless the command is enlisted in it.
                    cmd.Transaction = Trans
                End If

                dr = cmd.ExecuteReader()
                ' Only the first row is read; any further rows are ignored.
                If dr.Read Then
                    Achou = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
            End Using

        Catch ex1 As Exception
            ' The error is stored rather than thrown so that the connection below is still
            ' released before it reaches the caller.
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTRANSPORTES_AEREOSSingular")), ex1)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(DB)
        End If

        If Not ex Is Nothing Then
            Throw ex
        Else
            Return Achou
        End If

    End Function

    ''' <summary>
    ''' Same flow as Carrega, but the row is matched on NOME by exact equality rather than on the
    ''' code. With no ORDER BY, if several rows share a name, whichever comes first is loaded.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTransporteAereo, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)

        Dim DB As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing

        Dim dr As SqlDataReader = Nothing
        Dim Achou As Boolean = False

        If Trans Is Nothing Then
            Try
                DB = GetDBConnection(obj.CurrentDB)
            Catch erdb As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTRANSPORTES_AEREOSSingular")), erdb)
            End Try
        Else
            DB = Trans.Connection
        End If


        Try

            Using cmd As New SqlCommand()

                sb = New StringBuilder()
                sb.Append(SqlSelect())

                sb.Append("WHERE  NOME = @NOME ")

                cmd.Parameters.AddWithValue("@NOME", Nome)

                cmd.CommandText = sb.ToString()
                cmd.Connection = DB

                If Trans IsNot Nothing Then
                    cmd.Transaction = Trans
                End If

                dr = cmd.ExecuteReader()
                If dr.Read Then
                    Achou = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
                ' Clearing dr keeps the catch block from handing an already closed reader to
                ' FechaDataReader.
                dr = Nothing

            End Using

        Catch ex1 As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTRANSPORTES_AEREOSSingular")), ex1)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(DB)
        End If

        If Not ex Is Nothing Then
            Throw ex
        Else
            Return Achou
        End If

    End Function

#End Region

#Region "CarregaLista"

    ''' <summary>
    ''' Fills oList.Items with one item per matching row, showing NOME and carrying COD_TRANSP_AEREO
    ''' as value, sorted by name. Rows whose code is in oExceptionList are left out. The database
    ''' comes from UseDB, which defaults to Producao, not from an object.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTransporteAereo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim DB As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing

        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                DB = GetDBConnection(UseDB)
            Catch erdb As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTRANSPORTES_AEREOSSingular")), erdb)
            End Try
        Else
            DB = Trans.Connection
        End If

        Try

            Using cmd As New SqlCommand()

                sb = New StringBuilder()
                sb.Append("SELECT	")
                ' A zero or negative nMaxReg adds no limit; nMaxReg = 50 yields "SELECT TOP 50
                ' COD_TRANSP_AEREO, NOME".
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                End If
                sb.Append("COD_TRANSP_AEREO, NOME ")

                ' The alias P is required because MontaFiltros and the exclusion clause use
                ' P-prefixed columns.
                sb.Append("FROM	TRANSPORTES_AEREOS AS P ")

                ' bWhere comes back ByRef so the exclusion clause knows whether to start with
                ' WHERE or AND.
                MontaFiltros(Filtro, sb, cmd, bWhere)

                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' Each excluded item gets its own parameter; three items give "NOT IN (
                    ' @Exc0,@Exc1,@Exc2 )". An empty or missing list skips the clause, so no empty
                    ' IN list is produced.
                    sb.Append(" P.COD_TRANSP_AEREO NOT IN ( ")
                    Dim sb1 As New StringBuilder()
                    Dim nExc As Integer = 0
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If sb1.Length > 0 Then sb1.Append(",")
                        sb1.Append("@Exc" & nExc.ToString())
                        cmd.Parameters.AddWithValue("@Exc" & nExc.ToString(), oItem.Value)
                        nExc += 1
                    Next
                    sb.Append(sb1.ToString())
                    sb.Append(" ) ")

                End If

                ' Column 2 of the select list is NOME.
                sb.Append("ORDER BY 2 ")

                cmd.CommandText = sb.ToString()
                cmd.Connection = DB

                If Trans IsNot Nothing Then
                    cmd.Transaction = Trans
                End If

                dr = cmd.ExecuteReader()

                ' The list is cleared only after the query has run, so a failure before that
                ' leaves the old items. A failure while reading leaves a partial list.
                oList.Items.Clear()

                While dr.Read()
                    oList.Items.Add(New SyleNia.ListItem(CStr(dr(1)), CStr(dr(0))))
                End While

                dr.Close()
                dr = Nothing

            End Using

        Catch ex1 As Exception
            FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTRANSPORTES_AEREOSPlural")), ex1)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(DB)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If

    End Sub

#End Region

#Region "Conecta Objeto"

#End Region

#Region "Monta Filtros"

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTransporteAereo, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then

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

            If Filtro.CodTranspAereo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_TRANSP_AEREO = @CodTranspAereo ")

                oCmd.Parameters.AddWithValue("@CodTranspAereo", Filtro.CodTranspAereo.Value)
            End If

            ' CodTranspAereoI and CodTranspAereoF are inclusive bounds; together they select a
            ' closed range of codes.
            If Filtro.CodTranspAereoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_TRANSP_AEREO >= @CodTranspAereoI ")

                oCmd.Parameters.AddWithValue("@CodTranspAereoI", Filtro.CodTranspAereoI.Value)
            End If

            If Filtro.CodTranspAereoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_TRANSP_AEREO <= @CodTranspAereoF ")

                oCmd.Parameters.AddWithValue("@CodTranspAereoF", Filtro.CodTranspAereoF.Value)
            End If

            ' In VB, Nothing compares equal to "", so both skip the condition. The value goes to
            ' LIKE unchanged, so any wildcard must be part of the value itself.
            If Filtro.Nome <> "" Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.NOME LIKE @Nome ")

                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

            If Filtro.Telefone <> "" Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.TELEFONE LIKE @Telefone ")

                oCmd.Parameters.AddWithValue("@Telefone", Filtro.Telefone)
            End If

        End If
    End Sub

#End Region

#Region "Carrega DataReader"

    ''' <summary>
    ''' Returns the shared column list without WHERE and without alias, ending in a space, so
    ''' callers append their WHERE clause directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As New StringBuilder()

        sb.Append("SELECT	ATIVO ")
        sb.Append("	,COD_TRANSP_AEREO ")
        sb.Append("	,NOME ")
        sb.Append("	,TELEFONE ")
        ' TSTAMP is returned as INT so Salva can compare it in that form for the concurrency
        ' check.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	TRANSPORTES_AEREOS ")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj by column name. NULL in ATIVO, COD_TRANSP_AEREO or
    ''' TSTAMP becomes Nothing; NULL in NOME or TELEFONE becomes String.Empty. ParametrosSqlCommand
    ''' turns those empty strings back into NULL on save.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTransporteAereo)

        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = oDR("ATIVO")
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_TRANSP_AEREO") IsNot DBNull.Value Then
            obj._CodTranspAereo = oDR("COD_TRANSP_AEREO")
        Else
            obj._CodTranspAereo = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = CStr(oDR("NOME"))
        Else
            obj._Nome = String.Empty
        End If
        If oDR("TELEFONE") IsNot DBNull.Value Then
            obj._Telefone = CStr(oDR("TELEFONE"))
        Else
            obj._Telefone = String.Empty
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

#End Region

#Region "Salva Objeto"

    ''' <summary>
    ''' Inserts obj when it has no code, otherwise updates it with a TSTAMP check, then applies the
    ''' same change to the second table. Afterwards obj holds the new code on insert and the current
    ''' TSTAMP. Without Trans it opens, commits or rolls back its own transaction.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTransporteAereo, Optional ByVal Trans As Object = Nothing)
        Dim bInsert As Boolean
        Dim DB As SqlConnection = Nothing

        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing

        ' ExisteTrans is True when the caller owns the transaction; only when it is False does
        ' Salva commit, roll back, dispose or release anything.
        Dim ExisteTrans As Boolean

        If Trans Is Nothing Then
            ExisteTrans = False
            Try
                DB = GetDBConnection(obj.CurrentDB)
            Catch erdb As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTRANSPORTES_AEREOSSingular")), erdb)
            End Try
        Else
            ExisteTrans = True
            DB = Trans.Connection
        End If

        Try

            If Trans Is Nothing Then
                Trans = DB.BeginTransaction
            End If

            Using cmd As New SqlCommand()

                cmd.Connection = DB
                cmd.Transaction = Trans
                sb = New StringBuilder()

                With cmd

                    ' With XACT_ABORT ON, SQL Server rolls back the whole transaction on a
                    ' run-time error, so the main table and the linked-server table stay in step.
                    If DBControl.UtilizarLinkServer Then
                        cmd.CommandText = "SET XACT_ABORT ON"
                        cmd.ExecuteNonQuery()
                    End If

                    ' A code without a value marks a new row. The identity is assigned by the
                    ' database, so COD_TRANSP_AEREO is not in the INSERT list.
                    If Not obj._CodTranspAereo.HasValue Then
                        bInsert = True
                        sb.Append("INSERT INTO TRANSPORTES_AEREOS( ")
                        sb.Append("	ATIVO ")
                        sb.Append("	,NOME ")
                        sb.Append("	,TELEFONE ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@ATIVO ")
                        sb.Append("	,@NOME ")
                        sb.Append("	,@TELEFONE ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE TRANSPORTES_AEREOS SET ")
                        sb.Append("	ATIVO = @ATIVO ")
                        sb.Append("	,NOME = @NOME ")
                        sb.Append("	,TELEFONE = @TELEFONE ")

                        sb.Append("WHERE	COD_TRANSP_AEREO = @COD_TRANSP_AEREO ")

                        ' The row is updated only if its TSTAMP still equals the value read
                        ' through SqlSelect (cast to INT there and here). If another writer
                        ' changed the row since it was loaded, no row matches and the save reports
                        ' changed data.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' @TSTAMP is added here; ParametrosSqlCommand then adds @COD_TRANSP_AEREO
                        ' and the data columns to the same command.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ParametrosSqlCommand(cmd, obj)

                    .CommandText = sb.ToString
                    ' Zero affected rows means the stamp no longer matched or the row was removed.
                    ' An owned transaction is rolled back, and Exit Try goes through Finally
                    ' before ex is thrown at the end.
                    If .ExecuteNonQuery() = 0 Then
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTRANSPORTES_AEREOSSingular")))
                        If Not ExisteTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                End With

                ' The second table lives in the database named by DBControl.UserDW; with a linked
                ' server, that name is prefixed to form a four-part name.
                Dim tb As String
                If DBControl.UtilizarLinkServer Then
                    tb = String.Format("SAPH_Historico.{0}.dbo.TRANSPORTES_AEREOS", DBControl.UserDW)
                Else
                    tb = String.Format("{0}.dbo.TRANSPORTES_AEREOS", DBControl.UserDW)
                End If

                sb = New StringBuilder()
                If bInsert Then
                    cmd.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction right after the
                    ' insert. Storing it in obj makes ParametrosSqlCommand add @COD_TRANSP_AEREO,
                    ' so an identity of 42 also becomes the code of the second table's row.
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodTranspAereo = CInt(cmd.ExecuteScalar)
                    sb.Append(String.Format("INSERT INTO {0}(ATIVO, COD_TRANSP_AEREO, NOME, TELEFONE ", tb))

                    sb.Append(") VALUES ( ")
                    sb.Append("	@ATIVO ")
                    sb.Append("	,@COD_TRANSP_AEREO ")
                    sb.Append("	,@NOME ")
                    sb.Append("	,@TELEFONE ")
                    sb.Append(") ")
                Else
                    ' Clearing drops @TSTAMP, which the second table's UPDATE does not use;
                    ' ParametrosSqlCommand then rebuilds the parameters.
                    cmd.Parameters.Clear()
                    sb.Append(String.Format("UPDATE {0} SET ", tb))
                    sb.Append("	ATIVO = @ATIVO ")
                    sb.Append("	,NOME = @NOME ")
                    sb.Append("	,TELEFONE = @TELEFONE ")
                    sb.Append("WHERE	COD_TRANSP_AEREO = @COD_TRANSP_AEREO ")
                End If

                ParametrosSqlCommand(cmd, obj)

                cmd.CommandText = sb.ToString
                ' If the second table has no matching row, the whole save is rolled back with the
                ' same changed-data message.
                If cmd.ExecuteNonQuery() = 0 Then

                    ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTRANSPORTES_AEREOSSingular")))
                    If Not ExisteTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                cmd.Parameters.Clear()
                cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TRANSPORTES_AEREOS WHERE COD_TRANSP_AEREO = @COD_TRANSP_AEREO"
                cmd.Parameters.AddWithValue("@COD_TRANSP_AEREO", obj._CodTranspAereo.Value)
                obj._Tstamp = CInt(cmd.ExecuteScalar)

            End Using

            ' With a caller's transaction nothing is committed here; the caller decides.
            If Not ExisteTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex_sql As SqlException
            ' Duplicate-key errors get a message saying NOME may not repeat; other SQL errors get
            ' the generic save message.
            If ex_sql.Number = SQL_CHAVE_DUPLICADA Or ex_sql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTRANSPORTES_AEREOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTransportesAereosColNOME"))), ex_sql)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTRANSPORTES_AEREOSSingular")), ex_sql)
            End If
            If Not ExisteTrans AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction has already ended, so
                ' Rollback is skipped in that case.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing inside Catch still runs Finally first, which clears a failed insert's code
            ' and releases the connection.
            Throw ex
        Catch ex1 As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTRANSPORTES_AEREOSSingular")), ex1)
            If Not ExisteTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If bInsert AndAlso ex IsNot Nothing Then obj._CodTranspAereo = Nothing : obj._Tstamp = Nothing
            If Not ExisteTrans Then
                ReleaseDBConnection(DB)
            End If
        End Try

        ' Reached with ex set only through the two Exit Try paths.
        If Not ex Is Nothing Then
            Throw ex
        End If

    End Sub

#End Region

#Region "Remove Objeto"

    ''' <summary>
    ''' Deletes obj's row by code from the main table and then from the second table, inside one
    ''' transaction. If _CodTranspAereo has no value, reading .Value throws; that error is caught
    ''' below and reported as a removal error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTransporteAereo, Optional ByVal Trans As Object = Nothing)
        Dim DB As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim ExisteTrans As Boolean

        If Trans Is Nothing Then
            ExisteTrans = False
            Try
                DB = GetDBConnection(obj.CurrentDB)
            Catch erdb As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTRANSPORTES_AEREOSSingular")), erdb)
            End Try
        Else
            ExisteTrans = True
            DB = Trans.Connection
        End If

        Try

            If Trans Is Nothing Then
                Trans = DB.BeginTransaction
            End If

            Using cmd As New SqlCommand()

                cmd.Connection = DB
                cmd.Transaction = Trans

                With cmd

                    ' Same XACT_ABORT setting as in Salva, so both deletes succeed or fail
                    ' together.
                    If DBControl.UtilizarLinkServer Then
                        cmd.CommandText = "SET XACT_ABORT ON"
                        cmd.ExecuteNonQuery()
                    End If

                    sb = New StringBuilder()
                    sb.Append("DELETE FROM TRANSPORTES_AEREOS ")
                    sb.Append("WHERE	COD_TRANSP_AEREO = @COD_TRANSP_AEREO ")

                    .Parameters.AddWithValue("@COD_TRANSP_AEREO", obj._CodTranspAereo.Value)
                    .CommandText = sb.ToString()
                    ' The affected-row count is not checked, so deleting a code that no longer
                    ' exists completes without error.
                    .ExecuteNonQuery()

                    sb = New StringBuilder()
                    If DBControl.UtilizarLinkServer Then
                        ' The numeric code is written into the SQL text, and the table name
                        ' follows the same linked-server rule as in Salva.
                        sb.Append(String.Format("DELETE FROM {1} WHERE COD_TRANSP_AEREO = {0} ", obj._CodTranspAereo.Value, String.Format("SAPH_Historico.{0}.dbo.TRANSPORTES_AEREOS", DBControl.UserDW)))
                    Else
                        sb.Append(String.Format("DELETE FROM {1} WHERE COD_TRANSP_AEREO = {0} ", obj._CodTranspAereo.Value, String.Format("{0}.dbo.TRANSPORTES_AEREOS", DBControl.UserDW)))
                    End If
                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()

                End With

            End Using

            If Not ExisteTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex2 As SqlClient.SqlException

            ' SQL_POSSUI_DEPENDENCIAS selects a message saying other rows still refer to this one;
            ' any other SQL error gets the generic removal message.
            If ex2.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTRANSPORTES_AEREOSSingular")), ex2)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTRANSPORTES_AEREOSSingular")), ex2)
            End If

            If Not ExisteTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex1 As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTRANSPORTES_AEREOSSingular")), ex1)
            If Not ExisteTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Unlike Salva, Remove releases the connection after the catch blocks, and the stored
        ' error is thrown only then.
        If Not ExisteTrans Then
            ReleaseDBConnection(DB)
        End If

        If Not ex Is Nothing Then
            Throw ex
        End If
    End Sub

#End Region

#Region "Parametros SqlCommand"


    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOTransporteAereo)
        With oCmd

            If obj._CodTranspAereo.HasValue Then
                .Parameters.AddWithValue("@COD_TRANSP_AEREO", obj._CodTranspAereo.Value)
            End If

            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If

            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If

            If obj._Telefone <> String.Empty Then
                .Parameters.AddWithValue("@TELEFONE", obj._Telefone)
            Else
                .Parameters.Add("@TELEFONE", SqlDbType.VarChar)
                .Parameters("@TELEFONE").Value = DBNull.Value
            End If

        End With
    End Sub

#End Region


End Class
