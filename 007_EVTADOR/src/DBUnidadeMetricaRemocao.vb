' Reads, inserts and deletes rows of the UNIDADES_METRICAS_REMOCOES table for
' BOUnidadeMetricaRemocao objects through shared methods. Each public method follows the same
' sequence. It replaces a missing BOOpcoes with BOOpcoes.InicializaMAT and opens the connection
' with InicializaConnection. It then runs its SQL through Opcoes, turns a failure into an
' ApplicationException through the Opcoes.ExceptionIn* helpers, and calls FinalizaConnection
' before throwing. The read methods share SqlSelect for the column list and MontaFiltros for the
' optional WHERE clause built from a FiltroUnidadeMetricaRemocao, and CarregaDR copies each reader
' row into an object. The write methods wrap their statement in a transaction, and commit or roll
' it back themselves only when Opcoes.bTExterna is False.
Imports TeldeRex

Public Class DBUnidadeMetricaRemocao
#Region "Declarações"
    Friend BOUnidadeMetricaRemocao As Object
#End Region

#Region "Carrega"
    ''' <summary>
    ''' Loads the single row whose COD_UM equals CodUm into obj and returns True. When no row
    ''' matches, it returns False and leaves obj unchanged.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOUnidadeMetricaRemocao, ByVal CodUm As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        Dim sSql As Text.StringBuilder
        Dim ApplicationException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        ' A Nothing Opcoes is replaced by BOOpcoes.InicializaMAT, so every later call can rely on
        ' it.
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If
        Opcoes.InicializaConnection(ML.Valor("TabUnidadeMetricaRemocoesSingular"), eGenero.Feminino)

        Try
            sSql = New Text.StringBuilder
            sSql.Append(SqlSelect())
            ' SqlSelect ends with the alias P and a space, so the WHERE text can follow directly.
            ' The key is bound as a parameter, not concatenated into the SQL.
            sSql.Append("WHERE  COD_UM = @COD_UM ")

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Parameters.AddWithValue("@COD_UM", CodUm)

                DR = Opcoes.ExecutaDataReader(oCmd, sSql.ToString)

                ' Only the first row is read, because COD_UM is matched by equality.
                If DR.Read Then
                    bAchou = True
                    CarregaDR(DR, obj)
                End If

                DR.Close()
            End Using
        Catch ex As Exception
            ' The reader can still be open when the failure came from Read or CarregaDR, so it is
            ' closed before the error is converted.
            DBControl.FechaDataReader(DR)
            ' The exception is held rather than thrown, so FinalizaConnection below still runs. It
            ' is rethrown right after.
            ApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        End If

        Return bAchou
    End Function
#End Region

#Region "CarregaArray"
    ''' <summary>
    ''' Returns every row that passes Filtro as a typed array, capped at MaxReg rows when MaxReg is
    ''' above zero. No match gives an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroUnidadeMetricaRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOUnidadeMetricaRemocao()
        Dim sSql As Text.StringBuilder
        Dim ApplicationException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim obj As BOUnidadeMetricaRemocao
        Dim ListaObj As New System.Collections.ArrayList

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If
        Opcoes.InicializaConnection(ML.Valor("TabUnidadeMetricaRemocoesSingular"), eGenero.Feminino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                sSql = New Text.StringBuilder
                sSql.Append(SqlSelect())
                If MaxReg > 0 Then
                    ' Example: MaxReg = 50 turns "SELECT<tab>COD_UM ..." into "SELECT TOP
                    ' 50<tab>COD_UM ...". Replace changes every occurrence of SELECT, and
                    ' SqlSelect produces only one. No ORDER BY is added, so the server decides
                    ' which rows TOP keeps.
                    sSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                ' bWhere starts False, so the first filter written opens with WHERE and the
                ' later ones with AND.
                MontaFiltros(Filtro, sSql, oCmd, bWhere)

                DR = Opcoes.ExecutaDataReader(oCmd, sSql.ToString)

                ' Each row gets a new object, so the array entries do not share state.
                Do While DR.Read
                    obj = New BOUnidadeMetricaRemocao
                    CarregaDR(DR, obj)
                    ListaObj.Add(obj)
                Loop

                DR.Close()
                ' Clearing DR after Close leaves the Catch block nothing to close a second time.
                DR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            ApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        End If

        ' Passing the element type to ToArray yields a BOUnidadeMetricaRemocao array instead of an
        ' Object array.
        Return ListaObj.ToArray(GetType(BOUnidadeMetricaRemocao))
    End Function
#End Region

#Region "CarregaDT"
    ''' <summary>
    ''' Runs the same query as CarregaArray, with the same MaxReg cap and filters. The result comes
    ''' back as a DataTable filled by Opcoes.ExecutaDataAdapter, with the columns COD_UM, DATAHORA
    ''' and TSTAMP.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroUnidadeMetricaRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
        Dim sSql As Text.StringBuilder
        Dim ApplicationException As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New DataTable

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If
        Opcoes.InicializaConnection(ML.Valor("TabUnidadeMetricaRemocoesSingular"), eGenero.Feminino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                sSql = New Text.StringBuilder
                sSql.Append(SqlSelect())
                If MaxReg > 0 Then
                    sSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                MontaFiltros(Filtro, sSql, oCmd, bWhere)

                dt = Opcoes.ExecutaDataAdapter(oCmd, sSql.ToString)
            End Using
        Catch ex As Exception
            ApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        End If

        Return dt
    End Function
#End Region

#Region "SQL e Filtro"
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroUnidadeMetricaRemocao, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If Filtro.CodUm.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_UM = @CodUm ")
                oCmd.Parameters.AddWithValue("@CodUm", Filtro.CodUm.Value)
            End If

            If Filtro.CodUmI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_UM >= @CodUmI ")
                oCmd.Parameters.AddWithValue("@CodUmI", Filtro.CodUmI.Value)
            End If

            If Filtro.CodUmF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_UM <= @CodUmF ")
                oCmd.Parameters.AddWithValue("@CodUmF", Filtro.CodUmF.Value)
            End If

            ' Datahora equality compares the full date and time, so it matches only rows stored
            ' with that exact instant. Use DatahoraI and DatahoraF for a span.
            If Filtro.Datahora.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DATAHORA = @Datahora ")
                oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
            End If

            If Filtro.DatahoraI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DATAHORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If

            If Filtro.DatahoraF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DATAHORA <= @DatahoraF ")
                oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds the column list and FROM clause shared by the reads, with alias P. The text ends in a
    ''' space so WHERE or filter text can be appended directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New Text.StringBuilder

        sb.Append("SELECT" & vbTab & "COD_UM ")
        sb.Append(vbTab & ",DATAHORA ")
        ' TSTAMP is cast to INT in SQL, so the reader returns an integer for _Tstamp.
        sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM" & vbTab & "UNIDADES_METRICAS_REMOCOES P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies COD_UM, DATAHORA and TSTAMP from the current reader row into obj, storing Nothing for
    ''' any database NULL. The reader must already sit on a row holding these three columns, as
    ''' SqlSelect supplies.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOUnidadeMetricaRemocao)
        If Not oDR.Item("COD_UM") Is DBNull.Value Then
            obj._CodUm = oDR.Item("COD_UM")
        Else
            obj._CodUm = Nothing
        End If

        If Not oDR.Item("DATAHORA") Is DBNull.Value Then
            obj._Datahora = oDR.Item("DATAHORA")
        Else
            obj._Datahora = Nothing
        End If

        If Not oDR.Item("TSTAMP") Is DBNull.Value Then
            obj._Tstamp = oDR.Item("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

#End Region

#Region "Salva"
    ''' <summary>
    ''' Inserts obj as a new row and never updates an existing one. COD_UM comes from obj, and
    ''' DATAHORA comes from the server's GETDATE(). The insert runs in a transaction begun here,
    ''' which is committed here only when Opcoes.bTExterna is False.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOUnidadeMetricaRemocao, Optional Opcoes As BOOpcoes = Nothing)
        Dim sSql As Text.StringBuilder
        Dim ApplicationException As ApplicationException = Nothing

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If
        Opcoes.InicializaConnection(ML.Valor("TabUnidadeMetricaRemocoesSingular"), eGenero.Feminino)

        ' Read before IniciaTransacao. When True, this method neither commits nor rolls back.
        Dim Tex As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand
                With oCmd
                    sSql = New Text.StringBuilder
                    'Campos OBRIGATORIOS (NNULOS)
                    sSql.Append("INSERT INTO UNIDADES_METRICAS_REMOCOES( ")
                    sSql.Append(vbTab & "COD_UM ")
                    sSql.Append(vbTab & ",DATAHORA ")
                    sSql.Append(") VALUES ( ")
                    sSql.Append(vbTab & "@COD_UM ")
                    ' DATAHORA takes the database server's clock, not the client's, and any value
                    ' in obj is not sent.
                    sSql.Append(vbTab & ",GETDATE() ")
                    sSql.Append(") ")
                    ' Only COD_UM is taken from obj. An exception raised while reading it goes to
                    ' the Catch path.
                    .Parameters.AddWithValue("@COD_UM", obj._CodUm.Value)
                    ' Zero affected rows counts as a failure. An exception is built, and control
                    ' jumps to Fim, which throws it after Finally has run FinalizaConnection.
                    If Opcoes.ExecutaNonQuery(oCmd, sSql.ToString) = 0 Then
                        ApplicationException = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        GoTo Fim
                    End If
                End With
            End Using

            If Not Tex Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            ' Unlike the other methods, Salva throws from inside Catch. Finally still runs
            ' FinalizaConnection before the exception leaves.
            ApplicationException = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmUnidadeMetricaRemocoesColCOD_UM")
            If Not Tex Then
                Opcoes.RollbackTransacao(True)
            End If
            Throw ApplicationException
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

Fim:
        If Not ApplicationException Is Nothing Then
            Throw ApplicationException
        End If
    End Sub
#End Region

#Region "Exclui"
    ''' <summary>
    ''' Deletes the row whose COD_UM equals obj._CodUm, inside a transaction begun here. The
    ''' affected-row count is ignored, so removing a key that is not in the table completes without
    ''' error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOUnidadeMetricaRemocao, Optional Opcoes As BOOpcoes = Nothing)
        Dim sSql As Text.StringBuilder
        Dim ApplicationException As ApplicationException = Nothing

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If
        Opcoes.InicializaConnection(ML.Valor("TabUnidadeMetricaRemocoesSingular"), eGenero.Feminino)

        Dim Tex As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand
                With oCmd
                    sSql = New Text.StringBuilder
                    'Delete baseado na PK sem filtro
                    sSql.Append("DELETE FROM UNIDADES_METRICAS_REMOCOES ")
                    sSql.Append("WHERE" & vbTab & "COD_UM = @COD_UM ")
                    .Parameters.AddWithValue("@COD_UM", obj._CodUm.Value)

                    Opcoes.ExecutaNonQuery(oCmd, sSql.ToString)
                End With
            End Using

            If Not Tex Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            ApplicationException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not Tex Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If Not ApplicationException Is Nothing Then
            Throw ApplicationException
        End If
    End Sub

    ''' <summary>
    ''' Deletes every row that matches Filtro, with the WHERE clause built by MontaFiltros. A
    ''' Nothing filter, or one with no values set, produces no WHERE clause, so the statement
    ''' deletes every row of the table.
    ''' </summary>
    Public Shared Sub RemoveAll(ByVal Filtro As FiltroUnidadeMetricaRemocao, Optional Opcoes As BOOpcoes = Nothing)
        Dim sSql As Text.StringBuilder
        Dim ApplicationException As ApplicationException = Nothing

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If
        Opcoes.InicializaConnection(ML.Valor("TabUnidadeMetricaRemocoesSingular"), eGenero.Feminino)

        Dim Tex As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand
                With oCmd
                    sSql = New Text.StringBuilder
                    ' The alias P is declared here because MontaFiltros writes its conditions
                    ' against P.
                    sSql.Append("DELETE P FROM UNIDADES_METRICAS_REMOCOES P ")
                    ' The literal False makes the first condition open with WHERE. The ByRef
                    ' argument receives a temporary copy, so the value MontaFiltros sets is
                    ' discarded.
                    MontaFiltros(Filtro, sSql, oCmd, False)
                    Opcoes.ExecutaNonQuery(oCmd, sSql.ToString)
                End With
            End Using

            If Not Tex Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex As Exception
            ' The failure is held, and rolled back only when bTExterna was False. It is rethrown
            ' after Finally runs FinalizaConnection.
            ApplicationException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not Tex Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If Not ApplicationException Is Nothing Then
            Throw ApplicationException
        End If
    End Sub
#End Region

End Class
