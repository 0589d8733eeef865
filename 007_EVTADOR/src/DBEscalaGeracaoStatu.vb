' Maps rows of the ESCALAS_GERACAO_STATUS table, a numeric code and a description, to
' BOEscalaGeracaoStatu objects and back, using ADO.NET. Each public method accepts an optional
' transaction: without one it opens a connection through DBControl and releases it at the end, and
' with one it borrows the transaction's connection and leaves it open for the caller. SqlSelect
' supplies the shared column list, which Carrega and CarregaArray extend with WHERE clauses, and
' CarregaDR copies each reader row into the object's private fields. Salva and Remove wrap their
' statement in a local transaction when none is supplied. Database errors are rethrown as
' ApplicationException with messages looked up through ML.Valor.
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex
Imports SyleNia

''' <summary>
''' Every method here is Shared, so callers pass the business object in rather than working through
''' an instance of this class.
''' </summary>
Public Class DBEscalaGeracaoStatu

#Region "Métodos de Instância"
    Friend BOEscalaGeracaoStatu As Object

#End Region

#Region "Métodos Estáticos"

#Region "Carrega"
    ''' <summary>Carrega o objeto a partir de seu identificador único.</summary>
    ''' <param name="obj">>Business Object que será carregado.</param>
    ''' <param name="Trans">Objeto Transaction, caso seja parte de uma transação.</param>
    ''' <remarks></remarks>
    Public Shared Function Carrega(ByRef obj As BOEscalaGeracaoStatu, ByVal CodStatusGeracao As Int32, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oCon As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        ' A connection failure is thrown at once because there is nothing to release yet; later
        ' failures are held in appException until the connection has been released.
        If Trans Is Nothing Then
            Try
                oCon = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_GERACAO_STATUSSingular")), ex)
            End Try
        Else
            ' The caller's transaction owns this connection, so the release at the end is skipped
            ' for it.
            oCon = Trans.Connection
        End If

        Try
            sb = New StringBuilder
            sb.Append(SqlSelect)

            ' SqlSelect ends with the table alias and a space, so the WHERE can be appended
            ' directly.
            sb.Append("WHERE  COD_STATUS_GERACAO = @COD_STATUS_GERACAO ")

            Using oCmd As SqlCommand = New SqlCommand(sb.ToString, oCon)
                oCmd.Parameters.AddWithValue("@COD_STATUS_GERACAO", CodStatusGeracao)
                If Not (Trans Is Nothing) Then
                    ' Enlisting the command is required, because SqlCommand refuses to run on a
                    ' connection that has a pending transaction unless the command's Transaction
                    ' is set.
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader
                ' Only the first matching row is read. When there is no row, obj is left unchanged
                ' and False is returned.
                If oDR.Read Then
                    bRetorno = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' A failure can leave the reader open, so it is handed to DBControl.FechaDataReader
            ' before the connection is released.
            DBControl.FechaDataReader(oDR)
            appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabESCALAS_GERACAO_STATUSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oCon)
        End If

        If Not (appException Is Nothing) Then
            Throw appException
        End If

        Return bRetorno
    End Function
#End Region

