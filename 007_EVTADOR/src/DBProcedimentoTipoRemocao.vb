' Reads and writes rows of the PROCEDIMENTOS_TIPOS_REMOCOES table for BOProcedimentoTipoRemocao
' objects. Every public method follows the same cycle on a BOOpcoes: it creates a default one
' through InicializaMAT when none is given, calls InicializaConnection with a localized table
' label, and runs the SQL. It then calls FinalizaConnection and only afterwards throws the
' ApplicationException that Opcoes built from any failure. The reads share SqlSelect, MontaFiltros
' and CarregaDR, which all depend on the table alias P and the same column names. The writes open
' a transaction and commit or roll it back themselves only when the caller did not already have
' one, as shown by bTExterna.
Imports System.Data.SqlClient
Imports System.Text
Imports EVTADOR.DBControl
Imports TeldeRex
Public Class DBProcedimentoTipoRemocao
Friend BOProcedimentoTipoRemocao As Object

    ''' <summary>
    ''' Fills obj from the row whose code matches and returns True only if such a row was read. When
    ''' there is no match, obj keeps its earlier values and the result is False.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOProcedimentoTipoRemocao, ByVal CodProcedimentoTipo As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

        Dim sb As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDr As SqlDataReader = Nothing
        Dim bCarregado As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposRemocoesSingular"), eGenero.Masculino)

        Try
            sb = New StringBuilder
            sb.Append(SqlSelect)
            ' SqlSelect ends with a space after the alias, so this clause can be appended
            ' directly. The column is unqualified, which works because only one table is in the
            ' query.
            sb.Append("WHERE  COD_PROCEDIMENTO_TIPO = @COD_PROCEDIMENTO_TIPO ")

            Using oCmd As New SqlCommand
                oCmd.Parameters.AddWithValue("@COD_PROCEDIMENTO_TIPO", CodProcedimentoTipo)
                oDr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                ' Only the first row is read. Any further rows with the same code are ignored.
                If oDr.Read Then
                    bCarregado = True
                    CarregaDR(oDr, obj)
                End If
                oDr.Close()
            End Using
        Catch ex As Exception
            ' Closes the reader on the error path before the exception is converted, because the
            ' Close inside the Using is skipped when an error occurs.
            FechaDataReader(oDr)
            oApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        ' The Catch stores the exception instead of throwing it, so this runs on both paths and
        ' the connection is finalized before the rethrow.
        Opcoes.FinalizaConnection(False)
        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If

        Return bCarregado

    End Function

    ''' <summary>
    ''' Builds one object per row that matches Filtro. MaxReg limits the row count only when it is
    ''' positive, so 0 or a negative value returns every match.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroProcedimentoTipoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOProcedimentoTipoRemocao()

        Dim sb As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim oDr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim obj As BOProcedimentoTipoRemocao

        Dim ObjsArray As New ArrayList

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposRemocoesSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlCommand

                sb = New StringBuilder
                sb.Append(SqlSelect)
                If MaxReg > 0 Then
                    sb.Replace("SELECT",
                               String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                ' bWhere starts False because SqlSelect has no WHERE clause, so the first filter
                ' MontaFiltros adds opens one.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oDr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                While oDr.Read
                    obj = New BOProcedimentoTipoRemocao
                    CarregaDR(oDr, obj)
                    ObjsArray.Add(obj)
                End While
                oDr.Close()
                oDr = Nothing

            End Using

        Catch ex As Exception
            FechaDataReader(oDr)
            oApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If

        ' Converts to a typed array. When no rows match, the result is an empty array, not
        ' Nothing.
        Return ObjsArray.ToArray(GetType(BOProcedimentoTipoRemocao))

    End Function

    ''' <summary>
    ''' Runs the same query as CarregaArray but returns the rows as a DataTable filled through
    ''' ExecutaDataAdapter. On failure the exception is thrown, so the empty dt is not returned.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroProcedimentoTipoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable

        Dim sb As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        Dim bWhere As Boolean = False

        Dim dt As New DataTable

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposRemocoesSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlCommand

                sb = New StringBuilder
                sb.Append(SqlSelect)
                If MaxReg > 0 Then
                    sb.Replace("SELECT",
                               String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If

                MontaFiltros(Filtro, sb, oCmd, bWhere)
                    dt = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)

            End Using
        Catch ex As Exception
            oApplicationException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)
        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If

        Return dt

    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroProcedimentoTipoRemocao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Filtro.CodProcedimentoTipo.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_PROCEDIMENTO_TIPO = @CodProcedimentoTipo ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoTipo", Filtro.CodProcedimentoTipo.Value)
            End If
            If Filtro.CodProcedimentoTipoI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_PROCEDIMENTO_TIPO >= @CodProcedimentoTipoI ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoTipoI", Filtro.CodProcedimentoTipoI.Value)
            End If
            If Filtro.CodProcedimentoTipoF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_PROCEDIMENTO_TIPO <= @CodProcedimentoTipoF ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoTipoF", Filtro.CodProcedimentoTipoF.Value)
            End If
            If Filtro.Datahora.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA = @Datahora ")
                oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
            End If
            If Filtro.DatahoraI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If
            If Filtro.DatahoraF.HasValue Then
                If bWhere = False Then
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
    ''' TSTAMP is cast to INT so CarregaDR can read it with CInt. The alias P is the one
    ''' MontaFiltros refers to.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        sb.Append("SELECT	COD_PROCEDIMENTO_TIPO ")
        sb.Append("	,DATAHORA ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	PROCEDIMENTOS_TIPOS_REMOCOES P ")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Writes the backing fields of obj directly. Each column holding DBNull is stored as Nothing.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOProcedimentoTipoRemocao)
        If (oDR("COD_PROCEDIMENTO_TIPO") IsNot DBNull.Value) Then obj._CodProcedimentoTipo = CInt(oDR("COD_PROCEDIMENTO_TIPO")) Else obj._CodProcedimentoTipo = Nothing

        If (oDR("DATAHORA") IsNot DBNull.Value) Then obj._Datahora = CDate(oDR("DATAHORA")) Else obj._Datahora = Nothing

        If (oDR("TSTAMP") IsNot DBNull.Value) Then obj._Tstamp = CInt(oDR("TSTAMP")) Else obj._Tstamp = Nothing

    End Sub

    ''' <summary>
    ''' Always runs an INSERT and never an update. DATAHORA comes from the server through GETDATE(),
    ''' so the value in obj._Datahora is not sent, and the new DATAHORA and TSTAMP are not loaded
    ''' back into obj. _CodProcedimentoTipo must have a value, or .Value throws and the Catch
    ''' handles it.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOProcedimentoTipoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)

        Dim sb As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposRemocoesSingular"), eGenero.Masculino)

        ' Read before IniciaTransacao so it shows whether the caller already had a transaction.
        ' When True, commit and rollback are left to the caller.
        Dim InTran = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlCommand
                sb = New StringBuilder
                With oCmd
                    sb.Append("INSERT INTO PROCEDIMENTOS_TIPOS_REMOCOES( ")
                    sb.Append("	COD_PROCEDIMENTO_TIPO ")
                    sb.Append("	,DATAHORA ")
                    sb.Append(") VALUES ( ")
                    sb.Append("	@COD_PROCEDIMENTO_TIPO ")
                    sb.Append("	,GETDATE() ")
                    sb.Append(") ")

                    .Parameters.AddWithValue("@COD_PROCEDIMENTO_TIPO", obj._CodProcedimentoTipo.Value)
                    ' An insert that affects zero rows is treated as a failure. Exit Try skips the
                    ' commit, and the stored exception is thrown after Finally has finalized the
                    ' connection.
                    If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
                        oApplicationException = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not InTran Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If
                End With
            End Using

            If Not InTran Then
                Opcoes.CommitTransacao(True)
            End If

        Catch ex As Exception
            ' Passes the column identifier string along to ExceptionInSalva. This path throws at
            ' once, but Finally still runs first.
            oApplicationException = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmProcedimentosTiposRemocoesColCOD_PROCEDIMENTO_TIPO")
            If Not InTran Then
                Opcoes.RollbackTransacao(True)
            End If
            Throw oApplicationException
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        ' Reached with an exception only from the zero-rows path above.
        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If
    End Sub

    ''' <summary>
    ''' Deletes every row with this code. Unlike Salva, affecting zero rows is not treated as an
    ''' error. _CodProcedimentoTipo must have a value.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOProcedimentoTipoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)

        Dim sb As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposRemocoesSingular"), eGenero.Masculino)

        Dim InTran = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("DELETE FROM PROCEDIMENTOS_TIPOS_REMOCOES ")
                sb.Append("WHERE	COD_PROCEDIMENTO_TIPO = @COD_PROCEDIMENTO_TIPO ")

                oCmd.Parameters.AddWithValue("@COD_PROCEDIMENTO_TIPO", obj._CodProcedimentoTipo.Value)

                Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
            End Using

            If Not InTran Then
                Opcoes.CommitTransacao(True)
            End If

        Catch ex As Exception
            oApplicationException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not InTran Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If
    End Sub

    ''' <summary>
    ''' Deletes the rows that match Filtro, using the same predicates as the reads. A filter of
    ''' Nothing, or one with no values, adds no WHERE clause and so deletes every row in the table.
    ''' </summary>
    Public Shared Sub RemoveAll(ByVal Filtro As FiltroProcedimentoTipoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)

        Dim sb As StringBuilder
        Dim oApplicationException As ApplicationException = Nothing
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()

        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposRemocoesSingular"), eGenero.Masculino)

        Dim InTran = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlCommand
                sb = New StringBuilder
                ' Uses the aliased DELETE form so the P-qualified predicates from MontaFiltros
                ' resolve.
                sb.Append("DELETE P FROM PROCEDIMENTOS_TIPOS_REMOCOES P ")

                ' The literal False is passed to a ByRef parameter, so MontaFiltros receives a
                ' temporary copy and the update to bWhere is discarded.
                MontaFiltros(Filtro, sb, oCmd, False)

                Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
            End Using

            If Not InTran Then
                Opcoes.CommitTransacao(True)
            End If

        Catch ex As Exception
            oApplicationException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not InTran Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If Not oApplicationException Is Nothing Then
            Throw oApplicationException
        End If
    End Sub

End Class
