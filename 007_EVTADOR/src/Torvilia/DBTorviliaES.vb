' Reads and writes rows of table TORVILIA_ES, mapping each row to a BOTorviliaES through the
' column list in SqlSelect and the field copy in CarregaDR. The load methods differ only in their
' WHERE clause: by COD_TORVILIA_ES, by hospital code, by CNES plus ID_ES_PORTA_ENTRADA, or by the
' optional filter built in MontaFiltros. Salva chooses INSERT or UPDATE from whether the object's
' key is set and takes its parameters from ParametrosSqlCommand; Remove deletes by key. Each
' public method wraps failures in an ApplicationException with a message from ML.Valor, and
' releases a connection it opened before the error leaves the method.
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports SAPHPBO
Imports TeldeRex

Namespace Torvilia

''' <summary>
''' Shared data access for table TORVILIA_ES. Each method takes an optional transaction. Without one,
''' it opens its own connection and releases it. With one, it uses that transaction's connection and
''' leaves commit, rollback and release to the caller.
''' </summary>
Public Class DBTorviliaES

#Region "Carrega"

#Region "Primária"

    ''' <summary>
    ''' Loads the row whose COD_TORVILIA_ES equals CodTorviliaES into obj and returns True; returns
    ''' False and leaves obj untouched when no row matches. A connection failure is thrown at once,
    ''' since nothing is held yet; a query failure is stored in objAppException so the connection
    ''' can be released first.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTorviliaES, ByVal CodTorviliaES As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim sql As StringBuilder
        Dim objAppException As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bCarregado As Boolean = False

        Dim Conn As SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_ESSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so .Connection is resolved at run time; the CType to
            ' SqlTransaction further down means the object must in fact be a SqlTransaction.
            Conn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            'Monta SQL
            sql = New StringBuilder
            sql.Append(SqlSelect())

            ' SqlSelect ends with the FROM clause and a trailing space, so the WHERE text can be
            ' appended directly.
            sql.Append("WHERE  COD_TORVILIA_ES = @COD_TORVILIA_ES ")

            Using oCmd As New SqlCommand(sql.ToString, Conn)
                oCmd.Parameters.AddWithValue("@COD_TORVILIA_ES", CodTorviliaES)
                ' A command on a connection with a pending local transaction must be enlisted in
                ' it, or ADO.NET refuses to execute it.
                If Not (Trans Is Nothing) Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader
                ' Only the first row is read and copied into obj.
                If dr.Read Then
                    bCarregado = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch ex As Exception
            ' dr may still be open here if Read or CarregaDR threw; it is passed to
            ' DBControl.FechaDataReader before the connection is released.
            DBControl.FechaDataReader(dr)
            objAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_ESSingular")), ex)
        End Try
        ' Release comes before the stored exception is thrown; swapping these two lines would
        ' leave a connection this method opened unreleased on every failure.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)
        If Not objAppException Is Nothing Then Throw objAppException

        Return bCarregado
    End Function

#End Region

