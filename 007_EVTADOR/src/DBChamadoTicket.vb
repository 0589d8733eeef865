' Loads, lists, inserts, updates and deletes rows of the CHAMADOS_TICKETS table, mapping each row
' to a BOChamadoTicket through shared methods. Every query starts from the column list built by
' SqlSelect, and each reader row is copied into an object by CarregaDR, so those two must agree on
' column names. CarregaArray adds an optional WHERE clause through MontaFiltros. Each public
' method either borrows the connection of a caller's transaction or takes its own connection and
' hands it back to DBControl before rethrowing a wrapped error. In that second case Salva and
' Remove also begin and finish their own transaction, and Salva relies on the TSTAMP value stored
' in the object at load time to detect concurrent changes.
#Region " Imports "
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex
#End Region

''' <summary>
''' COD_CT is the key for single-row loads, updates and deletes, while the COD_CHAMADO and
''' COD_PACIENTE pair is the lookup used by CarregaAK1.
''' </summary>
Public Class DBChamadoTicket

    Friend BOChamadoTicket As Object

#Region " Implementation of DBChamadoTicket "

#Region " Carrega "
    ''' <summary>
    ''' Fills obj from the row whose COD_CT equals CodCt and returns True, or returns False and
    ''' leaves obj untouched when no row matches. Trans, when given, must be a SqlTransaction; its
    ''' connection is used and not released here, otherwise a connection for obj.CurrentDB is taken
    ''' and released before returning or throwing.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOChamadoTicket _
                                , ByVal CodCt As Integer _
                                , Optional ByVal Trans As Object = Nothing _
                                ) As Boolean


        Dim oConn As SqlConnection = Nothing
        Dim oReader As SqlDataReader = Nothing
        Dim sb As StringBuilder
        Dim oError As ApplicationException = Nothing
        Dim bFound As Boolean = False

        ' Se a Transação for nula então, pegamos uma conexão e abrimos uma nova transação
        ' Senão, usamos a conexão da transação
        If Trans Is Nothing Then
            Try
                ' A connection failure is rethrown at once, wrapped, since nothing has been
                ' acquired yet that needs releasing.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so Connection is resolved at run time and Trans must really
            ' be a SqlTransaction.
            oConn = CType(Trans.Connection, SqlConnection)
        End If


        Try

            ' Cria e inicializa o comando sql com todos os dados necessários.


            ' SQL para a varedura.
            sb = New StringBuilder
            ' SqlSelect ends with the table alias and a trailing space, which lets the WHERE be
            ' appended directly.
            sb.Append(SqlSelect)

            sb.Append("WHERE  COD_CT = @COD_CT ")

            Using oCmd As New SqlCommand(sb.ToString, oConn)

                oCmd.Parameters.AddWithValue("@COD_CT", CodCt)


                If Not Trans Is Nothing Then
                    ' A command on a connection with an active transaction must be enlisted in it,
                    ' or SqlClient refuses to execute it.
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oReader = oCmd.ExecuteReader
                ' Only the first row is read; any further rows are ignored.
                If oReader.Read Then
                    ' O registro foi encontrado.
                    bFound = True
                    CarregaDR(oReader, obj)
                End If
                ' The reader is closed inside the Using so the connection is free again before it
                ' is released below.
                oReader.Close()

            End Using
        Catch ex As Exception


            ' The error is held rather than thrown so the connection release below still runs; the
            ' reader may be open or Nothing at this point.
            DBControl.FechaDataReader(oReader)
            oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)

        End Try


        If Trans Is Nothing Then
            ' Released only when it was taken here; a borrowed connection stays with the caller's
            ' transaction.
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oError IsNot Nothing Then
            ' Thrown only after cleanup, with the original exception kept as the inner one.
            Throw oError
        End If
        Carrega = bFound
    End Function
#End Region

#Region " CarregaAK1 "
    ''' <summary>
    ''' Same flow as Carrega, but finds the row by the COD_CHAMADO and COD_PACIENTE pair and returns
    ''' whether it was found. With bLock the XLOCK table hint is added, so inside the caller's
    ''' transaction the row read stays exclusively locked until that transaction ends, letting the
    ''' caller read and then change the ticket without another session changing it in between.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOChamadoTicket _
                                  , ByVal CodChamado As Integer _
                                  , ByVal CodPaciente As Integer _
                                  , Optional ByVal Trans As Object = Nothing _
                                  , Optional ByVal bLock As Boolean = False _
                                  )


        Dim oConn As SqlConnection = Nothing
        Dim oReader As SqlDataReader = Nothing
        Dim sb As StringBuilder
        Dim oError As ApplicationException = Nothing
        Dim bFound As Boolean = False

        ' Se a Transação for nula então, pegamos uma conexão e abrimos uma nova transação
        ' Senão, usamos a conexão da transação
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If


        Try

            ' Cria e inicializa o comando sql com todos os dados necessários.
            Using oCmd As New SqlCommand

                ' SQL para a varedura.
                sb = New StringBuilder
                sb.Append(SqlSelect)

                ' The resulting text reads "FROM CHAMADOS_TICKETS P with(XLOCK) WHERE ...", so the
                ' hint has to be appended after the alias and before the conditions.
                If bLock Then sb.Append(" with(XLOCK) ")

                sb.Append("WHERE  COD_CHAMADO = @COD_CHAMADO ")
                ' Each parameter is added as its condition is appended, so text and parameters are
                ' built together before CommandText is set below.
                oCmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado)

                sb.Append("AND  COD_PACIENTE = @COD_PACIENTE ")
                oCmd.Parameters.AddWithValue("@COD_PACIENTE", CodPaciente)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oReader = oCmd.ExecuteReader
                If oReader.Read Then
                    ' O registro foi encontrado.
                    bFound = True
                    CarregaDR(oReader, obj)
                End If
                oReader.Close()
                ' Set to Nothing after closing so the catch block below does not receive an
                ' already closed reader.
                oReader = Nothing

            End Using

        Catch ex As Exception


            DBControl.FechaDataReader(oReader)
            oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)

        End Try


        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oError IsNot Nothing Then
            Throw oError
        End If
        Return bFound
    End Function
