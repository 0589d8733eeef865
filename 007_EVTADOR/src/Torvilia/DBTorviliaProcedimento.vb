' Reads and writes rows of the TORVILIA_PROCEDIMENTOS table through shared methods that each work
' on a BOTorviliaProcedimento. Carrega, CarregaAK1 and CarregaArray build their query from
' SqlSelect, add a WHERE clause (CarregaArray does this through MontaFiltros), and copy each row
' into an object with CarregaDR. Salva inserts or updates depending on whether the object's key is
' Nothing, taking its parameters from ParametrosSqlCommand, and Remove deletes by key. Every
' method takes an optional Trans. When it is given, the method uses its Connection and leaves
' commit and connection to the caller. When it is absent, the method opens its own connection, and
' for Salva and Remove its own transaction, and releases them itself. Errors from the database
' work are wrapped in ApplicationException and raised after the method's own connection is
' released.
Option Explicit On
Imports SyleNia
Imports TeldeRex
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient

Namespace Torvilia
Public Class DBTorviliaProcedimento

    ''' <summary>
    ''' Loads the row whose COD_TORVILIA_PROCEDIMENTO equals the given code into obj and returns
    ''' True. When no row matches, it returns False and leaves obj unchanged. Only the first row
    ''' read is used.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTorviliaProcedimento, ByVal CodTorviliaProcedimento As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As System.Text.StringBuilder
        Dim errReturn As ApplicationException = Nothing
        Dim odr As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        ' Without a transaction, the method takes a connection of its own and releases it after
        ' the query. With a transaction, it reuses the transaction's connection and leaves that
        ' connection open for the caller.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                ' A failure to connect is thrown at once, because no connection exists yet that
                ' would need releasing.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
            End Try
        Else : oConn = Trans.Connection
        End If
        Try
            sSQL = New System.Text.StringBuilder()
            sSQL.Append(SqlSelect)
            sSQL.Append("WHERE  COD_TORVILIA_PROCEDIMENTO = @COD_TORVILIA_PROCEDIMENTO ")

            Using oCmd As New SqlCommand(sSQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_TORVILIA_PROCEDIMENTO", CodTorviliaProcedimento)

                If Trans IsNot Nothing Then
                    ' SqlClient refuses to run a command on a connection with a pending local
                    ' transaction unless the command is enlisted in that transaction.
                    oCmd.Transaction = Trans
                End If
                odr = oCmd.ExecuteReader
                If odr.Read Then
                    bAchou = True
                    CarregaDR(odr, obj)
                End If
                odr.Close()
            End Using

        Catch ex As Exception
            ' The error is stored instead of thrown, so the connection release below still runs
            ' before it is raised.
            DBControl.FechaDataReader(odr)
            errReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If errReturn IsNot Nothing Then
            Throw errReturn
        Else : Return bAchou
        End If

    End Function

    ''' <summary>
    ''' Loads the first row matching both Motivo and EquipeMedicalizada into obj. It returns True
    ''' when a row is found and False when none is found, and leaves obj unchanged in the second
    ''' case.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTorviliaProcedimento, ByVal Motivo As Integer, ByVal EquipeMedicalizada As Boolean, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As System.Text.StringBuilder
        Dim errReturn As ApplicationException = Nothing
        Dim odr As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
            End Try
        Else : oConn = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand
                sSQL = New System.Text.StringBuilder()
                sSQL.Append(SqlSelect)
                ' SqlSelect ends with a space after the table alias, so appending "WHERE ..."
                ' directly still gives valid SQL, for example "...FROM TORVILIA_PROCEDIMENTOS P
                ' WHERE  MOTIVO = @Motivo AND ...".
                sSQL.Append("WHERE  MOTIVO = @Motivo ")
                sSQL.Append("AND  EQUIPE_MEDICALIZADA = @EquipeMedicalizada ")

                oCmd.Parameters.AddWithValue("@Motivo", Motivo)
                oCmd.Parameters.AddWithValue("@EquipeMedicalizada", EquipeMedicalizada)

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If
                odr = oCmd.ExecuteReader
                If odr.Read Then
                    bAchou = True
                    CarregaDR(odr, obj)
                End If
                odr.Close()
                ' Clearing the variable means the Catch handler below is handed Nothing instead of
                ' a reader that is already closed.
                odr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(odr)
            errReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If errReturn IsNot Nothing Then
            Throw errReturn
        Else : Return bAchou
        End If

    End Function

    ''' <summary>
    ''' Returns every row that matches Filtro as an array, limited to nMaxReg rows when nMaxReg is
    ''' positive. An empty array means no match. A Filtro of Nothing adds no conditions, so all rows
    ''' are returned.
    ''' </summary>
    Public Shared Function CarregaArray(Filtro As FiltroTorviliaProcedimento, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOTorviliaProcedimento()
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim errReturn As ApplicationException = Nothing
        Dim odr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim Lista As New System.Collections.ArrayList
        Dim obj As BOTorviliaProcedimento

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
            End Try
        Else : oConn = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand
                sSQL = New System.Text.StringBuilder()
                sSQL.Append(SqlSelect)
                If nMaxReg > 0 Then
                    ' Replace changes every "SELECT" in the text. SqlSelect holds only one, so
                    ' nMaxReg = 50 gives "SELECT TOP 50 P.COD_TORVILIA_PROCEDIMENTO ...". Zero or
                    ' a negative value means no limit.
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' bWhere starts False because SqlSelect has no WHERE clause, so the first
                ' condition MontaFiltros adds opens one.
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If
                odr = oCmd.ExecuteReader
                While odr.Read
                    obj = New BOTorviliaProcedimento
                    CarregaDR(odr, obj)
                    Lista.Add(obj)
                End While
                odr.Close()
                odr = Nothing

            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(odr)
            errReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If errReturn IsNot Nothing Then
            Throw errReturn
        Else : Return Lista.ToArray(GetType(BOTorviliaProcedimento))
        End If
    End Function

#Region "Funções compartilhadas"

    Protected Shared Sub MontaFiltros(Filtro As FiltroTorviliaProcedimento, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro Is Nothing Then Exit Sub
        If Not String.IsNullOrWhiteSpace(Filtro.Procedimento) Then
            If Not bWhere Then
                sb.Append(" WHERE ") : bWhere = True
            Else : sb.Append(" AND ")
            End If
            ' The value is passed to LIKE as given, with no wildcards added here. Any pattern
            ' characters must therefore come in Filtro.Procedimento itself.
            sb.Append("	P.PROCEDIMENTO LIKE @Procedimento ")
            oCmd.Parameters.AddWithValue("@Procedimento", Filtro.Procedimento)
        End If
        ' CodTorviliaProcedimento, Motivo and EquipeMedicalizada are nullable. Nothing means no
        ' condition, and a set value is passed through .Value.
        If Filtro.CodTorviliaProcedimento IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ") : bWhere = True
            Else : sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TORVILIA_PROCEDIMENTO = @CodTorviliaProcedimento ")
            oCmd.Parameters.AddWithValue("@CodTorviliaProcedimento", Filtro.CodTorviliaProcedimento.Value)
        End If
        If Not Filtro.Motivo Is Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ") : bWhere = True
            Else : sb.Append(" AND ")
            End If
            sb.Append("	P.MOTIVO = @Motivo ")
            oCmd.Parameters.AddWithValue("@Motivo", Filtro.Motivo.Value)
        End If
        If Not Filtro.EquipeMedicalizada Is Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ") : bWhere = True
            Else : sb.Append(" AND ")
            End If
            sb.Append("	P.EQUIPE_MEDICALIZADA = @EquipeMedicalizada ")
            oCmd.Parameters.AddWithValue("@EquipeMedicalizada", Filtro.EquipeMedicalizada.Value)
        End If

    End Sub

    ''' <summary>
    ''' Returns the column list and FROM clause shared by all the loads, with the table aliased as
    ''' P. The column names match those read by CarregaDR, and MontaFiltros relies on the alias P.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSQL As StringBuilder

        sSQL = New StringBuilder
        sSQL.Append("SELECT ")
        sSQL.Append("	P.COD_TORVILIA_PROCEDIMENTO ")
        sSQL.Append("	,P.MOTIVO ")
        sSQL.Append("	,P.PROCEDIMENTO ")
        sSQL.Append("	,P.EQUIPE_MEDICALIZADA ")
        sSQL.Append("FROM	TORVILIA_PROCEDIMENTOS P ")

        Return sSQL.ToString
    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields, so the reader must already be positioned
    ''' on a row by Read. DBNull becomes Nothing for the code, MOTIVO and EQUIPE_MEDICALIZADA
    ''' fields.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOTorviliaProcedimento)
        If oDR("COD_TORVILIA_PROCEDIMENTO") IsNot DBNull.Value Then obj._CodTorviliaProcedimento = DirectCast(oDR("COD_TORVILIA_PROCEDIMENTO"), Int32) Else obj._CodTorviliaProcedimento = Nothing
        If oDR("MOTIVO") IsNot DBNull.Value Then obj._Motivo = DirectCast(oDR("MOTIVO"), Int32) Else obj._Motivo = Nothing
        ' Both NULL and blank text become String.Empty. For example, a stored "   " is read back
        ' as "".
        If oDR("PROCEDIMENTO") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(oDR("PROCEDIMENTO")) Then obj._Procedimento = oDR("PROCEDIMENTO") Else obj._Procedimento = String.Empty
        If oDR("EQUIPE_MEDICALIZADA") IsNot DBNull.Value Then obj._EquipeMedicalizada = DirectCast(oDR("EQUIPE_MEDICALIZADA"), Boolean) Else obj._EquipeMedicalizada = Nothing
    End Sub

