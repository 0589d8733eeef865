' Keeps the PRESCRICOES_REMOCOES table in step with BOPrescricaoRemocao objects, keyed by
' COD_PRESCRICAO. Queries are built from SqlSelect plus conditions from MontaFiltros, optionally
' capped with TOP n. They are returned either as objects filled by CarregaDR or as a DataTable.
' Every method brackets its work between InicializaConnection and FinalizaConnection on a
' BOOpcoes, and raises any wrapped error only after that bracket closes. Insert and delete steps
' run inside IniciaTransacao and settle the transaction themselves only when bTExterna was False
' when they started.
Imports System.Text
Imports TeldeRex
Imports System.Data
Imports System.Data.SqlClient

Public Class DBPrescricaoRemocao
    Friend BOPrescricaoRemocao As Object

    ''' <summary>
    ''' Fills obj from the row with the given COD_PRESCRICAO and reports whether one existed. When
    ''' the result is False, obj keeps whatever values it had. Any extra matching rows are ignored.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOPrescricaoRemocao, ByVal CodPrescricao As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        '-----------------------------------------------------
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bLocated As Boolean = False

        '-----------------------------------------------------
        Dim sSql As StringBuilder

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesRemocoesSingular"), eGenero.Feminino)

        Try
            sSql = New StringBuilder()

            sSql.Append(SqlSelect)
            ' The unqualified column is fine here, since SqlSelect names a single table and ends
            ' in a space.
            sSql.Append("WHERE  COD_PRESCRICAO = @COD_PRESCRICAO ")

            Using oCmd As New SqlClient.SqlCommand()
                oCmd.Parameters.AddWithValue("@COD_PRESCRICAO", CodPrescricao)

                oDR = Opcoes.ExecutaDataReader(oCmd, sSql.ToString)

                If oDR.Read Then
                    bLocated = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
            End Using

        Catch ex As Exception
            ' The error is captured instead of thrown, so the connection is finalized first and
            ' the wrapped exception surfaces afterwards.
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
    ''' Collects all rows matching Filtro into a typed array. A positive MaxReg limits the count,
    ''' while 0 or less leaves it unlimited. When nothing matches, the array is empty rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOPrescricaoRemocao()
        '-----------------------------------------------------
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        '-----------------------------------------------------
        Dim sSql As StringBuilder
        Dim lstObj As New ArrayList()
        Dim obj As BOPrescricaoRemocao

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesRemocoesSingular"), eGenero.Feminino)

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sSql = New StringBuilder()

                sSql.Append(SqlSelect)

                If MaxReg > 0 Then
                    ' Example: MaxReg = 10 makes the query begin "SELECT TOP 10 COD_PRESCRICAO".
                    ' This relies on SqlSelect holding the word SELECT only once.
                    sSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If

                DBPrescricaoRemocao.MontaFiltros(Filtro, sSql, oCmd, bWhere)

                oDR = Opcoes.ExecutaDataReader(oCmd, sSql.ToString)

                While oDR.Read
                    obj = New BOPrescricaoRemocao

                    CarregaDR(oDR, obj)

                    lstObj.Add(obj)
                End While

                oDR.Close()
                ' Set to Nothing after a normal close, so the catch block does not receive a
                ' reader that is already closed.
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
            Return lstObj.ToArray(GetType(BOPrescricaoRemocao))
        End If
    End Function

    ''' <summary>
    ''' Runs the CarregaArray query but lets ExecutaDataAdapter load the rows into a DataTable with
    ''' the raw column names COD_PRESCRICAO, DATAHORA and TSTAMP.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        '-----------------------------------------------------
        Dim oException As ApplicationException = Nothing
        Dim bWhere As Boolean = False

        '-----------------------------------------------------
        Dim sSql As StringBuilder
        Dim dt As New DataTable

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesRemocoesSingular"), eGenero.Feminino)

        Try
            Using oCmd As New SqlClient.SqlCommand()
                sSql = New StringBuilder()

                sSql.Append(SqlSelect)

                If MaxReg > 0 Then
                    sSql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If

                DBPrescricaoRemocao.MontaFiltros(Filtro, sSql, oCmd, bWhere)

                ' Replaces the empty DataTable created above. If this fails, the method throws and
                ' returns no table.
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

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroPrescricaoRemocao, ByRef sb As System.Text.StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Filtro IsNot Nothing Then
            If Filtro.CodPrescricao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_PRESCRICAO = @CodPrescricao ")
                oCmd.Parameters.AddWithValue("@CodPrescricao", Filtro.CodPrescricao.Value)
            End If
            ' Lower and upper bounds are both inclusive and can be used together or alone.
            If Filtro.CodPrescricaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_PRESCRICAO >= @CodPrescricaoI ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoI", Filtro.CodPrescricaoI.Value)
            End If
            If Filtro.CodPrescricaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_PRESCRICAO <= @CodPrescricaoF ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoF", Filtro.CodPrescricaoF.Value)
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
    ''' The trailing "P " supplies both the alias the filter conditions refer to and the space
    ''' before an appended clause. Casting TSTAMP to INT gives _Tstamp an integer.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder()

        sb.Append("SELECT	COD_PRESCRICAO ")
        sb.Append("	,DATAHORA ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	PRESCRICOES_REMOCOES P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Moves each column of the current row into obj, storing Nothing where the database holds
    ''' NULL. It expects Read to have already returned True.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOPrescricaoRemocao)
        If oDR("COD_PRESCRICAO") IsNot DBNull.Value Then
            obj._CodPrescricao = oDR("COD_PRESCRICAO")
        Else
            obj._CodPrescricao = Nothing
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
    ''' Adds a row for obj._CodPrescricao with DATAHORA stamped by the server through GETDATE(), so
    ''' obj's own DATAHORA plays no part and is not updated. A code without a value makes .Value
    ''' throw, and that error is wrapped by ExceptionInSalva.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        '-----------------------------------------------------
        Dim oException As ApplicationException = Nothing

        '-----------------------------------------------------
        Dim sSql As StringBuilder
        Dim oCmd As SqlClient.SqlCommand
        Dim bTransacao As Boolean

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesRemocoesSingular"), eGenero.Feminino)

        ' Captured before IniciaTransacao. If it is True, neither the commit nor the rollback
        ' below runs.
        bTransacao = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            Using oCmd1 As New SqlClient.SqlCommand()
                oCmd = oCmd1

                sSql = New StringBuilder

                sSql.Append("INSERT INTO PRESCRICOES_REMOCOES( ")
                sSql.Append("	COD_PRESCRICAO ")
                sSql.Append("	,DATAHORA ")
                sSql.Append(") VALUES ( ")
                sSql.Append("	@COD_PRESCRICAO ")
                sSql.Append("	,GETDATE() ")
                sSql.Append(") ")

                oCmd.Parameters.AddWithValue("@COD_PRESCRICAO", obj._CodPrescricao.Value)

                ' An insert affecting no rows is turned into an error. The transaction is rolled
                ' back when this method owns it, and Exit Try bypasses the commit, while Finally
                ' still finalizes the connection before the throw below.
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
            oException = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmPrescricoesColCOD_PRESCRICAO")

            If Not bTransacao Then
                Opcoes.RollbackTransacao(True)
            End If

            ' This catch rethrows right after the rollback, and the connection is finalized by
            ' Finally on the way out.
            Throw oException
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If oException IsNot Nothing Then
            Throw oException
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row keyed by obj._CodPrescricao. The number of deleted rows is not checked, so a
    ''' missing row causes no error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        '-----------------------------------------------------
        Dim oException As ApplicationException = Nothing

        '-----------------------------------------------------
        Dim sSql As StringBuilder
        Dim bTransacao As Boolean

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesRemocoesSingular"), eGenero.Feminino)

        bTransacao = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand()
                sSql = New StringBuilder

                sSql.Append("DELETE FROM PRESCRICOES_REMOCOES ")
                sSql.Append("WHERE	COD_PRESCRICAO = @COD_PRESCRICAO ")

                oCmd.Parameters.AddWithValue("@COD_PRESCRICAO", obj._CodPrescricao.Value)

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
    ''' Deletes all rows that satisfy Filtro. Without any filter values, the DELETE has no WHERE and
    ''' empties the whole table.
    ''' </summary>
    Public Shared Sub RemoveAll(ByVal Filtro As FiltroPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        '-----------------------------------------------------
        Dim oException As ApplicationException = Nothing

        '-----------------------------------------------------
        Dim sSql As StringBuilder
        Dim bTransacao As Boolean

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabPrescricoesRemocoesSingular"), eGenero.Feminino)

        bTransacao = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand()
                sSql = New StringBuilder

                sSql.Append("DELETE P FROM PRESCRICOES_REMOCOES P ")

                ' False is passed to a ByRef parameter, so a temporary receives the flag, and its
                ' final value is not kept.
                DBPrescricaoRemocao.MontaFiltros(Filtro, sSql, oCmd, False)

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