#End Region

#Region " CarregaArray "
    ''' <summary>
    ''' Returns every row that matches Filtro, at most nMaxReg rows when nMaxReg is positive, as an
    ''' array that is empty when nothing matches. With no object to ask, the database comes from
    ''' UseDB, Producao by default, and UseDB is ignored when Trans supplies the connection.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChamadoTicket _
                                      , Optional ByVal nMaxReg As Integer = 0 _
                                      , Optional ByVal Trans As Object = Nothing _
                                      , Optional ByVal UseDB As eDatabases = eDatabases.Producao _
                                      ) As BOChamadoTicket()


        Dim oConn As SqlConnection = Nothing
        Dim oReader As SqlDataReader = Nothing
        Dim sb As StringBuilder
        Dim oError As ApplicationException = Nothing
        ' Starts False because SqlSelect contains no WHERE; MontaFiltros uses it to choose between
        ' WHERE and AND.
        Dim bWhere As Boolean = False
        Dim oTicket As BOChamadoTicket
        Dim oTickets As New List(Of BOChamadoTicket)

        ' Se a Transação for nula então, pegamos uma conexão e abrimos uma nova transação
        ' Senão, usamos a conexão da transação
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlConnection)
        End If


        Try

            ' Cria e inicializa o comando sql com todos os dados necessários.
            Using oCmd As New SqlCommand

                ' SQL para a varedura.
                sb = New StringBuilder
                sb.Append(SqlSelect)

                ' Modifica o SQL, caso tenha um limitador de registros.
                If nMaxReg > 0 Then
                    ' Replace acts on every "SELECT" in the builder, which at this point holds
                    ' only the SqlSelect text; with nMaxReg = 50 the query begins "SELECT TOP 50
                    ' COD_CHAMADO". Zero or negative values leave the query unlimited.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                'Monta o WHERE 
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' Set only after MontaFiltros has appended all conditions, so the text and the
                ' parameters match.
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oReader = oCmd.ExecuteReader
                ' Each row gets a fresh object, since CarregaDR overwrites every field of the
                ' object it is given.
                Do While oReader.Read = True
                    oTicket = New BOChamadoTicket
                    CarregaDR(oReader, oTicket)
                    oTickets.Add(oTicket)
                Loop
                oReader.Close()
                oReader = Nothing

            End Using

        Catch ex As Exception


            DBControl.FechaDataReader(oReader)
            ' A separate message key is used for list loads; the partly filled list is never
            ' returned because the error is thrown before the Return.
            oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), _
                                            ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)

        End Try


        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If oError IsNot Nothing Then
            Throw oError
        End If
        Return oTickets.ToArray()
    End Function