#Region "AK"

    ''' <summary>
    ''' Loads the first row whose COD_HOSPITAL equals CodHospital. The query has no ORDER BY, so if
    ''' several rows share the hospital code the server decides which one is loaded.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTorviliaES, ByVal CodHospital As Integer, Optional ByVal Trans As Object = Nothing)
        Dim oCmd As SqlCommand
        Dim sql As StringBuilder
        Dim objAppException As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bCarregado As Boolean = False

        Dim Conn As SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_ESSingular")), ex)
            End Try
        Else
            Conn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            ' The command is created here and disposed in the inner Finally, which does the work
            ' of the Using block in Carrega.
            oCmd = New SqlCommand
            Try
                'Monta SQL
                sql = New StringBuilder
                sql.Append(SqlSelect())
                sql.Append("WHERE  COD_HOSPITAL = @CodHospital ")
                oCmd.Parameters.AddWithValue("@CodHospital", CodHospital)
                oCmd.CommandText = sql.ToString
                oCmd.Connection = Conn
                If Not (Trans Is Nothing) Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader
                If dr.Read Then
                    bCarregado = True
                    CarregaDR(dr, obj)
                End If
                ' Setting dr to Nothing right after closing means the outer handler only gets a
                ' reader that was never closed.
                dr.Close() : dr = Nothing
            Finally
                If Not oCmd Is Nothing Then DirectCast(oCmd, IDisposable).Dispose()
            End Try
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            objAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_ESSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)
        If Not objAppException Is Nothing Then Throw objAppException

        Return bCarregado
    End Function

    ''' <summary>
    ''' Loads the first row matching CNES and ID_ES_PORTA_ENTRADA together. A missing IdEsLocal is
    ''' matched as its own value: CNES "X" with IdEsLocal Nothing finds only the row for "X" whose
    ''' ID_ES_PORTA_ENTRADA is NULL, not rows for "X" that have an id.
    ''' </summary>
    Public Shared Function CarregaAK2(ByRef obj As BOTorviliaES, ByVal Cnes As String, ByVal IdEsLocal As Nullable(Of Guid), Optional ByVal Trans As Object = Nothing)
        Dim oCmd As SqlCommand
        Dim sql As StringBuilder
        Dim objAppException As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bCarregado As Boolean = False

        Dim Conn As SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_ESSingular")), ex)
            End Try
        Else
            Conn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            oCmd = New SqlCommand
            Try
                'Monta SQL
                sql = New StringBuilder
                sql.Append(SqlSelect())
                sql.Append("WHERE  CNES = @Cnes ")
                oCmd.Parameters.AddWithValue("@Cnes", Cnes)
                ' In SQL a comparison with NULL is never true, so a missing id needs IS NULL
                ' rather than a parameter holding DBNull.
                If IdEsLocal.HasValue Then
                    sql.Append("AND  ID_ES_PORTA_ENTRADA = @IdEsLocal ")
                    oCmd.Parameters.AddWithValue("@IdEsLocal", IdEsLocal)
                Else
                    sql.Append("AND  ID_ES_PORTA_ENTRADA IS NULL ")
                End If
                oCmd.CommandText = sql.ToString
                oCmd.Connection = Conn
                If Not (Trans Is Nothing) Then oCmd.Transaction = CType(Trans, SqlTransaction)
                dr = oCmd.ExecuteReader
                If dr.Read Then
                    bCarregado = True
                    CarregaDR(dr, obj)
                End If
                dr.Close() : dr = Nothing
            Finally
                If Not oCmd Is Nothing Then DirectCast(oCmd, IDisposable).Dispose()
            End Try
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            objAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_ESSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)
        If Not objAppException Is Nothing Then Throw objAppException

        Return bCarregado
    End Function

#End Region

