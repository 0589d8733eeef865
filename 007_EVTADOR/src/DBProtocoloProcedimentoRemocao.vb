' Reads and writes rows of PROTOCOLOS_PROCEDIMENTOS_REMOCOES. It can load one row by code, load
' filtered lists as objects or as a DataTable, insert a row, and delete by code or by filter.
' Every public method follows the same order: default the BOOpcoes, call InicializaConnection, do
' the work inside Try, turn any exception into an ApplicationException through Opcoes, call
' FinalizaConnection, then throw the stored exception. The readers share SqlSelect and CarregaDR,
' and the filtered methods share MontaFiltros, which appends conditions and parameters to one
' command. The writers open a transaction, but commit or roll back only when bTExterna was False
' on entry.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Public Class DBProtocoloProcedimentoRemocao

    Friend BOProtocoloProcedimentoRemocao As Object

    ''' <summary>
    ''' Fills obj from the row whose code matches and returns True only when a row was read. When no
    ''' row exists, obj keeps whatever it held and the result is False.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOProtocoloProcedimentoRemocao, ByVal CodProtocoloProcedimento As Integer,
                                        Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bOK As Boolean
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        ' Runs before Try, so a failure while opening the connection reaches the caller
        ' unconverted.
        Opcoes.InicializaConnection(ML.Valor("TabProtocoloProcedimentoRemocoesSingular"), eGenero.Masculino)
        Try
            sql = New StringBuilder
            sql.Append(SqlSelect())
            ' SqlSelect ends with the table alias and a space, so appending WHERE here yields
            ' valid SQL without going through MontaFiltros.
            sql.Append("WHERE  COD_PROTOCOLO_PROCEDIMENTO = @COD_PROTOCOLO_PROCEDIMENTO ")
            Using oCmd As New SqlCommand
                oCmd.Parameters.AddWithValue("@COD_PROTOCOLO_PROCEDIMENTO", CodProtocoloProcedimento)
                dr = Opcoes.ExecutaDataReader(oCmd, sql.ToString)
                ' Only the first row is mapped, so any further rows with the same code are
                ' ignored.
                If dr.Read Then
                    bOK = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch ex1 As Exception
            ' Closes the reader on failure and keeps the converted exception, which is thrown only
            ' after FinalizaConnection has run.
            DBControl.FechaDataReader(dr)
            ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If ex IsNot Nothing Then
            Throw ex
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Returns every row matching Filtro as a new object per row, capped at MaxReg rows when MaxReg
    ''' is positive.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroProtocoloProcedimentoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing,
                                               Optional ByVal MaxReg As Integer = 0) As BOProtocoloProcedimentoRemocao()
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean
        Dim al As ArrayList = New ArrayList
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabProtocoloProcedimentoRemocoesSingular"), eGenero.Masculino)
        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect())
                ' For example, MaxReg 50 turns the text into "SELECT TOP 50
                ' COD_PROTOCOLO_PROCEDIMENTO ...". MaxReg 0 or a negative value leaves the query
                ' unlimited. Replace touches every "SELECT", and SqlSelect contains just one.
                If MaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                ' bWhere starts False and SqlSelect has no WHERE, so the first active filter opens
                ' the WHERE clause.
                MontaFiltros(Filtro, sql, oCmd, bWhere)
                dr = Opcoes.ExecutaDataReader(oCmd, sql.ToString)
                Do While dr.Read
                    Dim obj As BOProtocoloProcedimentoRemocao = New BOProtocoloProcedimentoRemocao
                    CarregaDR(dr, obj)
                    al.Add(obj)
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex1 As Exception
            DBControl.FechaDataReader(dr)
            ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If ex IsNot Nothing Then
            Throw ex
        End If
        ' The typed ToArray gives a BOProtocoloProcedimentoRemocao array, which is empty when no
        ' row matched.
        Return al.ToArray(GetType(BOProtocoloProcedimentoRemocao))
    End Function


    ''' <summary>
    ''' Same query, TOP handling and filters as CarregaArray, but the rows come back as a DataTable
    ''' filled through ExecutaDataAdapter. No reader has to be closed.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroProtocoloProcedimentoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing,
                                           Optional ByVal MaxReg As Integer = 0) As DataTable
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim bWhere As Boolean
        Dim dt As DataTable = New DataTable
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabProtocoloProcedimentoRemocoesSingular"), eGenero.Masculino)
        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect())
                If MaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                MontaFiltros(Filtro, sql, oCmd, bWhere)
                dt = Opcoes.ExecutaDataAdapter(oCmd, sql.ToString)
            End Using
        Catch ex1 As Exception
            ex = Opcoes.ExceptionInConsulta(ex1, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If ex IsNot Nothing Then
            Throw ex
        End If
        Return dt
    End Function


    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroProtocoloProcedimentoRemocao, ByRef sb As System.Text.StringBuilder,
                            ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            If Filtro.CodProtocoloProcedimento.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Every condition uses the alias P, so any statement passed in must name the table
                ' as P, as SqlSelect and RemoveAll do.
                sb.Append("	P.COD_PROTOCOLO_PROCEDIMENTO = @CodProtocoloProcedimento ")
                oCmd.Parameters.AddWithValue("@CodProtocoloProcedimento", Filtro.CodProtocoloProcedimento.Value)
            End If

            If Filtro.CodProtocoloProcedimentoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PROTOCOLO_PROCEDIMENTO >= @CodProtocoloProcedimentoI ")
                oCmd.Parameters.AddWithValue("@CodProtocoloProcedimentoI", Filtro.CodProtocoloProcedimentoI.Value)
            End If

            If Filtro.CodProtocoloProcedimentoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PROTOCOLO_PROCEDIMENTO <= @CodProtocoloProcedimentoF ")
                oCmd.Parameters.AddWithValue("@CodProtocoloProcedimentoF", Filtro.CodProtocoloProcedimentoF.Value)
            End If

            ' Datahora is an exact match on the stored date and time, so it matches only rows with
            ' that same instant.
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
    ''' Builds the shared column list with the alias P. TSTAMP is cast to INT so that CarregaDR
    ''' reads it as an integer value.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sql As New StringBuilder
        sql.Append("SELECT	COD_PROTOCOLO_PROCEDIMENTO ")
        sql.Append("	,DATAHORA ")
        sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sql.Append("FROM	PROTOCOLOS_PROCEDIMENTOS_REMOCOES P ")
        Return sql.ToString
    End Function

    ''' <summary>
    ''' Reads columns by name, so their order in SqlSelect does not matter. Each DBNull becomes
    ''' Nothing in the matching field instead of raising a conversion error.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOProtocoloProcedimentoRemocao)
        If oDR("COD_PROTOCOLO_PROCEDIMENTO") IsNot DBNull.Value Then
            obj._CodProtocoloProcedimento = oDR("COD_PROTOCOLO_PROCEDIMENTO")
        Else
            obj._CodProtocoloProcedimento = Nothing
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
    ''' Inserts one row from obj's code. DATAHORA is set by the server through GETDATE(), so
    ''' obj._Datahora is not sent and obj is not updated with the stored value. If the code has no
    ''' value, .Value throws inside Try and the error is converted by ExceptionInSalva.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOProtocoloProcedimentoRemocao, _
                            Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabProtocoloProcedimentoRemocoesSingular"), eGenero.Masculino)
        ' Read before IniciaTransacao. When the caller already owns a transaction, this method
        ' never commits or rolls back and leaves that to the caller.
        Dim Transacao As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()
            Using oCmd As New SqlCommand
                With oCmd
                    sql = New StringBuilder
                    sql.Append("INSERT INTO PROTOCOLOS_PROCEDIMENTOS_REMOCOES( ")
                    sql.Append("	COD_PROTOCOLO_PROCEDIMENTO ")
                    sql.Append("	,DATAHORA ")
                    sql.Append(") VALUES ( ")
                    sql.Append("	@COD_PROTOCOLO_PROCEDIMENTO ")
                    sql.Append("	,GETDATE() ")
                    sql.Append(") ")
                    .Parameters.AddWithValue("@COD_PROTOCOLO_PROCEDIMENTO", obj._CodProtocoloProcedimento.Value)
                    ' An insert that affects no row is turned into an error. A transaction of this
                    ' method is rolled back, Exit Try skips the commit, and the error is thrown
                    ' after Finally has run.
                    If Opcoes.ExecutaNonQuery(oCmd, sql.ToString) = 0 Then
                        ex = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not Transacao Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If
                End With
            End Using

            If Not Transacao Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex1 As Exception
            ' The converted exception carries a column label and is thrown straight from Catch;
            ' Finally still closes the connection first.
            ex = Opcoes.ExceptionInSalva(ex1, eMetodoDaException.Manutencao, "frmProtocoloProcedimentoRemocoesColCOD_PROTOCOLO_PROCEDIMENTO")
            If Not Transacao Then
                Opcoes.RollbackTransacao(True)
            End If
            Throw ex
        Finally
            ' Runs on every path, including the Exit Try taken after an insert that affected no
            ' row.
            Opcoes.FinalizaConnection(True)
        End Try
        ' ex can be set here only by the no-rows path, because Catch throws for itself.
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub


    ''' <summary>
    ''' Deletes every row with obj's code inside the same transaction rules as Salva. The count of
    ''' affected rows is not checked, so deleting nothing is not an error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOProtocoloProcedimentoRemocao, _
                            Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabProtocoloProcedimentoRemocoesSingular"), eGenero.Masculino)
        Dim Transacao As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append("DELETE FROM PROTOCOLOS_PROCEDIMENTOS_REMOCOES ")
                sql.Append("WHERE	COD_PROTOCOLO_PROCEDIMENTO = @COD_PROTOCOLO_PROCEDIMENTO ")
                oCmd.Parameters.AddWithValue("@COD_PROTOCOLO_PROCEDIMENTO", obj._CodProtocoloProcedimento.Value)
                Opcoes.ExecutaNonQuery(oCmd, sql.ToString)
            End Using

            If Not Transacao Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex1 As Exception
            ' Unlike Salva, the error is only stored here and is thrown after Finally has closed
            ' the connection.
            ex = Opcoes.ExceptionInExclusao(ex1, eMetodoDaException.Exclusao)
            If Not Transacao Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub


    ''' <summary>
    ''' Deletes all rows that MontaFiltros selects. A Nothing Filtro, or one with no values, deletes
    ''' the whole table.
    ''' </summary>
    Public Shared Sub RemoveAll(ByVal Filtro As FiltroProtocoloProcedimentoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabProtocoloProcedimentoRemocoesSingular"), eGenero.Masculino)
        Dim Transacao As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()
            Using oCmd As New SqlCommand
                With oCmd
                    sql = New StringBuilder
                    ' The alias P in "DELETE P FROM" is what lets the P.-prefixed conditions from
                    ' MontaFiltros resolve.
                    sql.Append("DELETE P FROM PROTOCOLOS_PROCEDIMENTOS_REMOCOES P ")
                    ' The literal False goes to a ByRef parameter, so VB passes a temporary copy
                    ' and the first filter still opens the WHERE clause.
                    MontaFiltros(Filtro, sql, oCmd, False)
                    Opcoes.ExecutaNonQuery(oCmd, sql.ToString)
                End With
            End Using

            If Not Transacao Then
                Opcoes.CommitTransacao(True)
            End If
        Catch ex1 As Exception
            ex = Opcoes.ExceptionInExclusao(ex1, eMetodoDaException.Exclusao)
            If Not Transacao Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

End Class