#End Region

#Region " MontaFiltros "
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChamadoTicket, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If Filtro.CodChamado IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO = @CodChamado ")
                ' Value unwraps the nullable property; AddWithValue infers the parameter type from
                ' that value.
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If
            If Filtro.CodChamadoI IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
                oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
            End If
            If Filtro.CodChamadoF IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
                oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
            End If
            If Filtro.CodCt IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CT = @CodCt ")
                oCmd.Parameters.AddWithValue("@CodCt", Filtro.CodCt.Value)
            End If
            If Filtro.CodCtI IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CT >= @CodCtI ")
                oCmd.Parameters.AddWithValue("@CodCtI", Filtro.CodCtI.Value)
            End If
            If Filtro.CodCtF IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CT <= @CodCtF ")
                oCmd.Parameters.AddWithValue("@CodCtF", Filtro.CodCtF.Value)
            End If
            If Filtro.CodUsuario IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If
            If Filtro.CodUsuarioI IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
                oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
            End If
            If Filtro.CodUsuarioF IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
                oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
            End If
            ' TICKET is read as DateTime? by CarregaDR, so these three conditions compare date and
            ' time values.
            If Filtro.Ticket IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TICKET = @Ticket ")
                oCmd.Parameters.AddWithValue("@Ticket", Filtro.Ticket.Value)
            End If
            If Filtro.TicketI IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TICKET >= @TicketI ")
                oCmd.Parameters.AddWithValue("@TicketI", Filtro.TicketI.Value)
            End If
            If Filtro.TicketF IsNot Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TICKET <= @TicketF ")
                oCmd.Parameters.AddWithValue("@TicketF", Filtro.TicketF.Value)
            End If
        End If
    End Sub
#End Region

#Region " SqlSelect "
    ''' <summary>
    ''' Builds the shared column list and FROM clause, aliasing the table as P so the conditions
    ''' from MontaFiltros can qualify columns as P.COLUMN. No WHERE is included; each caller adds
    ''' its own.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT	COD_CHAMADO ")
        sb.Append("	,COD_CT ")
        sb.Append("	,COD_USUARIO ")
        sb.Append("	,COD_PACIENTE ")
        sb.Append("	,TICKET ")
        ' TSTAMP is read as INT so it fits the Integer? field. Salva compares it with
        ' the stored row version cast to INT.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' The trailing space lets callers append a hint or a WHERE without adding a separator.
        sb.Append("FROM	CHAMADOS_TICKETS P ")
        Return sb.ToString
    End Function
#End Region

