' Reads and writes rows of the CID10_FAVORITOS table, which pairs a favorite key
' COD_CID10_FAVORITO with a COD_CID10. The three load methods add a WHERE clause, or none, to
' SqlSelect and copy each row into a BOCid10Favoritos through CarregaDR. All methods except
' CarregaList accept an optional transaction. When one is given, its connection is used and
' nothing is committed or released here; otherwise the method opens a production connection and
' releases it. Salva and Remove then open their own transaction and send failures to handler subs,
' which roll it back and throw a localized ApplicationException.
Option Explicit On

Imports System.Data.SqlClient
Imports SAPHPBO.DBControl
Imports System.Text
Imports TeldeRex


Public Class DBCid10Favoritos
	#Region "Variáveis"

    Friend BOCid10Favoritos As Object

    #End Region

    #Region "Métodos"

    ''' <summary>
    ''' Loads the row whose COD_CID10_FAVORITO equals the argument into obj and returns True; with
    ''' no match it returns False and leaves obj untouched. A connection failure is thrown at once.
    ''' A query failure is held in exp, so the reader is closed and an owned connection released
    ''' before it is rethrown.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOCid10Favoritos, ByVal CodCid10Favorito As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim cn As SqlConnection = Nothing
        Dim sqlStr As StringBuilder
        Dim exp As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim found As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch emoo As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10_FAVORITOSSingular")), emoo)
            End Try
        Else
            cn = Trans.Connection()
        End If

        Try
            sqlStr = New StringBuilder
            sqlStr.Append(SqlSelect)
            sqlStr.Append("WHERE  COD_CID10_FAVORITO = @COD_CID10_FAVORITO ")

            Using cm As New SqlCommand(sqlStr.ToString, cn)
                cm.Parameters.AddWithValue("@COD_CID10_FAVORITO", CodCid10Favorito)
                ' With a caller transaction the command must be enlisted in it, because SqlClient
                ' refuses to run a command on a connection that has a pending transaction unless
                ' the command carries it.
                If Not Trans Is Nothing Then cm.Transaction = CType(Trans, SqlTransaction)
                dr = cm.ExecuteReader
                ' Only the first row read is copied into obj.
                If dr.Read Then
                    found = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch exp1 As Exception
            DBControl.FechaDataReader(dr)
            exp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCID10_FAVORITOSSingular")), exp1)
        End Try

        ' The connection is released only when this method opened it; a caller's transaction keeps
        ' using its connection afterwards.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If

        If Not exp Is Nothing Then
            Throw exp
        End If

        Return found
    End Function

    ''' <summary>
    ''' Works like Carrega but matches on COD_CID10, so if several rows share that code only the
    ''' first one returned is copied. The release and rethrow sit in Finally, so they run on both
    ''' the success and the failure path.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOCid10Favoritos, ByVal CodCid10 As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim cn As SqlConnection = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim exp As ApplicationException = Nothing
        Dim sqlStr As StringBuilder
        Dim found As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch emoo As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10_FAVORITOSSingular")), emoo)
            End Try
        Else
            cn = Trans.Connection()
        End If

        Try
            Using cm As New SqlCommand
                sqlStr = New StringBuilder
                sqlStr.Append(SqlSelect)
                sqlStr.Append("WHERE  COD_CID10 = @COD_CID10 ")

                cm.Parameters.AddWithValue("@COD_CID10", CodCid10)

                cm.CommandText = sqlStr.ToString
                cm.Connection = cn
                If Not Trans Is Nothing Then cm.Transaction = CType(Trans, SqlTransaction)
                dr = cm.ExecuteReader
                If dr.Read Then
                    found = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' Clearing dr lets the Catch below skip closing a reader that is already closed.
                dr = Nothing
            End Using
        Catch exp1 As Exception
            If Not dr Is Nothing AndAlso (Not dr.IsClosed) Then
                dr.Close()
            End If
            exp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCID10_FAVORITOSSingular")), exp1)
        Finally
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(cn)
            End If
            If Not exp Is Nothing Then
                Throw exp
            End If
        End Try

        Return found
    End Function

    ''' <summary>
    ''' Returns every row of the table, each as a new BOCid10Favoritos, in whatever order the server
    ''' returns them, since SqlSelect has no ORDER BY. An empty table gives an empty list, not
    ''' Nothing. It always uses its own production connection, so unlike the other loads a
    ''' connection failure is caught and reported as a load error.
    ''' </summary>
    Public Shared Function CarregaList() As List(Of BOCid10Favoritos)
        Dim cn As SqlConnection = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim exp As ApplicationException = Nothing
        Dim sqlStr As StringBuilder
        Dim lstRegistros As List(Of BOCid10Favoritos) = New List(Of BOCid10Favoritos)

        Try
            cn = DBControl.GetDBConnection(eDatabases.Producao)

            Using cm As New SqlCommand
                sqlStr = New StringBuilder
                sqlStr.Append(SqlSelect)

                cm.CommandText = sqlStr.ToString
                cm.Connection = cn

                dr = cm.ExecuteReader

                While dr.Read
                    Dim obj As New BOCid10Favoritos
                    CarregaDR(dr, obj)
                    lstRegistros.Add(obj)
                End While

                dr.Close()
                dr = Nothing
            End Using
        Catch exp1 As Exception
            If Not dr Is Nothing AndAlso (Not dr.IsClosed) Then
                dr.Close()
            End If
            exp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCID10_FAVORITOSSingular")), exp1)
        Finally
            DBControl.ReleaseDBConnection(cn)
            If Not exp Is Nothing Then
                Throw exp
            End If
        End Try

        Return lstRegistros
    End Function

    ''' <summary>
    ''' Copies the two columns into obj's fields and turns DBNull into an empty Integer?, so a
    ''' missing value is never read as 0. obj must already exist; it is filled in place, not
    ''' replaced.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOCid10Favoritos)
        If oDR.Item("COD_CID10_FAVORITO") IsNot DBNull.Value Then
            obj._CodCid10Favorito = CType(oDR.Item("COD_CID10_FAVORITO"), Integer?)
        Else
            obj._CodCid10Favorito = Nothing
        End If

        If oDR.Item("COD_CID10") IsNot DBNull.Value Then
            obj._CodCid10 = CType(oDR.Item("COD_CID10"), Integer?)
        Else
            obj._CodCid10 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Inserts obj as a new favorite for obj._CodCid10 and writes the generated key back into
    ''' obj._CodCid10Favorito. Without a passed transaction it opens a connection, begins a
    ''' transaction and commits only after both the insert and the identity read succeed. With a
    ''' caller's transaction it neither commits nor releases anything.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOCid10Favoritos, Optional ByVal Trans As Object = Nothing)
        Dim isExternalTrans As Boolean = (Trans IsNot Nothing)
        Dim cn As SqlConnection = Nothing
        Dim cm As SqlCommand = Nothing
        Dim isInsert As Boolean = False
        Dim sqlStr As StringBuilder
        Dim exp As ApplicationException = Nothing

        Try

            If Trans Is Nothing Then
                Try
                    cn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch emoo As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10Singular")), emoo)
                End Try
            Else
                cn = CType(Trans.Connection(), SqlConnection)
            End If

            Try
                Try

                    If isExternalTrans = False Then
                        ' Trans is reassigned to the new transaction, so the same variable reaches
                        ' the commit, the rollback paths and the handlers, which take it ByRef.
                        Trans = cn.BeginTransaction()
                    End If
                    cm = New SqlCommand
                    cm.Connection = cn
                    cm.Transaction = CType(Trans, SqlTransaction)

                    sqlStr = New StringBuilder
                    ' When _CodCid10 holds a value the statement is an INSERT, and isInsert is set
                    ' so the new key is read back afterwards.
                    If obj._CodCid10.HasValue OrElse (obj._CodCid10 = 0) Then
                        isInsert = True
                        sqlStr.Append("INSERT INTO CID10_FAVORITOS(COD_CID10) VALUES (@COD_CID10)")
                    End If
                    cm.Parameters.AddWithValue("@COD_CID10", obj._CodCid10.Value)

                    cm.CommandText = sqlStr.ToString
                    ' A zero row count counts as failure. The message is held in exp, an owned
                    ' transaction is rolled back, and GoTo Encerra leaves the inner blocks,
                    ' running their Finally on the way, so exp is thrown at the end.
                    If cm.ExecuteNonQuery() = 0 Then
                        exp = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabCID10_FAVORITOSSingular")))
                        If isExternalTrans = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo Encerra
                    End If

                    If isInsert Then
                        cm.Parameters.Clear()
                        ' @@IDENTITY is the last identity value made in this session and is read
                        ' on the same connection and transaction as the insert. For example, if
                        ' the new row got key 57, obj._CodCid10Favorito becomes 57.
                        cm.CommandText = "SELECT @@IDENTITY"
                        obj._CodCid10Favorito = CType(cm.ExecuteScalar, Integer)
                    End If

                    ' The commit comes after the identity read, so an owned transaction covers
                    ' both statements.
                    If isExternalTrans = False Then
                        Trans.Commit()
                        Trans.Dispose()
                        Trans = Nothing
                    End If

                Catch sqlExp As SqlException
                    ' Both handlers roll back an owned transaction and then throw, so after an
                    ' error control never goes on past this Try.
                    HandleSqlException(sqlExp, isExternalTrans, Trans)
                Catch exp2 As Exception
                    HandleException(exp2, isExternalTrans, Trans)
                End Try

            Finally
                ' A failed insert leaves no row behind, so the object goes back to having no code.
                If isInsert AndAlso exp IsNot Nothing Then obj._CodCid10Favorito = Nothing
                ' An external connection belongs to the caller's transaction and is left open.
                If isExternalTrans = False Then
                    ReleaseDBConnection(cn)
                End If
            End Try