#Region "Carrega Array"

    ''' <summary>Carrega a partir de filtros, em um array de objetos BOEscalaGeracaoStatu.</summary>
    ''' <param name="Filtro">Objeto com os campos que serão utilizados como filtros.</param>
    ''' <param name="Trans">Objeto Transaction, caso seja parte de uma transação.</param>
    ''' <remarks></remarks>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaGeracaoStatu, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaGeracaoStatu()

        Dim oCon As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alRetorno As New ArrayList
        Dim oObjs As BOEscalaGeracaoStatu

        If Trans Is Nothing Then
            Try
                ' This method always uses eDatabases.Producao, unlike the other methods, which
                ' take the database from obj.CurrentDB.
                oCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("EscalaGeracaoStatu: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oCon = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect)

                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' bWhere starts False, so the first active filter opens the WHERE and each later
                ' one is joined with AND. CodStatusGeracaoI and CodStatusGeracaoF form an
                ' inclusive range.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = oCon
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader

                While oDR.Read
                    oObjs = New BOEscalaGeracaoStatu
                    CarregaDR(oDR, oObjs)
                    alRetorno.Add(oObjs)
                End While

                oDR.Close()
                ' The reader is set to Nothing so that FechaDataReader in the catch has nothing
                ' left to close if a later step fails.
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            appException = New ApplicationException("Erro durante a carga do array de EscalaGeracaoStatu. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oCon)
        End If

        If Not (appException Is Nothing) Then
            Throw appException
        End If

        ' An ArrayList with no rows gives an empty typed array, not Nothing.
        Return CType(alRetorno.ToArray(GetType(BOEscalaGeracaoStatu)), BOEscalaGeracaoStatu())

    End Function


    ''' <summary>
    ''' When Filtro is Nothing, no condition is added and every row matches. Each condition uses the
    ''' alias P from SqlSelect and a separate named parameter, so the code, range bounds and
    ''' description can be combined freely.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEscalaGeracaoStatu, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not (Filtro Is Nothing) Then
            If Filtro.CodStatusGeracao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_STATUS_GERACAO = @CodStatusGeracao ")
                oCmd.Parameters.AddWithValue("@CodStatusGeracao", Filtro.CodStatusGeracao.Value)
            End If

            If Filtro.CodStatusGeracaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_STATUS_GERACAO >= @CodStatusGeracaoI ")
                oCmd.Parameters.AddWithValue("@CodStatusGeracaoI", Filtro.CodStatusGeracaoI.Value)
            End If

            If Filtro.CodStatusGeracaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_STATUS_GERACAO <= @CodStatusGeracaoF ")
                oCmd.Parameters.AddWithValue("@CodStatusGeracaoF", Filtro.CodStatusGeracaoF.Value)
            End If
            ' In Visual Basic, comparing Nothing with String.Empty yields equality, so a Descricao
            ' of Nothing adds no filter either.
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The value is bound unchanged, so LIKE does a pattern match only if the caller
                ' includes wildcards; without them it acts as an equality test.
                sb.Append("	P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If
        End If
    End Sub
#End Region

#Region "SqlSelect"
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        sb.Append("SELECT	COD_STATUS_GERACAO ")
        sb.Append("	,DESCRICAO ")

        sb.Append("FROM	ESCALAS_GERACAO_STATUS P ")

        Return sb.ToString
    End Function
#End Region

#Region "CarregaDR"
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOEscalaGeracaoStatu)
        ' A NULL key becomes Nothing, and Salva treats that as a new record to insert.
        If oDR("COD_STATUS_GERACAO") IsNot DBNull.Value Then
            obj._CodStatusGeracao = CType(oDR("COD_STATUS_GERACAO"), Int32?)
        Else
            obj._CodStatusGeracao = Nothing
        End If

        If oDR("DESCRICAO") IsNot DBNull.Value Then
            obj._Descricao = CStr(oDR("DESCRICAO"))
        Else
            ' A NULL description is loaded as String.Empty. Salva turns an empty description back
            ' into DBNull, so a NULL round-trips unchanged.
            obj._Descricao = String.Empty
        End If
    End Sub
#End Region

#Region "Salva"
    ''' <summary>Salva o objeto no banco de dados.</summary>
    ''' <remarks></remarks>
    Public Shared Sub Salva(ByRef obj As BOEscalaGeracaoStatu, Optional ByVal Trans As Object = Nothing)

        ' bExternalTrans records whether the caller owns the transaction. Only a transaction this
        ' method opened is committed, rolled back or disposed here, and only its own connection is
        ' released.
        Dim bExternalTrans As Boolean
        Dim oCon As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oCon = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_GERACAO_STATUSSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oCon = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If Not bExternalTrans Then
                Trans = oCon.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oCon
                oCmd.Transaction = CType(Trans, SqlTransaction)
                sb = New StringBuilder
                With oCmd
                    ' A Nothing key selects INSERT, and the key column is sent as a typed DBNull.
                    ' Any other key selects an UPDATE of DESCRICAO for that key.
                    If obj._CodStatusGeracao Is Nothing Then
                        sb.Append("INSERT INTO ESCALAS_GERACAO_STATUS( ")
                        sb.Append("	COD_STATUS_GERACAO ")
                        sb.Append("	,DESCRICAO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_STATUS_GERACAO ")
                        sb.Append("	,@DESCRICAO ")
                        sb.Append(") ")
                        .Parameters.Add("@COD_STATUS_GERACAO", SqlDbType.Int)
                        .Parameters("@COD_STATUS_GERACAO").Value = DBNull.Value
                    Else
                        sb.Append("UPDATE ESCALAS_GERACAO_STATUS SET ")
                        sb.Append("	DESCRICAO = @DESCRICAO ")
                        sb.Append("WHERE	COD_STATUS_GERACAO = @COD_STATUS_GERACAO ")
                        ' CType unwraps the Nullable so the parameter is bound as a plain Int32.
                        .Parameters.AddWithValue("@COD_STATUS_GERACAO", CType(obj._CodStatusGeracao, Int32))
                    End If
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        ' The parameter is added with an explicit VarChar type so that the empty
                        ' description is stored as NULL.
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If
                    .CommandText = sb.ToString
                    ' A count of zero, for example from an UPDATE whose key no longer exists, is
                    ' reported as an error. Only a locally owned transaction is rolled back; a
                    ' caller's transaction is left for the caller to handle.
                    If .ExecuteNonQuery = 0 Then
                        appException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabESCALAS_GERACAO_STATUSSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the commit. Finally still releases the connection, and
                        ' appException is thrown after it.
                        Exit Try
                    End If
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' Duplicate-key errors get the "already registered" message; every other SqlException
            ' gets the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                appException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabESCALAS_GERACAO_STATUSSingular"), String.Empty), ex)
            Else
                appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_GERACAO_STATUSSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection becomes Nothing once the transaction has completed, so
                ' this check prevents a second rollback of a transaction already closed.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The exception is thrown inside the catch, and Finally still releases the connection
            ' before it leaves the method.
            Throw appException
        Catch ex As Exception
            appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_GERACAO_STATUSSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw appException
        Finally
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(oCon)
            End If
        End Try

        If Not (appException Is Nothing) Then
            Throw appException
        End If
    End Sub
#End Region

#Region "Remove"
    ''' <summary>Remove o objeto no banco de dados.</summary>
    ''' <param name="obj">>Business Object que será removido.</param>
    ''' <remarks></remarks>
    Public Shared Sub Remove(ByRef obj As BOEscalaGeracaoStatu, Optional ByVal Trans As Object = Nothing)

        Dim bExternalTrans As Boolean
        Dim oCon As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oCon = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_GERACAO_STATUSSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oCon = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If Not bExternalTrans Then
                Trans = oCon.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oCon
                oCmd.Transaction = CType(Trans, SqlTransaction)
                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM ESCALAS_GERACAO_STATUS ")
                    sb.Append("WHERE	COD_STATUS_GERACAO = @COD_STATUS_GERACAO ")
                    ' A Nothing key makes .Value throw; the general catch below turns that into
                    ' the removal error.
                    .Parameters.AddWithValue("@COD_STATUS_GERACAO", obj._CodStatusGeracao.Value)
                    .CommandText = sb.ToString
                    ' The affected-row count is not checked, so deleting a key that does not exist
                    ' completes without error.
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A dependency error, raised when other rows still refer to this status, gets its own
            ' message. Unlike Salva, the exception is only recorded here and is thrown after the
            ' connection is released.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                appException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabESCALAS_GERACAO_STATUSSingular")), ex)
            Else
                appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_GERACAO_STATUSSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_GERACAO_STATUSSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(oCon)
        End If

        ' appException is set only by the catch blocks, which have already rolled back a locally
        ' owned transaction by this point.
        If Not (appException Is Nothing) Then
            Throw appException
        End If
    End Sub
#End Region

#End Region

End Class