#Region " CarregaDR "
    ''' <summary>
    ''' Copies the current row of oDR into obj, so the caller must already have called Read and got
    ''' True. Columns are read by name, so each of the six must appear in SqlSelect. DBNull becomes
    ''' Nothing in the nullable field, and every field is written, so no value from an earlier load
    ''' survives.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader _
                                 , ByRef obj As BOChamadoTicket)

        ' Recebe um SqlDataReader e carrega um BOChamadoTicket
        If oDR.Item("COD_CHAMADO") IsNot System.DBNull.Value Then
            obj._CodChamado = CType(oDR.Item("COD_CHAMADO"), Integer?)
        Else
            obj._CodChamado = Nothing
        End If

        If oDR.Item("COD_CT") IsNot System.DBNull.Value Then
            obj._CodCt = CType(oDR.Item("COD_CT"), Integer?)
        Else
            obj._CodCt = Nothing
        End If

        If oDR.Item("COD_PACIENTE") IsNot System.DBNull.Value Then
            obj._CodPaciente = CType(oDR.Item("COD_PACIENTE"), Integer?)
        Else
            obj._CodPaciente = Nothing
        End If

        If oDR.Item("COD_USUARIO") IsNot System.DBNull.Value Then
            obj._CodUsuario = CType(oDR.Item("COD_USUARIO"), Integer?)
        Else
            obj._CodUsuario = Nothing
        End If

        If oDR.Item("TICKET") IsNot System.DBNull.Value Then
            obj._Ticket = CType(oDR.Item("TICKET"), DateTime?)
        Else
            obj._Ticket = Nothing
        End If

        If oDR.Item("TSTAMP") IsNot System.DBNull.Value Then
            ' This conversion to Integer? works because SqlSelect casts TSTAMP to INT.
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub
#End Region


#Region " Salva "
    ''' <summary>
    ''' Inserts obj when _CodCt has no value and updates it otherwise, then reads _CodCt and _Tstamp
    ''' back from the database. An update changes the row only if its stored TSTAMP, cast to INT,
    ''' still equals obj._Tstamp; if another save happened since the object was loaded, no row
    ''' matches and a "data changed" error is thrown. With a caller's Trans every statement runs in
    ''' it and the caller must commit; without one, this method commits on success and rolls back on
    ''' any failure.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOChamadoTicket, Optional ByVal Trans As Object = Nothing)


        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oError As ApplicationException = Nothing
        Dim bIsNew As Boolean
        Dim bExternalTrans As Boolean

        ' Se a Transação for nula então, pegamos uma conexão e abrimos uma nova transação
        ' Senão, usamos a conexão da transação
        If Trans Is Nothing Then
            ' bExternalTrans is False when no transaction was passed. This method then begins, commits
            ' or rolls back its own transaction and releases its own connection.
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)

            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)
            End Try
        Else
            ' bExternalTrans is True when the caller's transaction is used. It is neither committed,
            ' rolled back nor disposed here, and the connection stays with the caller.
            bExternalTrans = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If


        Try

            If bExternalTrans = False Then
                ' A private transaction lets the write and the read-backs after it commit or roll
                ' back together.
                Trans = oConn.BeginTransaction()
            End If

            ' Cria e inicializa o comando sql com todos os dados necessários.
            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                sb = New StringBuilder

                With oCmd


                    ' A missing _CodCt marks a new row; COD_CT comes from the table's identity
                    ' value, so the INSERT lists neither it nor TSTAMP.
                    If Not obj._CodCt.HasValue Then
                        bIsNew = True
                        sb.Append("INSERT INTO CHAMADOS_TICKETS( ")
                        sb.Append("	COD_CHAMADO ")
                        sb.Append("	,COD_PACIENTE ")
                        sb.Append("	,COD_USUARIO ")
                        sb.Append("	,TICKET ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_CHAMADO ")
                        sb.Append("	,@COD_PACIENTE ")
                        sb.Append("	,@COD_USUARIO ")
                        sb.Append("	,@TICKET ")
                        sb.Append(") ")

                    Else
                        sb.Append("UPDATE CHAMADOS_TICKETS SET ")
                        sb.Append("	COD_CHAMADO = @COD_CHAMADO ")
                        sb.Append("	,COD_PACIENTE = @COD_PACIENTE ")
                        sb.Append("	,COD_USUARIO = @COD_USUARIO ")
                        sb.Append("	,TICKET = @TICKET ")
                        sb.Append("WHERE	COD_CT = @COD_CT ")
                        .Parameters.AddWithValue("@COD_CT", obj._CodCt.Value)
                        ' Concurrency check: if obj was loaded with _Tstamp 100 and the stored
                        ' stamp, cast to INT, is now any other value, the UPDATE affects zero
                        ' rows.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    If obj._CodChamado IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    Else
                        ' With no value to infer a type from, the parameter is declared with an
                        ' explicit type and given DBNull, so the column is written as NULL.
                        .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                        .Parameters("@COD_CHAMADO").Value = System.DBNull.Value
                    End If
                    If obj._CodPaciente IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
                    Else
                        .Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
                        .Parameters("@COD_PACIENTE").Value = System.DBNull.Value
                    End If
                    If obj._CodUsuario IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                        .Parameters("@COD_USUARIO").Value = System.DBNull.Value
                    End If
                    If obj._Ticket IsNot Nothing Then
                        .Parameters.AddWithValue("@TICKET", obj._Ticket.Value)
                    Else
                        .Parameters.Add("@TICKET", SqlDbType.DateTime)
                        .Parameters("@TICKET").Value = System.DBNull.Value
                    End If

                    .CommandText = sb.ToString

                    ' For an UPDATE, zero affected rows means the key or the stamp no longer
                    ' matches the stored row.
                    If .ExecuteNonQuery() = 0 Then
                        oError = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHAMADOS_TICKETSSingular")))

                        If bExternalTrans = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the read-backs and the commit, runs the Finally block,
                        ' and the error is thrown after it; a caller's transaction is left for the
                        ' caller to roll back.
                        Exit Try
                    End If

                End With

                If bIsNew Then
                    oCmd.Parameters.Clear()
                    ' Runs on the same connection and transaction right after the INSERT, so it
                    ' reads the identity value just created there.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodCt = CType(oCmd.ExecuteScalar, Integer)
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value.
                oCmd.Parameters.Clear()
                ' Runs after both inserts and updates, because the stored stamp changes whenever
                ' the row is written.
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHAMADOS_TICKETS WHERE COD_CT = @COD_CT"
                oCmd.Parameters.AddWithValue("@COD_CT", obj._CodCt.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())

            End Using

            If bExternalTrans = False Then
                ' The commit comes only after the read-backs, so a failure in them also rolls back
                ' the write.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If


        Catch ex As SqlException

            ' Both duplicate-key error numbers get a message saying that COD_CHAMADO values may
            ' not repeat; any other SQL error gets the general save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oError = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), _
                                                               ML.Valor("TabCHAMADOS_TICKETSSingular"), _
                                                               String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmChamadosTicketsColCOD_CHAMADO"))), ex)
            Else
                oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                                                               ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)
            End If


            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction has already ended, for
                ' instance after the server rolled it back, and Rollback would then throw, so it
                ' is skipped.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            ' Thrown from the catch, but the Finally block still runs to reset a new object and
            ' release the connection.
            Throw oError

        Catch ex As Exception

            oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                                                           ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)

            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

            Throw oError

        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bIsNew AndAlso oError IsNot Nothing Then obj._CodCt = Nothing : obj._Tstamp = Nothing
            ' Only a connection taken here is released; the caller keeps the connection of its own
            ' transaction.
            If bExternalTrans = False Then
                DBControl.ReleaseDBConnection(oConn)
            End If

        End Try

        ' Reached with an error only on the zero-rows path, because both catch blocks throw.
        If oError IsNot Nothing Then
            Throw oError
        End If


    End Sub