#Region "Array"

    ''' <summary>
    ''' Returns each row passing Filtro, capped at nMaxReg when that is positive; no match gives an
    ''' empty array, never Nothing. No ORDER BY is added, so the row order is the server's.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaES, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTorviliaES()
        Dim oCmd As SqlCommand
        Dim sql As StringBuilder
        Dim objAppException As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        ' Starts False because SqlSelect has no WHERE; MontaFiltros sets it on the first condition
        ' so later ones are joined with AND.
        Dim bWhere As Boolean = False

        Dim arr As New ArrayList
        Dim objTemp As BOTorviliaES

        Dim Conn As SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_ESSingular")), ex)
            End Try
        Else
            Conn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            oCmd = New SqlCommand
            Try
                'Monta SQL
                sql = New StringBuilder
                sql.Append(SqlSelect())

                ' Replace changes every "SELECT" in the text, and SqlSelect holds exactly one, so
                ' TOP lands on the outer query. For example, nMaxReg 50 gives "SELECT TOP 50
                ' P.COD_TORVILIA_ES ...". Zero or a negative value means no limit.
                If nMaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                'Filtrar da Consulta/Relatório
                MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = Conn
                If Not (Trans Is Nothing) Then oCmd.Transaction = CType(Trans, SqlTransaction)

                ' The parameters MontaFiltros added are already on oCmd, so each @name in the text
                ' has its value.
                dr = oCmd.ExecuteReader

                While dr.Read
                    objTemp = New BOTorviliaES
                    CarregaDR(dr, objTemp)
                    arr.Add(objTemp)
                End While

                dr.Close() : dr = Nothing
            Finally
                If Not oCmd Is Nothing Then DirectCast(oCmd, IDisposable).Dispose()
            End Try
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            objAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTORVILIA_ESSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)
        If Not objAppException Is Nothing Then Throw objAppException

        ' ToArray with the element type builds a BOTorviliaES() rather than Object(), which the
        ' DirectCast needs.
        Return DirectCast(arr.ToArray(GetType(BOTorviliaES)), BOTorviliaES())
    End Function

#End Region

#Region "Auxiliares"

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTorviliaES, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not (Filtro Is Nothing) Then

            ' A CNES that is empty or only whitespace counts as not set and adds no condition.
            If Not String.IsNullOrWhiteSpace(Filtro.Cnes) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CNES = @Cnes ")
                oCmd.Parameters.AddWithValue("@Cnes", Filtro.Cnes)
            End If

            If Filtro.CodTorviliaES.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TORVILIA_ES = @CodTorviliaES ")
                oCmd.Parameters.AddWithValue("@CodTorviliaES", Filtro.CodTorviliaES.Value)
            End If

            If Filtro.CodHospital.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL = @CodHospital ")
                oCmd.Parameters.AddWithValue("@CodHospital", Filtro.CodHospital.Value)
            End If

            ' Unlike CarregaAK2, an unset IdESPortaEntrada adds no condition at all rather than IS
            ' NULL.
            If Filtro.IdESPortaEntrada.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ID_ES_PORTA_ENTRADA = @IdESPortaEntrada ")
                oCmd.Parameters.AddWithValue("@IdESPortaEntrada", Filtro.IdESPortaEntrada.Value)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds the column list and FROM clause with alias P used by every load. The columns listed
    ''' here are the ones CarregaDR reads by name, so adding a field means changing both.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sql As New StringBuilder
        sql.Append("SELECT ")
        sql.Append("	P.COD_TORVILIA_ES ")
        sql.Append("	,P.COD_HOSPITAL ")
        sql.Append("	,P.CNES ")
        sql.Append("	,P.ID_ES_PORTA_ENTRADA ")
        sql.Append("FROM	TORVILIA_ES P ")
        Return sql.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj field by field, reading each column by name and
    ''' mapping DBNull to Nothing. obj must already be an instance; only these four fields are
    ''' overwritten.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTorviliaES)
        If oDR("COD_TORVILIA_ES") IsNot DBNull.Value Then
            obj._CodTorviliaES = CType(oDR("COD_TORVILIA_ES"), Integer?)
        Else
            obj._CodTorviliaES = Nothing
        End If

        If oDR("COD_HOSPITAL") IsNot DBNull.Value Then
            obj._CodHospital = CType(oDR("COD_HOSPITAL"), Integer?)
        Else
            obj._CodHospital = Nothing
        End If

        If oDR("CNES") IsNot DBNull.Value Then
            obj._Cnes = CStr(oDR("CNES"))
        Else
            obj._Cnes = Nothing
        End If

        If oDR("ID_ES_PORTA_ENTRADA") IsNot DBNull.Value Then
            obj._IdESPortaEntrada = CType(oDR("ID_ES_PORTA_ENTRADA"), Guid?)
        Else
            obj._IdESPortaEntrada = Nothing
        End If
    End Sub

#End Region

#End Region

