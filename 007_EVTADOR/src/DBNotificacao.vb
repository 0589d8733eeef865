' Reads, lists, saves and deletes rows of the SQL Server table Notificacoes for BONotificacao
' objects. Each public method either opens its own connection through DBControl or reuses the
' connection of a transaction the caller passes in, and it releases only connections it opened.
' Single-row loads append a WHERE to SqlSelect and copy the row into the object's fields through
' CarregaDR. The list method builds its WHERE through MontaFiltros. Salva and Remove change
' Notificacoes and then make the same change to a second Notificacoes table named from
' DBControl.UserDW, all in one transaction, so both tables change together or not at all.
Imports SyleNia
Imports TeldeRex
Imports System.Data.SqlClient
Imports System.Text

Public Class DBNotificacao
    Friend BONotificacao As Object

    ''' <summary>
    ''' Returns True and fills obj when a row with this Cod_Notificacao exists, and returns False
    ''' without touching obj otherwise. Query errors are held in oEx rather than thrown at once, so
    ''' a connection opened here is released before the wrapped error is rethrown.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BONotificacao, ByVal CodNotificacao As Integer, Optional ByVal Trans As Object = Nothing) _
            As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bExists As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabNotificacaoSSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            sb = New StringBuilder
            sb.Append(SqlSelect)
            sb.Append("WHERE  Cod_Notificacao = @Cod_Notificacao ")

            Using oCmd As New SqlCommand(sb.ToString, oConn)
                oCmd.Parameters.AddWithValue("@Cod_Notificacao", CodNotificacao)
                If Not Trans Is Nothing Then
                    ' SqlClient refuses to run a command on a connection with a pending
                    ' transaction unless the command is enlisted in that transaction.
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader
                ' Only the first row is read, so at most one object is loaded.
                If oDR.Read Then
                    bExists = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The reader may still be open when the query or CarregaDR fails, and it must be
            ' closed before the connection is released.
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabNotificacaoSSingular")), ex)
        End Try
        ' A connection taken from the caller's transaction stays open for the caller.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If Not oEx Is Nothing Then
            Throw oEx
        End If
        Return bExists
    End Function

    ''' <summary>
    ''' Without a transaction this connects to obj.CurrentDB.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BONotificacao, ByVal CodCliente As String, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bExists As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabNotificacaoSSingular")), ex)
            End Try
        Else
            ' With a caller transaction, obj.CurrentDB is ignored and the transaction's connection
            ' is used.
            oConn = Trans.Connection
        End If

        Try
            oCmd = New SqlCommand
            Try
                sb = New StringBuilder
                sb.Append(SqlSelect)
                sb.Append("WHERE  Cod_Cliente = @Cod_Cliente ")
                oCmd.Parameters.AddWithValue("@Cod_Cliente", CodCliente)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader
                If oDR.Read Then
                    bExists = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing the reference after Close means the catch block gets Nothing rather
                ' than a closed reader if disposing the command fails.
                oDR = Nothing
            Finally
                ' The command is disposed whether or not the query threw, and any exception then
                ' reaches the outer catch.
                If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
            End Try
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabNotificacaoSSingular")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If Not oEx Is Nothing Then
            Throw oEx
        End If
        Return bExists
    End Function

    ''' <summary>
    ''' Replaces the contents of oList.Items with one ListItem per matching row, sorted by
    ''' Cod_Cliente. Unlike the single-row loads, the database comes from UseDB rather than from an
    ''' object. nMaxReg of zero or less means no row limit. oList and oExceptionList are late-bound
    ''' and need an Items collection.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroNotificacao, ByVal oExceptionList As Object,
                                        Optional ByVal nMaxReg As Integer = 0,
                                        Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)

        Dim oConn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabNotificacaoSSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            oCmd = New SqlCommand
            Try
                sb = New StringBuilder
                sb.Append("SELECT	")
                If nMaxReg > 0 Then
                    ' For example nMaxReg = 50 makes the query start "SELECT TOP 50
                    ' Cod_Notificacao, Cod_Cliente".
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("Cod_Notificacao, Cod_Cliente ")
                ' The alias P is required because MontaFiltros qualifies every column with it.
                sb.Append("FROM	Notificacoes AS P ")
                ' MontaFiltros sets bWhere when it writes a WHERE, which tells the exclusion
                ' clause below whether to start with WHERE or AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                If Not oExceptionList Is Nothing Then
                    ' An empty exclusion list adds nothing, because "NOT IN ( )" with no values is
                    ' not valid SQL.
                    If oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            sb.Append(" WHERE ")
                            bWhere = True
                        Else
                            sb.Append(" AND ")
                        End If
                        sb.Append(" Cod_Notificacao NOT IN ( ")
                        Dim sb1 As New StringBuilder
                        Dim nExcecao As Integer = 0
                        ' Each excluded value gets its own numbered parameter. Three items give
                        ' "Cod_Notificacao NOT IN ( @Excecao0,@Excecao1,@Excecao2 )" with the item
                        ' values bound in order.
                        For Each item As ListItem In oExceptionList.Items
                            If sb1.Length > 0 Then
                                sb1.Append(",")
                            End If
                            sb1.Append("@Excecao" & nExcecao.ToString)
                            oCmd.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, item.Value)
                            nExcecao += 1
                        Next
                        sb.Append(sb1.ToString)
                        sb.Append(" ) ")
                    End If
                End If
                ' Sorts on the second selected column, Cod_Cliente.
                sb.Append("ORDER BY 2 ")
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader
                ' The list is cleared only after the query has run, so a failed ExecuteReader
                ' leaves the previous items in place.
                oList.Items.Clear()
                Do While oDR.Read
                    ' Column 1 (Cod_Cliente, as a string) is the first constructor argument and
                    ' column 0 (Cod_Notificacao) the second.
                    oList.Items.Add(New ListItem(oDR.Item(1).ToString(), oDR.Item(0)))
                Loop
                oDR.Close()
                oDR = Nothing
            Finally
                If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
            End Try
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabNotificacaoSPlural")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroNotificacao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand,
                                      ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Filtro.CodNotificacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.Cod_Notificacao = @CodNotificacao ")
                oCmd.Parameters.AddWithValue("@CodNotificacao", Filtro.CodNotificacao.Value)
            End If
            ' CodNotificacaoI and CodNotificacaoF are inclusive bounds and can be used alone or
            ' together.
            If Filtro.CodNotificacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.Cod_Notificacao >= @CodNotificacaoI ")
                oCmd.Parameters.AddWithValue("@CodNotificacaoI", Filtro.CodNotificacaoI.Value)
            End If
            If Filtro.CodNotificacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.Cod_Notificacao <= @CodNotificacaoF ")
                oCmd.Parameters.AddWithValue("@CodNotificacaoF", Filtro.CodNotificacaoF.Value)
            End If
            ' In VB a Nothing string equals String.Empty, so an unset text filter is skipped too.
            If Filtro.CodCliente <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The value goes to LIKE unchanged, so any wildcards must already be in the filter
                ' text. Without them this is an exact match.
                sb.Append("	P.Cod_Cliente LIKE @Cod_Cliente ")
                oCmd.Parameters.AddWithValue("@Cod_Cliente", Filtro.CodCliente)
            End If
            If Filtro.Notificacao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.Notificacao LIKE @Notificacao ")
                oCmd.Parameters.AddWithValue("@Notificacao", Filtro.Notificacao)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The column names here are the ones CarregaDR reads. The text ends with "FROM Notificacoes "
    ''' plus a space, so callers can append a WHERE directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As StringBuilder

        sb = New StringBuilder
        sb.Append("SELECT ")
        sb.Append("	Cod_Notificacao ")
        sb.Append("	,Cod_Cliente ")
        ' TSTAMP is cast to INT so it fits the object's Nullable(Of Integer) field and can be
        ' compared in the guarded UPDATE in Salva.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("	,Notificacao ")
        sb.Append("FROM	Notificacoes ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields by column name. SQL NULL becomes Nothing for
    ''' the integer fields and String.Empty for the text fields.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BONotificacao)
        If oDR.Item("Cod_Notificacao") IsNot System.DBNull.Value Then
            obj._CodNotificacao = CType(oDR.Item("Cod_Notificacao"), System.Nullable(Of Integer))
        Else
            obj._CodNotificacao = Nothing
        End If

        If oDR.Item("Cod_Cliente") IsNot System.DBNull.Value Then
            obj._CodCliente = CType(oDR.Item("Cod_Cliente"), System.String)
        Else
            obj._CodCliente = String.Empty
        End If

        If oDR.Item("TSTAMP") IsNot System.DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), System.Nullable(Of Integer))
        Else
            obj._Tstamp = Nothing
        End If

        If oDR.Item("Notificacao") IsNot System.DBNull.Value Then
            obj._Notificacao = CType(oDR.Item("Notificacao"), System.String)
        Else
            obj._Notificacao = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' Inserts when obj has no Cod_Notificacao and updates otherwise. The update only matches a row
    ''' whose TSTAMP still equals the value loaded into obj, so zero affected rows means the row was
    ''' changed or removed since it was read. After the main write it repeats the write on the
    ''' second table and reads back TSTAMP. With a caller transaction, Salva never commits or rolls
    ''' back. It only throws and leaves that to the caller.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BONotificacao, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bTransControl As Boolean
        Dim bInsert As Boolean

        If Trans Is Nothing Then
            bTransControl = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabNotificacaoSSingular")), ex)
            End Try
        Else
            bTransControl = True
            oConn = Trans.Connection
        End If
        Try
            If Not bTransControl Then
                ' Salva's own transaction lets the main write, the second table write and the
                ' TSTAMP read commit or roll back as one unit.
                Trans = oConn.BeginTransaction()
            End If
            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)
                If DBControl.UtilizarLinkServer Then
                    ' SQL Server requires XACT_ABORT ON for data changes inside a transaction that
                    ' reach a linked server, which the second table write does when
                    ' UtilizarLinkServer is set.
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If
                sb = New StringBuilder
                With oCmd
                    If obj._CodNotificacao Is Nothing Then
                        bInsert = True
                        sb.Append("INSERT INTO Notificacoes( ")
                        sb.Append("	COD_CLIENTE ")
                        sb.Append("	,NOTIFICACAO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_CLIENTE ")
                        sb.Append("	,@NOTIFICACAO ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE Notificacoes SET ")
                        sb.Append("	COD_CLIENTE = @COD_CLIENTE ")
                        sb.Append("	,NOTIFICACAO = @NOTIFICACAO ")
                        sb.Append("WHERE	Cod_Notificacao = @Cod_Notificacao ")
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

                    End If
                    ' ParametrosSqlCommand adds @Cod_Notificacao only when the id is known, so the
                    ' INSERT gets just the two column values.
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sb.ToString
                    ' For an INSERT zero rows is not expected. For an UPDATE it is the concurrency
                    ' check failing.
                    If .ExecuteNonQuery = 0 Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabNotificacaoSSingular")))
                        If Not bTransControl Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' With a linked server the name has four parts,
                ' "SAPH_Historico.<UserDW>.dbo.Notificacoes". Otherwise it has three parts,
                ' "<UserDW>.dbo.Notificacoes".
                Dim sTable As String
                If DBControl.UtilizarLinkServer Then
                    sTable = String.Format("SAPH_Historico.{0}.dbo.Notificacoes", DBControl.UserDW)
                Else
                    sTable = String.Format("{0}.dbo.Notificacoes", DBControl.UserDW)
                End If

                sb = New StringBuilder
                If bInsert Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' @@IDENTITY returns the last identity value created in this session. Storing
                    ' it in obj gives the second table insert and the TSTAMP read the new id.
                    obj._CodNotificacao = CInt(oCmd.ExecuteScalar)
                    sb.Append(String.Format("INSERT INTO {0}(Cod_Notificacao, COD_CLIENTE, NOTIFICACAO ", sTable))
                    sb.Append(") VALUES ( ")
                    sb.Append("	@Cod_Notificacao ")
                    sb.Append("	,@COD_CLIENTE ")
                    sb.Append("	,@NOTIFICACAO ")
                    sb.Append(") ")
                Else
                    ' The second table update has no TSTAMP condition, so @TSTAMP is dropped along
                    ' with the other parameters.
                    oCmd.Parameters.Clear()
                    sb.Append(String.Format("UPDATE {0} SET ", sTable))
                    sb.Append("	COD_CLIENTE = @COD_CLIENTE ")
                    sb.Append("	,NOTIFICACAO = @NOTIFICACAO ")
                    sb.Append("WHERE	Cod_Notificacao = @Cod_Notificacao ")
                End If

                ParametrosSqlCommand(oCmd, obj)

                oCmd.CommandText = sb.ToString
                ' A second table row that is missing during an update also counts as zero rows and
                ' raises the same error as a concurrency conflict.
                If oCmd.ExecuteNonQuery = 0 Then
                    oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabNotificacaoSSingular")))
                    If Not bTransControl Then
                        Trans.Rollback()
                        ' Clearing the id keeps obj marked as new, so a retry inserts again
                        ' instead of updating a row that was rolled back.
                        If bInsert Then obj._CodNotificacao = Nothing
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM Notificacoes WHERE Cod_Notificacao = @Cod_Notificacao"
                oCmd.Parameters.AddWithValue("@Cod_Notificacao", obj._CodNotificacao.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using
            If Not bTransControl Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' Both duplicate-key error numbers produce the "already registered" message. Any other
            ' SQL error produces the general save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then  ' Duplicate Key / Cannot insert duplicate key
                oEx = New ApplicationException(
                        String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabNotificacaoSSingular"),
                                      String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmNotificacaosColNOME"))), ex)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabNotificacaoSSingular")), ex)
            End If
            If Not bTransControl AndAlso Trans IsNot Nothing Then
                ' After a commit or rollback, SqlTransaction.Connection is Nothing, so this check
                ' avoids rolling back a transaction that is already finished.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                If bInsert Then obj._CodNotificacao = Nothing
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing here still runs Finally, so a connection opened by Salva is released.
            Throw oEx
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabNotificacaoSSingular")), ex)
            If Not bTransControl AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                If bInsert Then obj._CodNotificacao = Nothing
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Finally
            If Not bTransControl Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try
        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub

    ''' <summary>
    ''' Deletes obj's row from Notificacoes and then from the second table, in Salva's own
    ''' transaction or in the caller's. obj must have a Cod_Notificacao. Otherwise .Value throws
    ''' inside the Try and the error is reported as a removal failure. Affected row counts are not
    ''' checked, so deleting a row that does not exist succeeds silently. obj's fields are left as
    ''' they were.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BONotificacao, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bTransControl As Boolean

        If Trans Is Nothing Then
            bTransControl = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabNotificacaoSSingular")), ex)
            End Try
        Else
            bTransControl = True
            oConn = Trans.Connection
        End If
        Try
            If Not bTransControl Then
                Trans = oConn.BeginTransaction
            End If
            oCmd = New SqlCommand
            Try
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlTransaction)
                With oCmd
                    If DBControl.UtilizarLinkServer Then
                        ' As in Salva, linked-server deletes inside a transaction need XACT_ABORT
                        ' ON.
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If
                    sb = New StringBuilder
                    sb.Append("DELETE FROM Notificacoes ")
                    sb.Append("WHERE	Cod_Notificacao = @Cod_Notificacao ")
                    .Parameters.AddWithValue("@Cod_Notificacao", obj._CodNotificacao.Value)

                    .CommandText = sb.ToString
                    .ExecuteNonQuery()

                    sb = New StringBuilder
                    If DBControl.UtilizarLinkServer Then
                        ' The id is formatted into the text as an integer rather than bound as a
                        ' parameter. The table is named as in Salva.
                        sb.Append(String.Format("DELETE FROM {1} WHERE Cod_Notificacao = {0} ", obj._CodNotificacao.Value, String.Format("SAPH_Historico.{0}.dbo.Notificacoes", DBControl.UserDW)))
                    Else
                        sb.Append(String.Format("DELETE FROM {1} WHERE Cod_Notificacao = {0} ", obj._CodNotificacao.Value, String.Format("{0}.dbo.Notificacoes", DBControl.UserDW)))
                    End If
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            Finally
                If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
            End Try
            If Not bTransControl Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then ' Constraint / Cannot
                oEx = New ApplicationException(
                        String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabNotificacaoSSingular")),
                        ex)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabNotificacaoSSingular")), ex)
            End If
            ' Unlike Salva, the catch blocks only record the error. The connection is released
            ' below, and then the error is thrown.
            If Not bTransControl AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabNotificacaoSSingular")), ex)
            If Not bTransControl AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Runs after every path, success or failure, and releases only a connection Remove opened
        ' itself.
        If Not bTransControl Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BONotificacao)
        With oCmd
            If Not obj._CodNotificacao Is Nothing Then
                .Parameters.AddWithValue("@Cod_Notificacao", obj._CodNotificacao.Value)
            End If
            If obj._CodCliente <> String.Empty Then
                .Parameters.AddWithValue("@COD_CLIENTE", obj._CodCliente)
            Else
                .Parameters.Add("@COD_CLIENTE", SqlDbType.VarChar)
                .Parameters("@COD_CLIENTE").Value = System.DBNull.Value
            End If
            If obj._Notificacao <> String.Empty Then
                .Parameters.AddWithValue("@NOTIFICACAO", obj._Notificacao)
            Else
                .Parameters.Add("@NOTIFICACAO", SqlDbType.VarChar)
                .Parameters("@NOTIFICACAO").Value = System.DBNull.Value
            End If
        End With
    End Sub

End Class
