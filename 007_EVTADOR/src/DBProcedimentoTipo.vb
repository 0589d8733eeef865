' Reads and writes rows of the PROCEDIMENTOS_TIPOS table for BOProcedimentoTipo objects. The load
' methods start from the column list in SqlSelect, add WHERE conditions through MontaFiltros, run
' the text through Opcoes, and copy each row into an object with CarregaDR. Every public method
' opens its connection with Opcoes.InicializaConnection before the Try. Any exception is turned
' into an ApplicationException by Opcoes and is thrown only after FinalizaConnection has run.
' Salva and Remove run inside a transaction, which they commit or roll back themselves only when
' Opcoes.bTExterna was False on entry. Salva uses TSTAMP as a row version, so an update fails when
' another write has changed the row since it was loaded.
Imports TeldeRex

Public Class DBProcedimentoTipo
    Friend BOProcedimentoTipo As Object

#Region "CARREGA"
    ''' <summary>
    ''' Fills obj from the row whose COD_PROCEDIMENTO_TIPO equals the given key and returns True.
    ''' When no row matches it returns False and leaves obj unchanged. A caller that passes no
    ''' Opcoes gets one from BOOpcoes.InicializaMAT.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOProcedimentoTipo, CodProcedimentoTipo As Integer, _
                               Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim msEr As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sb As System.Text.StringBuilder
        Dim bR As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposSingular"), eGenero.Masculino)

        Try
            sb = New System.Text.StringBuilder
            sb.Append(SqlSelect)
            ' SqlSelect ends with the alias P and a space, so this WHERE can be appended directly
            ' after it.
            sb.Append("WHERE  COD_PROCEDIMENTO_TIPO = @COD_PROCEDIMENTO_TIPO ")
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Parameters.AddWithValue("@COD_PROCEDIMENTO_TIPO", CodProcedimentoTipo)
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)

                If oDR.Read Then
                    bR = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The reader may be open or Nothing here, depending on where the failure happened, so
            ' closing goes through DBControl.FechaDataReader. The translated exception is held in
            ' msEr and thrown only after FinalizaConnection, so the connection is always finalized
            ' first.
            Call DBControl.FechaDataReader(oDR)
            msEr = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        ' The read methods pass False to FinalizaConnection, while Salva and Remove pass True.
        Opcoes.FinalizaConnection(False)
        If msEr IsNot Nothing Then Throw msEr
        Return bR
    End Function

    ''' <summary>
    ''' Does the same as Carrega but matches NOME exactly. If several rows have that name, only the
    ''' first row the reader returns fills obj, and the query has no ORDER BY to fix which one that
    ''' is.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOProcedimentoTipo, Nome As String, _
                               Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim msEr As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sb As System.Text.StringBuilder
        Dim bR As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)
                sb.Append("WHERE  NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)

                If oDR.Read Then
                    bR = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            Call DBControl.FechaDataReader(oDR)
            msEr = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If msEr IsNot Nothing Then Throw msEr
        Return bR
    End Function

    ''' <summary>
    ''' Fills oList.Items with one list item per matching row, sorted by name, leaving out the codes
    ''' held in oExceptionList. Both lists are typed Object, so their Items members are reached by
    ''' late binding.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroProcedimentoTipo, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        Dim msEr As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sb As System.Text.StringBuilder
        Dim bWhere As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposSingular"), eGenero.Masculino)
        Try
            Using oCmd As New SqlClient.SqlCommand

                sb = New System.Text.StringBuilder
                sb.Append("SELECT	")
                ' A MaxReg of zero or less adds no limit. A MaxReg of 50 produces "SELECT TOP 50 "
                ' before the column list.
                If MaxReg > 0 Then sb.AppendFormat("TOP {0} ", MaxReg.ToString)
                sb.Append("COD_PROCEDIMENTO_TIPO, NOME ")
                sb.Append("FROM	PROCEDIMENTOS_TIPOS AS P ")
                ' The FROM clause declares the alias P because the conditions added by
                ' MontaFiltros use P. column names.
                Call MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' A Nothing or empty exception list adds no clause. MontaFiltros has already
                ' run, so bWhere tells whether WHERE or AND comes next.
                If oExceptionList IsNot Nothing AndAlso (oExceptionList.Items.Count > 0) Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_PROCEDIMENTO_TIPO NOT IN ( ")
                    Dim sbIN As New System.Text.StringBuilder
                    Dim itm As SyleNia.ListItem
                    Dim nExc As Integer = 0
                    ' Each excluded value gets its own parameter. Three items produce
                    ' "@EXC0,@EXC1,@EXC2" inside the NOT IN list, with a matching value added for
                    ' each.
                    For Each itm In oExceptionList.Items
                        If sbIN.Length > 0 Then sbIN.Append(",")
                        sbIN.Append("@EXC" & nExc.ToString)
                        oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, itm.Value)
                        nExc += 1
                    Next
                    sb.Append(sbIN.ToString)
                    sb.Append(" ) ")
                End If

                ' Column 2 of this select is NOME, so the rows come back sorted by name.
                sb.Append("ORDER BY 2 ")
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)

                ' The list is cleared only after the query has run. If the query fails, the
                ' existing items stay in place.
                oList.Items.Clear()
                Do While oDR.Read
                    ' Each list item is built with NOME (column 1) as its first argument and the
                    ' code (column 0) as its second.
                    oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            Call DBControl.FechaDataReader(oDR)
            msEr = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If msEr IsNot Nothing Then Throw msEr
    End Sub

    ''' <summary>
    ''' Returns every row that passes the filter as a BOProcedimentoTipo array, with MaxReg as an
    ''' optional row limit.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroProcedimentoTipo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOProcedimentoTipo()
        Dim msEr As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim sb As System.Text.StringBuilder
        Dim bWhere As Boolean = False
        Dim oAL As New ArrayList

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposSingular"), eGenero.Masculino)
        Try
            Dim obj As BOProcedimentoTipo
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)
                ' This runs before MontaFiltros, so only the single SELECT in SqlSelect is
                ' rewritten. A MaxReg of 10 makes the text start with "SELECT TOP 10", followed by
                ' the column list.
                If MaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                Call MontaFiltros(Filtro, sb, oCmd, bWhere)
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                Do While oDR.Read
                    obj = New BOProcedimentoTipo
                    CarregaDR(oDR, obj)
                    oAL.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            Call DBControl.FechaDataReader(oDR)
            msEr = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If msEr IsNot Nothing Then Throw msEr
        ' The ArrayList is converted to a typed array. When no rows match, the result is an empty
        ' array, not Nothing.
        Return oAL.ToArray(GetType(BOProcedimentoTipo))
    End Function

    ''' <summary>
    ''' Runs the same query as CarregaArray but returns the rows as a DataTable through
    ''' ExecutaDataAdapter. No reader is involved, so the Catch has nothing to close.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroProcedimentoTipo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Dim msEr As ApplicationException = Nothing
        Dim sb As System.Text.StringBuilder
        Dim bWhere As Boolean = False
        Dim dt As New DataTable

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposSingular"), eGenero.Masculino)
        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)
                If MaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                Call MontaFiltros(Filtro, sb, oCmd, bWhere)
                dt = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)
            End Using
        Catch ex As Exception
            msEr = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If msEr IsNot Nothing Then Throw msEr
        Return dt
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroProcedimentoTipo, ByRef sb As System.Text.StringBuilder, _
                                      ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then

            ' Ativo
            If Filtro.Ativo IsNot Nothing AndAlso Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If
            ' CodProcedimentoTipo
            If Filtro.CodProcedimentoTipo IsNot Nothing AndAlso Filtro.CodProcedimentoTipo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PROCEDIMENTO_TIPO = @CodProcedimentoTipo ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoTipo", Filtro.CodProcedimentoTipo.Value)
            End If
            ' CodProcedimentoTipoI
            If Filtro.CodProcedimentoTipoI IsNot Nothing AndAlso Filtro.CodProcedimentoTipoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PROCEDIMENTO_TIPO >= @CodProcedimentoTipoI ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoTipoI", Filtro.CodProcedimentoTipoI.Value)
            End If
            ' CodProcedimentoTipoF
            If Filtro.CodProcedimentoTipoF IsNot Nothing AndAlso Filtro.CodProcedimentoTipoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PROCEDIMENTO_TIPO <= @CodProcedimentoTipoF ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoTipoF", Filtro.CodProcedimentoTipoF.Value)
            End If
            ' Nome
            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If
            ' Timestamp
            If Filtro.Timestamp IsNot Nothing AndAlso Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The Timestamp value is written into the SQL text rather than passed as a
                ' parameter. The condition keeps rows whose TSTAMP, cast to INT, is greater than
                ' that value.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

        End If
    End Sub

    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder

        sb.Append("SELECT	ATIVO ")
        sb.Append("	,COD_PROCEDIMENTO_TIPO ")
        sb.Append("	,NOME ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	PROCEDIMENTOS_TIPOS P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields by column name. A DBNull value becomes
    ''' Nothing for the nullable fields and String.Empty for Nome. The reader must contain all four
    ''' columns from SqlSelect.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOProcedimentoTipo)

        ' Ativo
        If oDR.Item("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = CType(oDR.Item("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
        ' CodProcedimentoTipo
        If oDR.Item("COD_PROCEDIMENTO_TIPO") IsNot DBNull.Value Then
            obj._CodProcedimentoTipo = CType(oDR.Item("COD_PROCEDIMENTO_TIPO"), Integer?)
        Else
            obj._CodProcedimentoTipo = Nothing
        End If
        ' Nome
        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR.Item("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If
        ' Timestamp
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If


    End Sub

#End Region

#Region "MANUTENCAO"

    ''' <summary>
    ''' Inserts a new row when obj._CodProcedimentoTipo is Nothing. Otherwise it updates the row
    ''' that has the same key and the same TSTAMP. In both cases obj ends with the stored key and
    ''' TSTAMP.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOProcedimentoTipo, _
                            Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim msEr As ApplicationException = Nothing
        Dim sb As System.Text.StringBuilder
        Dim bInclusao As Boolean

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposSingular"), eGenero.Masculino)
        ' The transaction state is read before IniciaTransacao is called. When it was already
        ' True, the caller owns the transaction and Salva never commits or rolls it back.
        Dim oldTransOut As Boolean = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()
            Using oCmd As New SqlClient.SqlCommand

                sb = New System.Text.StringBuilder
                With oCmd
                    If obj._CodProcedimentoTipo Is Nothing Then
                        bInclusao = True
                        sb.Append("INSERT INTO PROCEDIMENTOS_TIPOS( ")
                        sb.Append("	ATIVO ")
                        sb.Append("	,NOME ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@ATIVO ")
                        sb.Append("	,@NOME ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE PROCEDIMENTOS_TIPOS SET ")
                        sb.Append("	ATIVO = @ATIVO ")
                        sb.Append("	,NOME = @NOME ")
                        sb.Append("WHERE	COD_PROCEDIMENTO_TIPO = @COD_PROCEDIMENTO_TIPO ")
                        .Parameters.AddWithValue("@COD_PROCEDIMENTO_TIPO", obj._CodProcedimentoTipo.Value)
                        ' The update matches only if the stored TSTAMP still equals the one this
                        ' object was loaded or saved with. If another write changed the row, no
                        ' row is updated.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    If obj._Ativo IsNot Nothing Then
                        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
                    Else
                        .Parameters.Add("@ATIVO", SqlDbType.Bit)
                        .Parameters("@ATIVO").Value = DBNull.Value
                    End If
                    ' An empty Nome is sent as DBNull instead of an empty string.
                    If obj._Nome <> String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = DBNull.Value
                    End If

                    ' Zero affected rows means a stale TSTAMP or a missing key. The error is
                    ' stored, and Exit Try skips the re-read and the commit; the Finally block
                    ' runs, and then the error is thrown at the end.
                    If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
                        msEr = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not oldTransOut Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If
                End With
                ' SELECT @@IDENTITY runs on the same command and connection right after the INSERT
                ' to fetch the key of the new row.
                If bInclusao Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodProcedimentoTipo = CInt(oCmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PROCEDIMENTOS_TIPOS WHERE COD_PROCEDIMENTO_TIPO = @COD_PROCEDIMENTO_TIPO"
                oCmd.Parameters.AddWithValue("@COD_PROCEDIMENTO_TIPO", obj._CodProcedimentoTipo.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            If Not oldTransOut Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            ' The exception is translated and the transaction is rolled back before throwing. The
            ' Finally block still runs on the way out.
            msEr = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmProcedimentosTiposColNome")
            If Not oldTransOut Then Opcoes.RollbackTransacao(True)
            Throw msEr
        Finally
            ' When an insert fails, the key is reset to Nothing so the object still looks new and
            ' the next Salva inserts again.
            If bInclusao AndAlso msEr IsNot Nothing Then obj._CodProcedimentoTipo = Nothing
            Opcoes.FinalizaConnection(True)
        End Try
        If msEr IsNot Nothing Then Throw msEr
    End Sub

    ''' <summary>
    ''' Deletes the row for obj's key. First, on the same Opcoes and inside the same transaction, it
    ''' saves a BOProcedimentoTipoRemocao record holding that key. obj must already have a key:
    ''' reading .Value on a Nothing key raises an exception, which is reported as a deletion error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOProcedimentoTipo, _
                               Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim msEr As ApplicationException = Nothing
        Dim sb As System.Text.StringBuilder

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
        Opcoes.InicializaConnection(ML.Valor("TabProcedimentosTiposSingular"), eGenero.Masculino)
        Dim bT As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()
            Dim oRem As New BOProcedimentoTipoRemocao
            oRem.CodProcedimentoTipo = obj._CodProcedimentoTipo.Value
            ' This record is written before the DELETE. A failure at either step rolls both back
            ' when Remove owns the transaction.
            oRem.Salva(Opcoes)
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append("DELETE FROM PROCEDIMENTOS_TIPOS ")
                sb.Append("WHERE	COD_PROCEDIMENTO_TIPO = @COD_PROCEDIMENTO_TIPO ")
                oCmd.Parameters.AddWithValue("@COD_PROCEDIMENTO_TIPO", obj._CodProcedimentoTipo.Value)

                ' The count of affected rows is not checked, so removing a row that no longer
                ' exists does not raise an error.
                Opcoes.ExecutaNonQuery(oCmd, sb.ToString)

            End Using
            If Not bT Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            msEr = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bT Then Opcoes.RollbackTransacao(True)
        Finally
            Opcoes.FinalizaConnection(True)
        End Try
        If msEr IsNot Nothing Then Throw msEr
    End Sub

#End Region

End Class
