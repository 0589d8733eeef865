' Reads, inserts and deletes rows of PRESCRICOES_PROCEDIMENTOS_REMOCOES through a BOOpcoes object
' that holds the connection and transaction. The read methods start from SqlSelect, optionally add
' TOP n, and append conditions from MontaFiltros. They then either map each row into a
' BOPrescricaoProcedimentoRemocao with CarregaDR or return a DataTable. Every method runs the same
' sequence: default options if none are given, InicializaConnection, the work, FinalizaConnection,
' and only then a throw of any captured exception. The write methods open a transaction, but
' commit or roll back only when bTExterna was False on entry.
Imports System.Text
Imports TeldeRex
Imports System.Data
Imports System.Data.SqlClient

Public Class DBPrescricaoProcedimentoRemocao
    Friend BOPrescricaoProcedimentoRemocao As Object

    ''' <summary>
    ''' Loads the row whose COD_PRESCRICAO_PROCEDIMENTO equals the given code into the caller's obj.
    ''' It returns True if a row was found. It returns False if none was found, and then obj is left
    ''' untouched. Only the first row is read, even if several match.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOPrescricaoProcedimentoRemocao, ByVal CodPrescricaoProcedimento As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        '-----------------------------------------------------
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bLocated As Boolean = False

        '-----------------------------------------------------
        Dim sSql As StringBuilder

        ' When no options are passed, InicializaMAT supplies a default set, so every public method
        ' here can be called with just its data arguments.
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesProcedimentosRemocoesSingular"), eGenero.Feminino)

        Try
            sSql = New StringBuilder()

            sSql.Append(SqlSelect)
            ' Appended straight after SqlSelect's trailing space. The column needs no alias
            ' because only one table is in the FROM.
            sSql.Append("WHERE  COD_PRESCRICAO_PROCEDIMENTO = @COD_PRESCRICAO_PROCEDIMENTO ")

            Using oCmd As New SqlClient.SqlCommand()
                oCmd.Parameters.AddWithValue("@COD_PRESCRICAO_PROCEDIMENTO", CodPrescricaoProcedimento)

                oDR = Opcoes.ExecutaDataReader(oCmd, sSql.ToString)

                If oDR.Read Then
                    bLocated = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
            End Using

        Catch ex As Exception
            ' Nothing is thrown inside the catch. The reader is closed and the error is wrapped,
            ' so FinalizaConnection below still runs before the wrapped exception leaves the
            ' method.
            DBControl.FechaDataReader(oDR)

            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If oException IsNot Nothing Then
            Throw oException
        End If

        Return bLocated
    End Function

    ''' <summary>
    ''' Returns every row matching Filtro. When MaxReg is positive, at most MaxReg rows are
    ''' returned; zero or a negative value means no limit. No match gives a zero-length array, not
    ''' Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroPrescricaoProcedimentoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOPrescricaoProcedimentoRemocao()
        '-----------------------------------------------------
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        '-----------------------------------------------------
        Dim sSql As StringBuilder
        Dim lstObj As New ArrayList()
        Dim obj As BOPrescricaoProcedimentoRemocao

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesProcedimentosRemocoesSingular"), eGenero.Feminino)

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sSql = New StringBuilder()

                sSql.Append(SqlSelect)

                If MaxReg > 0 Then
                    ' Example: MaxReg = 50 turns the start of the text into "SELECT TOP 50
                    ' COD_PRESCRICAO_PROCEDIMENTO". Replace changes every "SELECT" in the builder,
                    ' and SqlSelect contains exactly one.
                    sSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If

                ' bWhere starts False, so the first filter value present opens the WHERE clause.
                DBPrescricaoProcedimentoRemocao.MontaFiltros(Filtro, sSql, oCmd, bWhere)

                oDR = Opcoes.ExecutaDataReader(oCmd, sSql.ToString)

                While oDR.Read
                    obj = New BOPrescricaoProcedimentoRemocao

                    CarregaDR(oDR, obj)

                    lstObj.Add(obj)
                End While

                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)

            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If oException IsNot Nothing Then
            Throw oException
        Else
            ' Passing the element type makes ToArray return a typed
            ' BOPrescricaoProcedimentoRemocao() rather than Object().
            Return lstObj.ToArray(GetType(BOPrescricaoProcedimentoRemocao))
        End If
    End Function

    ''' <summary>
    ''' Builds the same query as CarregaArray, but ExecutaDataAdapter fills a DataTable. Rows keep
    ''' the column names COD_PRESCRICAO_PROCEDIMENTO, DATAHORA and TSTAMP instead of being mapped to
    ''' objects.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroPrescricaoProcedimentoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        '-----------------------------------------------------
        Dim oException As ApplicationException = Nothing
        Dim bWhere As Boolean = False

        '-----------------------------------------------------
        Dim sSql As StringBuilder
        Dim dt As New DataTable

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesProcedimentosRemocoesSingular"), eGenero.Feminino)

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sSql = New StringBuilder()

                sSql.Append(SqlSelect)

                If MaxReg > 0 Then
                    sSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If

                DBPrescricaoProcedimentoRemocao.MontaFiltros(Filtro, sSql, oCmd, bWhere)

                ' The returned table replaces the empty one created above. On failure no table is
                ' returned, because the wrapped exception is thrown instead.
                dt = Opcoes.ExecutaDataAdapter(oCmd, sSql.ToString)

            End Using

        Catch ex As Exception
            oException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If oException IsNot Nothing Then
            Throw oException
        Else
            Return dt
        End If
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroPrescricaoProcedimentoRemocao, ByRef sb As System.Text.StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Filtro IsNot Nothing Then
            If Filtro.CodPrescricaoProcedimento.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Conditions use the alias P, so any statement they are appended to must alias the
                ' table as P, as SqlSelect and RemoveAll do.
                sb.Append("	P.COD_PRESCRICAO_PROCEDIMENTO = @CodPrescricaoProcedimento ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoProcedimento", Filtro.CodPrescricaoProcedimento.Value)
            End If
            If Filtro.CodPrescricaoProcedimentoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_PRESCRICAO_PROCEDIMENTO >= @CodPrescricaoProcedimentoI ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoProcedimentoI", Filtro.CodPrescricaoProcedimentoI.Value)
            End If
            If Filtro.CodPrescricaoProcedimentoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_PRESCRICAO_PROCEDIMENTO <= @CodPrescricaoProcedimentoF ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoProcedimentoF", Filtro.CodPrescricaoProcedimentoF.Value)
            End If
            If Filtro.Datahora.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA = @Datahora ")
                oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
            End If
            If Filtro.DatahoraI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If
            If Filtro.DatahoraF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA <= @DatahoraF ")
                oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends with "FROM ... P " plus a trailing space, so callers can append WHERE or filters
    ''' directly. TSTAMP is cast to INT so the reader hands back an integer for _Tstamp.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder()

        sb.Append("SELECT	COD_PRESCRICAO_PROCEDIMENTO ")
        sb.Append("	,DATAHORA ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	PRESCRICOES_PROCEDIMENTOS_REMOCOES P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's backing fields and turns each DBNull into Nothing.
    ''' Read must already have positioned the reader on a row.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOPrescricaoProcedimentoRemocao)
        If oDR("COD_PRESCRICAO_PROCEDIMENTO") IsNot DBNull.Value Then
            obj._CodPrescricaoProcedimento = oDR("COD_PRESCRICAO_PROCEDIMENTO")
        Else
            obj._CodPrescricaoProcedimento = Nothing
        End If
        If oDR("DATAHORA") IsNot DBNull.Value Then
            obj._Datahora = oDR("DATAHORA")
        Else
            obj._Datahora = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Inserts one row keyed by obj._CodPrescricaoProcedimento. DATAHORA comes from the server's
    ''' GETDATE(), so obj._Datahora is neither sent nor refreshed. If the code has no value, .Value
    ''' throws, and the error is reported through ExceptionInSalva.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOPrescricaoProcedimentoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        '-----------------------------------------------------
        Dim oException As ApplicationException = Nothing

        '-----------------------------------------------------
        Dim sSql As StringBuilder
        Dim oCmd As SqlClient.SqlCommand
        Dim bTransacao As Boolean

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesProcedimentosRemocoesSingular"), eGenero.Feminino)

        ' Read before IniciaTransacao. When it is True, this method never commits or rolls back.
        bTransacao = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            Using oCmd1 As New SqlClient.SqlCommand()
                sSql = New StringBuilder

                oCmd = oCmd1

                sSql.Append("INSERT INTO PRESCRICOES_PROCEDIMENTOS_REMOCOES( ")
                sSql.Append("	COD_PRESCRICAO_PROCEDIMENTO ")
                sSql.Append("	,DATAHORA ")
                sSql.Append(") VALUES ( ")
                sSql.Append("	@COD_PRESCRICAO_PROCEDIMENTO ")
                sSql.Append("	,GETDATE() ")
                sSql.Append(") ")

                oCmd.Parameters.AddWithValue("@COD_PRESCRICAO_PROCEDIMENTO", obj._CodPrescricaoProcedimento.Value)

                ' Zero affected rows counts as failure. An exception is built, the transaction is
                ' rolled back if this method owns it, and Exit Try skips the commit. Finally still
                ' finalizes the connection before the exception is thrown below.
                If Opcoes.ExecutaNonQuery(oCmd1, sSql.ToString) = 0 Then
                    oException = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                    If Not bTransacao Then Opcoes.RollbackTransacao(True)
                    Exit Try
                End If
            End Using

            If Not bTransacao Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            oException = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmPrescricoesProcedimentosRemocoesColCOD_PRESCRICAO_PROCEDIMENTO")

            If Not bTransacao Then
                Opcoes.RollbackTransacao(True)
            End If

            ' Unlike the other methods, this one throws from inside the catch, after the rollback;
            ' Finally still runs first.
            Throw oException
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If oException IsNot Nothing Then
            Throw oException
        End If
    End Sub

    ''' <summary>
    ''' Deletes by obj._CodPrescricaoProcedimento. The affected-row count is ignored, so removing a
    ''' row that does not exist finishes without error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOPrescricaoProcedimentoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        '-----------------------------------------------------
        Dim oException As ApplicationException = Nothing

        '-----------------------------------------------------
        Dim sSql As StringBuilder
        Dim bTransacao As Boolean

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesProcedimentosRemocoesSingular"), eGenero.Feminino)

        bTransacao = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand()
                sSql = New StringBuilder

                sSql.Append("DELETE FROM PRESCRICOES_PROCEDIMENTOS_REMOCOES ")
                sSql.Append("WHERE	COD_PRESCRICAO_PROCEDIMENTO = @COD_PRESCRICAO_PROCEDIMENTO ")

                oCmd.Parameters.AddWithValue("@COD_PRESCRICAO_PROCEDIMENTO", obj._CodPrescricaoProcedimento.Value)

                Opcoes.ExecutaNonQuery(oCmd, sSql.ToString)
            End Using
            If Not bTransacao Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            oException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bTransacao Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If oException IsNot Nothing Then
            Throw oException
        End If
    End Sub

    ''' <summary>
    ''' Deletes every row matching Filtro, using the same conditions as the reads. A Nothing filter,
    ''' or one with no values set, appends no WHERE, and every row of the table is deleted.
    ''' </summary>
    Public Shared Sub RemoveAll(ByVal Filtro As FiltroPrescricaoProcedimentoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        '-----------------------------------------------------
        Dim oException As ApplicationException = Nothing

        '-----------------------------------------------------
        Dim sSql As StringBuilder
        Dim bTransacao As Boolean

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesProcedimentosRemocoesSingular"), eGenero.Feminino)

        bTransacao = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand()
                sSql = New StringBuilder

                sSql.Append("DELETE P FROM PRESCRICOES_PROCEDIMENTOS_REMOCOES P ")

                ' The literal False opens the WHERE/AND sequence. Because the parameter is ByRef,
                ' VB passes a temporary copy and the updated flag is discarded.
                DBPrescricaoProcedimentoRemocao.MontaFiltros(Filtro, sSql, oCmd, False)

                Opcoes.ExecutaNonQuery(oCmd, sSql.ToString)
            End Using
            If Not bTransacao Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            oException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bTransacao Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If oException IsNot Nothing Then
            Throw oException
        End If
    End Sub

End Class