#End Region

#Region "Funções de transações"

    ''' <summary>
    ''' Inserts the row when obj._CodTorviliaProcedimento is Nothing and updates it otherwise, and
    ''' stores the new identity in obj after an insert. Without Trans, the method runs in its own
    ''' transaction, commits it on success and rolls it back on any failure. With Trans, committing
    ''' or rolling back is left to the caller.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTorviliaProcedimento, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim errReturn As ApplicationException = Nothing
        Dim bExterno As Boolean
        Dim bInsert As Boolean

        If Trans Is Nothing Then
            bExterno = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
            End Try
        Else
            bExterno = True : oConn = Trans.Connection
        End If
        Try
            If Not bExterno Then
                ' Trans is passed ByVal, so the transaction started here replaces only the local
                ' copy, and the caller's argument stays Nothing.
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                sSQL = New System.Text.StringBuilder()
                With oCmd
                    If obj._CodTorviliaProcedimento Is Nothing Then
                        bInsert = True
                        sSQL.Append("INSERT INTO TORVILIA_PROCEDIMENTOS( ")
                        sSQL.Append("	MOTIVO ")
                        sSQL.Append("	,PROCEDIMENTO ")
                        sSQL.Append("	,EQUIPE_MEDICALIZADA ")
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append("	@MOTIVO ")
                        sSQL.Append("	,@PROCEDIMENTO ")
                        sSQL.Append("	,@EQUIPE_MEDICALIZADA ")
                        sSQL.Append(") ")
                    Else
                        sSQL.Append("UPDATE TORVILIA_PROCEDIMENTOS SET ")
                        sSQL.Append("	MOTIVO = @MOTIVO ")
                        sSQL.Append("	,PROCEDIMENTO = @PROCEDIMENTO ")
                        sSQL.Append("	,EQUIPE_MEDICALIZADA = @EQUIPE_MEDICALIZADA ")
                        sSQL.Append("WHERE	COD_TORVILIA_PROCEDIMENTO = @COD_TORVILIA_PROCEDIMENTO ")
                    End If
                    ' On an insert the key is Nothing, so only @MOTIVO, @PROCEDIMENTO and
                    ' @EQUIPE_MEDICALIZADA are added. On an update all four parameters are added,
                    ' including the key used in WHERE.
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = sSQL.ToString

                    ' Zero affected rows on an update means no row has that key. Exit Try skips
                    ' the identity read and the commit, but Finally still runs, and the stored
                    ' error is raised after it.
                    If .ExecuteNonQuery = 0 Then
                        errReturn = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")))
                        If Not bExterno Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If

                    If bInsert Then
                        oCmd.Parameters.Clear()
                        ' On the same connection and transaction, SELECT @@IDENTITY returns the
                        ' last identity value generated on that connection. ExecuteScalar returns
                        ' it as a decimal, which CInt converts. The insert parameters are cleared
                        ' before the command is reused.
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodTorviliaProcedimento = CInt(oCmd.ExecuteScalar)
                    End If

                End With
            End Using
            If Not bExterno Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' Either duplicate-key error number produces a message saying that MOTIVO may not
            ' repeat. Every other SQL error gets the general save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                errReturn = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTorviliaProcedimentosColMOTIVO"))), ex)
            Else : errReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
            End If
            ' A rollback happens only when this method began the transaction. If a Connection of
            ' Nothing shows the transaction has already ended, Rollback is skipped. The branch is
            ' skipped entirely when the zero-rows path has already rolled back and cleared Trans.
            If Not bExterno AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw errReturn
        Catch ex As Exception
            errReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
            If Not bExterno AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw errReturn
        Finally
            ' After a failed insert, the key is reset to Nothing so obj still counts as new and a
            ' retry inserts again, even if the identity had already been read before the failure.
            If bInsert AndAlso errReturn IsNot Nothing Then obj._CodTorviliaProcedimento = Nothing
            If Not bExterno Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try

        If errReturn IsNot Nothing Then
            Throw errReturn
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row whose key is obj._CodTorviliaProcedimento. A key of Nothing makes .Value
    ''' throw, and that error is reported through the general Catch. The row count is not checked,
    ''' so a key with no matching row raises no error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTorviliaProcedimento, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim errReturn As ApplicationException = Nothing
        Dim bExterno As Boolean

        If Trans Is Nothing Then
            bExterno = False
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
            End Try
        Else
            bExterno = True : oConn = Trans.Connection
        End If
        Try
            If Not bExterno Then
                Trans = oConn.BeginTransaction
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                With oCmd
                    sSQL = New StringBuilder
                    sSQL.Append("DELETE FROM TORVILIA_PROCEDIMENTOS ")
                    sSQL.Append("WHERE	COD_TORVILIA_PROCEDIMENTO = @COD_TORVILIA_PROCEDIMENTO ")
                    .Parameters.AddWithValue("@COD_TORVILIA_PROCEDIMENTO", obj._CodTorviliaProcedimento.Value)
                    .CommandText = sSQL.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bExterno Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A dependency error number gets its own message. All other SQL errors get the general
            ' removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                errReturn = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
            Else : errReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
            End If
            If Not bExterno AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            errReturn = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTORVILIA_PROCEDIMENTOSSingular")), ex)
            If Not bExterno AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Errors are kept rather than thrown inside the Catch blocks, so the connection is
        ' released here first and the error is raised afterwards.
        If Not bExterno Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If errReturn IsNot Nothing Then
            Throw errReturn
        End If
    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BOTorviliaProcedimento)
        With oCmd
            If obj._CodTorviliaProcedimento IsNot Nothing Then
                .Parameters.AddWithValue("@COD_TORVILIA_PROCEDIMENTO", obj._CodTorviliaProcedimento.Value)
            End If
            If obj._Motivo IsNot Nothing Then
                .Parameters.AddWithValue("@MOTIVO", obj._Motivo)
            Else
                .Parameters.Add("@MOTIVO", SqlDbType.Int)
                .Parameters("@MOTIVO").Value = System.DBNull.Value
            End If
            If Not String.IsNullOrWhiteSpace(obj._Procedimento) Then
                .Parameters.AddWithValue("@PROCEDIMENTO", obj._Procedimento)
            Else
                .Parameters.Add("@PROCEDIMENTO", SqlDbType.VarChar)
                .Parameters("@PROCEDIMENTO").Value = System.DBNull.Value
            End If
            If obj._EquipeMedicalizada IsNot Nothing Then
                .Parameters.AddWithValue("@EQUIPE_MEDICALIZADA", obj._EquipeMedicalizada)
            Else
                .Parameters.Add("@EQUIPE_MEDICALIZADA", SqlDbType.Bit)
                .Parameters("@EQUIPE_MEDICALIZADA").Value = System.DBNull.Value
            End If
        End With
    End Sub

#End Region

End Class
End Namespace