Encerra:
        Catch exp1 As Exception
            ' When exp is not yet set, as for exceptions from the handlers or a connection
            ' failure, the exception is wrapped once more as a save error, with the original kept
            ' as inner exception.
            If exp Is Nothing Then
                exp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabCID10_FAVORITOSSingular")), exp1)
            End If
            Throw exp
        End Try

        ' Reached with exp set when the insert affected no rows and control came through Encerra.
        If Not exp Is Nothing Then
            Throw exp
        End If
    End Sub

    ''' <summary>
    ''' Turns a SQL error from Salva into a localized ApplicationException: the two duplicate-key
    ''' error numbers give the already-registered message, and any other number gives the generic
    ''' save message. It rolls back and disposes the transaction only when Salva created it, clears
    ''' the caller's reference through ByRef, and always throws.
    ''' </summary>
    Private Shared Sub HandleSqlException(ByVal ex As SqlException, ByVal isExternalTransaction As Boolean, ByRef Trans As Object)
        Dim exp As ApplicationException

        If (ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
            exp = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabCID10_FAVORITOSSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmCid10FavColCODIGO"))), ex)
        Else
            exp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabCID10_FAVORITOSSingular")), ex)
        End If

        If isExternalTransaction = False Then
            Trans.Rollback()
            Trans.Dispose()
            Trans = Nothing
        End If

        Throw exp
    End Sub

    ''' <summary>
    ''' Does the same rollback and throw as HandleSqlException for errors that are not SQL errors,
    ''' always with the generic save message.
    ''' </summary>
    Private Shared Sub HandleException(ByVal ex As Exception, ByVal isExternalTransaction As Boolean, ByRef Trans As Object)
        Dim exp As ApplicationException

        exp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabCID10_FAVORITOSSingular")), ex)

        If isExternalTransaction = False Then
            Trans.Rollback()
            Trans.Dispose()
            Trans = Nothing
        End If

        Throw exp
    End Sub

    ''' <summary>
    ''' Lets Salva and Remove release their connection through the shared DBControl routine.
    ''' </summary>
    Private Shared Sub ReleaseDBConnection(ByVal connection As SqlConnection)
        DBControl.ReleaseDBConnection(connection)
    End Sub

    ''' <summary>
    ''' Deletes every CID10_FAVORITOS row whose COD_CID10 equals obj._CodCid10, not just the row
    ''' with obj's favorite key, and leaves obj's fields as they were. The affected row count is
    ''' ignored, so removing a code that has no favorite completes without error. Transaction and
    ''' connection handling follow Salva.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOCid10Favoritos, Optional ByVal Trans As Object = Nothing)
        Dim isExternalTrans As Boolean = (Trans IsNot Nothing)
        Dim cn As SqlConnection = Nothing
        Dim exp As ApplicationException = Nothing

        Try
            If Trans Is Nothing Then
                Try
                    cn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch emoo As Exception
                    Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCID10FavoritosSingular")), emoo)
                End Try
            Else
                cn = CType(Trans.Connection(), SqlConnection)
            End If

            Try
                Try

                    If isExternalTrans = False Then
                        ' An owned transaction makes the delete, and its rollback on error, one
                        ' unit.
                        Trans = cn.BeginTransaction()
                    End If
                    Dim cm As New SqlClient.SqlCommand
                    cm.Connection = cn
                    cm.Transaction = CType(Trans, SqlTransaction)

                    Dim sqlStr As New StringBuilder

                    sqlStr.Append("DELETE FROM CID10_FAVORITOS WHERE COD_CID10 = @COD_CID10")
                    cm.Parameters.AddWithValue("@COD_CID10", obj._CodCid10.Value)

                    cm.CommandText = sqlStr.ToString

                    cm.ExecuteNonQuery()

                    If isExternalTrans = False Then
                        Trans.Commit()
                        Trans.Dispose()
                        Trans = Nothing
                    End If

                Catch sqlExp As SqlClient.SqlException
                    HandleSqlExceptionRemove(sqlExp, isExternalTrans, Trans)
                Catch exp2 As Exception
                    HandleExceptionRemove(exp2, isExternalTrans, Trans)
                End Try

            Finally
                If isExternalTrans = False Then
                    ReleaseDBConnection(cn)
                End If
            End Try

        Catch exp1 As Exception
            ' As in Salva, exceptions thrown by the handlers arrive here with exp unset and are
            ' wrapped again as a removal error.
            If exp Is Nothing Then
                exp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCID10_FAVORITOSSingular")), exp1)
            End If
            Throw exp
        End Try

        If Not exp Is Nothing Then
            Throw exp
        End If
    End Sub

    ''' <summary>
    ''' Maps the dependency error number to the dependency message and any other number to the
    ''' generic removal message. It rolls back only an owned transaction and always throws.
    ''' </summary>
    Private Shared Sub HandleSqlExceptionRemove(ByVal ex As SqlException, ByVal isExternalTransaction As Boolean, ByRef Trans As Object)
        Dim exp As ApplicationException

        If (ex.Number = SQL_POSSUI_DEPENDENCIAS) Then
            exp = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabCID10_FAVORITOSSingular")), ex)
        Else
            exp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCID10_FAVORITOSSingular")), ex)
        End If

        If isExternalTransaction = False Then
            Trans.Rollback()
            Trans.Dispose()
            Trans = Nothing
        End If

        Throw exp
    End Sub

    ''' <summary>
    ''' Failures in Remove that are not SQL errors always get the generic removal message.
    ''' </summary>
    Private Shared Sub HandleExceptionRemove(ByVal ex As Exception, ByVal isExternalTransaction As Boolean, ByRef Trans As Object)
        Dim exp As ApplicationException

        exp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCID10_FAVORITOSSingular")), ex)

        If isExternalTransaction = False Then
            Trans.Rollback()
            Trans.Dispose()
            Trans = Nothing
        End If

        Throw exp
    End Sub

    ''' <summary>
    ''' Builds the shared column list and FROM clause, with the table aliased as P and a trailing
    ''' space, so callers can add a WHERE clause directly; CarregaList runs it with no filter.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
		Dim sqlStr As StringBuilder

		sqlStr = New StringBuilder
		sqlStr.Append("SELECT" & vbTab & "COD_CID10 ")
		sqlStr.Append(vbTab & ",COD_CID10_FAVORITO ")
   		sqlStr.Append("FROM" & vbTab & "CID10_FAVORITOS P ")

    	Return sqlStr.ToString
	End Function

	#End Region
End Class