#Region "Salva"

    ''' <summary>
    ''' Inserts obj when _CodTorviliaES has no value and otherwise updates the row with that key.
    ''' After an insert the new key is written back into obj. Without Trans the method runs its own
    ''' transaction, committing on success and rolling back on failure; with Trans, commit and
    ''' rollback stay with the caller.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTorviliaES, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim TransIntegra As Boolean

        Dim bIncluir As Boolean
        Dim oCmd As SqlCommand
        Dim sql As StringBuilder
        Dim objAppException As ApplicationException = Nothing
        If Trans Is Nothing Then
            TransIntegra = False
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_ESSingular")), ex)
            End Try
        Else
            TransIntegra = True
            Conn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            ' With its own transaction, the INSERT and the identity read below run as one unit.
            If Not TransIntegra Then Trans = Conn.BeginTransaction()
            oCmd = New SqlCommand
            Try
                oCmd.Connection = Conn
                oCmd.Transaction = CType(Trans, SqlTransaction)
                sql = New StringBuilder
                With oCmd
                    If Not obj._CodTorviliaES.HasValue Then
                        bIncluir = True
                        sql.Append("INSERT INTO TORVILIA_ES( ")
                        sql.Append("	COD_HOSPITAL ")
                        sql.Append("	,CNES ")
                        sql.Append("	,ID_ES_PORTA_ENTRADA ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@COD_HOSPITAL ")
                        sql.Append("	,@CNES ")
                        sql.Append("	,@ID_ES_PORTA_ENTRADA ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE TORVILIA_ES SET ")
                        sql.Append("	COD_HOSPITAL = @COD_HOSPITAL ")
                        sql.Append("	,CNES = @CNES ")
                        sql.Append("	,ID_ES_PORTA_ENTRADA = @ID_ES_PORTA_ENTRADA ")
                        sql.Append("WHERE	COD_TORVILIA_ES = @COD_TORVILIA_ES ")
                    End If

                    ' For an insert @COD_TORVILIA_ES is not added, since the key is unset and the
                    ' INSERT text does not use it.
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = sql.ToString
                    ' Zero rows affected means the UPDATE's key matched no row, e.g. it was
                    ' deleted elsewhere. The error is stored, the method's own transaction is
                    ' rolled back, and GoTo skips the commit; the Finally still runs and releases
                    ' the connection before the throw at sai.
                    If .ExecuteNonQuery = 0 Then
                        'Foi atualizado um registro com PK inválida
                        objAppException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTORVILIA_ESSingular")))
                        If Not TransIntegra Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo sai
                    End If

                    If bIncluir Then
                        ' The old parameters are cleared since the identity query uses none.
                        ' SELECT @@IDENTITY runs on the same connection and transaction, returning
                        ' the last identity value generated in that session.
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodTorviliaES = CInt(oCmd.ExecuteScalar)
                    End If
                End With
            Finally
                If Not oCmd Is Nothing Then DirectCast(oCmd, IDisposable).Dispose()
            End Try
            If Not TransIntegra Then
                ' Commit happens only for the method's own transaction; a caller's transaction
                ' stays open for its owner.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' Both duplicate-key error numbers give the same message, which names the COD_HOSPITAL
            ' column as the value that must not repeat; any other SQL error gets the generic save
            ' message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then  'Violation in unique index or Violation in unique constraint
                'Cadastro Duplicado 
                objAppException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), _
                                                                         ML.Valor("TabTORVILIA_ESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTorviliaESsColCOD_HOSPITAL"))), ex)
            Else
                objAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_ESSingular")), ex)
            End If
            If Not TransIntegra AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction has completed, and
                ' Rollback would then throw; the check keeps that second error from replacing the
                ' original one.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw objAppException
        Catch ex As Exception
            objAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_ESSingular")), ex)
            If Not TransIntegra AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw objAppException
        Finally
            ' On a failed insert the key is cleared, whether or not @@IDENTITY had already filled
            ' it, so obj still looks unsaved and a retry takes the INSERT path again.
            If bIncluir AndAlso objAppException IsNot Nothing Then obj._CodTorviliaES = Nothing
            If Not TransIntegra Then
                DBControl.ReleaseDBConnection(Conn)
            End If
        End Try
sai:
        ' Reached only through GoTo sai after the zero-rows case; on the other paths
        ' objAppException is Nothing or has already been thrown.
        If Not objAppException Is Nothing Then Throw objAppException
    End Sub

#End Region

#Region "Remove"

    ''' <summary>
    ''' obj._CodTorviliaES must have a value; otherwise .Value throws, and that error is wrapped by
    ''' the general handler. Deleting zero rows is not treated as an error here.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTorviliaES, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim TransIntegra As Boolean
        Dim oCmd As SqlCommand
        Dim sql As StringBuilder
        Dim objAppException As ApplicationException = Nothing
        If Trans Is Nothing Then
            TransIntegra = False
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_ESSingular")), ex)
            End Try
        Else
            TransIntegra = True
            Conn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            If Not TransIntegra Then Trans = Conn.BeginTransaction()
            oCmd = New SqlCommand
            Try
                oCmd.Connection = Conn
                oCmd.Transaction = CType(Trans, SqlTransaction)
                With oCmd
                    sql = New StringBuilder
                    sql.Append("DELETE FROM TORVILIA_ES ")
                    sql.Append("WHERE	COD_TORVILIA_ES = @COD_TORVILIA_ES ")
                    .Parameters.AddWithValue("@COD_TORVILIA_ES", obj._CodTorviliaES.Value)
                    .CommandText = sql.ToString
                    ' The affected-row count is ignored; a key that matches no row ends without
                    ' error.
                    .ExecuteNonQuery()
                End With
            Finally
                If Not oCmd Is Nothing Then DirectCast(oCmd, IDisposable).Dispose()
            End Try
            If Not TransIntegra Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' SQL_POSSUI_DEPENDENCIAS selects its own dependency message. Unlike Salva, these
            ' handlers store the error rather than throwing, so the release below runs before it
            ' is raised.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                objAppException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTORVILIA_ESSingular")), ex)
            Else
                objAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTORVILIA_ESSingular")), ex)
            End If
            If Not TransIntegra AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            objAppException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTORVILIA_ESSingular")), ex)
            If Not TransIntegra AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Release follows both handlers, so a connection this method opened is returned whether
        ' the delete succeeded or failed.
        If Not TransIntegra Then
            DBControl.ReleaseDBConnection(Conn)
        End If
        If Not objAppException Is Nothing Then Throw objAppException
    End Sub