#End Region

#Region " Remove "
    ''' <summary>
    ''' Deletes the row whose COD_CT equals obj._CodCt, leaving obj itself unchanged. _CodCt must
    ''' have a value, otherwise Value throws and the error is wrapped as a removal failure. The
    ''' affected row count is not checked, so deleting a row that no longer exists completes without
    ''' error. Transaction handling matches Salva: a caller's Trans is used as it is, otherwise a
    ''' private transaction is committed or rolled back here.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOChamadoTicket, Optional ByVal Trans As Object = Nothing)


        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oError As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        ' Se a Transação for nula então, pegamos uma conexão e abrimos uma nova transação
        ' Senão, usamos a conexão da transação
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oConn = CType(Trans.Connection, SqlConnection)
        End If


        Try

            If bExternalTrans = False Then
                Trans = oConn.BeginTransaction()
            End If

            ' Cria e inicializa o comando sql com todos os dados necessários.
            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)

                With oCmd


                    sb = New StringBuilder

                    sb.Append("DELETE FROM CHAMADOS_TICKETS ")
                    sb.Append("WHERE	COD_CT = @COD_CT ")
                    .Parameters.AddWithValue("@COD_CT", obj._CodCt.Value)

                    .CommandText = sb.ToString
                    .ExecuteNonQuery()


                End With

            End Using

            If bExternalTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If


        Catch ex As SqlException

            ' The error number constant SQL_POSSUI_DEPENDENCIAS selects a separate dependency
            ' message; any other SQL error gets the general removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oError = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)
            Else
                oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)
            End If


            ' Unlike Salva, these catch blocks do not throw; the wrapped error is thrown after the
            ' Finally block has released the connection.
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception

            oError = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                       ML.Valor("TabCHAMADOS_TICKETSSingular")), ex)

            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Finally
            If bExternalTrans = False Then
                DBControl.ReleaseDBConnection(oConn)
            End If

        End Try

        If oError IsNot Nothing Then
            Throw oError
        End If

    End Sub
#End Region

#End Region


End Class