#End Region

#Region "Auxiliares"

    ''' <summary>
    ''' Adds one parameter per column of obj for Salva's INSERT or UPDATE text. Unset values become
    ''' DBNull with an explicit SqlDbType, so the NULL is sent with the column's type rather than
    ''' one inferred from DBNull.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOTorviliaES)
        With oCmd
            If obj._CodTorviliaES.HasValue Then
                .Parameters.AddWithValue("@COD_TORVILIA_ES", obj._CodTorviliaES.Value)
            End If
            If obj._CodHospital.HasValue Then
                ' The Nullable itself is passed; boxing a Nullable that has a value yields the
                ' plain Integer, so AddWithValue sees an Integer.
                .Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital)
            Else
                .Parameters.Add("@COD_HOSPITAL", System.Data.SqlDbType.Int)
                .Parameters("@COD_HOSPITAL").Value = System.DBNull.Value
            End If

            ' Empty or whitespace CNES is stored as NULL: "" and "  " both become DBNull, so a
            ' blank is never saved as text.
            If Not String.IsNullOrWhiteSpace(obj._Cnes) Then
                .Parameters.AddWithValue("@CNES", obj._Cnes)
            Else
                .Parameters.Add("@CNES", System.Data.SqlDbType.VarChar)
                .Parameters("@CNES").Value = System.DBNull.Value
            End If

            If obj._IdESPortaEntrada.HasValue Then
                .Parameters.AddWithValue("@ID_ES_PORTA_ENTRADA", obj._IdESPortaEntrada)
            Else
                .Parameters.Add("@ID_ES_PORTA_ENTRADA", System.Data.SqlDbType.UniqueIdentifier)
                .Parameters("@ID_ES_PORTA_ENTRADA").Value = System.DBNull.Value
            End If

        End With
    End Sub

#End Region

End Class
End Namespace
