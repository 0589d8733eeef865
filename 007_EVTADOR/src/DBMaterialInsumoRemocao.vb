' Reads, inserts and deletes rows of the MATERIAIS_INSUMOS_REMOCOES table through a BOOpcoes
' object, which owns the connection, the transaction and the exception wrapping. Every public
' method opens the connection under a localized table label, runs its SQL, keeps any wrapped
' exception, closes the connection and only then throws. The reads build their SQL from SqlSelect
' and map each row with CarregaDR. The filtered reads and RemoveAll add their conditions through
' MontaFiltros. The writes commit or roll back only when BOOpcoes did not already hold an external
' transaction, so a caller can group several writes under one commit.
Option Explicit On
Option Strict On

Imports TeldeRex

Public Class DBMaterialInsumoRemocao

  Friend BOMaterialInsumoRemocao As Object

  ''' <summary>
  ''' Fills the caller's obj from the row whose COD_MI equals CodMi and returns True; when no row
  ''' matches it returns False and obj is left unchanged.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOMaterialInsumoRemocao, ByVal CodMi As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
    Dim sb As Text.StringBuilder
    Dim oAppException As ApplicationException = Nothing
    Dim oDR As SqlClient.SqlDataReader = Nothing
    Dim bRet As Boolean = False
    If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT

    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosRemocoesSingular"), eGenero.Masculino)

    Try
      sb = New Text.StringBuilder
      sb.Append(SqlSelect())
      ' SqlSelect ends with a space after its alias, so this clause can be appended directly.
      sb.Append("WHERE  COD_MI = @COD_MI ")

      Using oCmd As New SqlClient.SqlCommand

        oCmd.Parameters.AddWithValue("@COD_MI", CodMi)

        oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
        ' Only the first row read is mapped into obj.
        If oDR.Read Then
          bRet = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()

      End Using

    Catch ex As Exception
      ' Closes the reader when the failure came after it was opened; the wrapped exception is
      ' thrown only after FinalizaConnection has run.
      DBControl.FechaDataReader(oDR)
      oAppException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
    End Try

    Opcoes.FinalizaConnection(False)
    If oAppException IsNot Nothing Then Throw oAppException
    Return bRet
  End Function

  ''' <summary>
  ''' Returns every row that matches Filtro, or at most MaxReg rows when MaxReg is positive; no
  ''' match gives an empty array, not Nothing.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialInsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialInsumoRemocao()
    Dim sb As Text.StringBuilder
    Dim oAppException As ApplicationException = Nothing
    Dim oDR As SqlClient.SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim alRet As New ArrayList
    If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT

    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosRemocoesSingular"), eGenero.Masculino)

    Try

      Using oCmd As New SqlClient.SqlCommand

        Dim obj As BOMaterialInsumoRemocao

        sb = New Text.StringBuilder
        sb.Append(SqlSelect())
        ' For example, MaxReg = 50 turns the text into "SELECT TOP 50 COD_MI ...". Zero or a
        ' negative value leaves the query unlimited.
        If MaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))

        ' bWhere starts as False because SqlSelect has no WHERE clause, so the first filter writes
        ' WHERE.
        MontaFiltros(Filtro, sb, oCmd, bWhere)

        oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
        Do While oDR.Read
          obj = New BOMaterialInsumoRemocao
          CarregaDR(oDR, obj)
          alRet.Add(obj)
        Loop
        oDR.Close() : oDR = Nothing

      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(oDR)
      oAppException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
    End Try

    Opcoes.FinalizaConnection(False)
    If oAppException IsNot Nothing Then Throw oAppException
    Return CType(alRet.ToArray(GetType(BOMaterialInsumoRemocao)), BOMaterialInsumoRemocao())
  End Function

  ''' <summary>
  ''' Uses the same filters and the same TOP limit as CarregaArray but fills a DataTable through
  ''' ExecutaDataAdapter, so there is no reader to close on failure.
  ''' </summary>
  Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialInsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable

    Dim oAppException As ApplicationException = Nothing
    Dim bWhere As Boolean = False
    Dim DtRet As New DataTable
    Dim sb As Text.StringBuilder

    If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT

    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosRemocoesSingular"), eGenero.Masculino)
    Try

      Using oCmd As New SqlClient.SqlCommand

        sb = New Text.StringBuilder
        sb.Append(SqlSelect())
        If MaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))

        MontaFiltros(Filtro, sb, oCmd, bWhere)

        DtRet = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)

      End Using
    Catch ex As Exception
      oAppException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
    End Try

    Opcoes.FinalizaConnection(False)
    If oAppException IsNot Nothing Then Throw oAppException

    Return DtRet
  End Function

  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialInsumoRemocao, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
    If Filtro Is Nothing Then Exit Sub

    If Filtro.CodMi.HasValue Then
      If Not bWhere Then
        sb.Append(" WHERE ") : bWhere = True
      Else
        sb.Append(" AND ")
      End If
      ' The exact value and both range bounds use different parameter names, so all of them can be
      ' combined; the range bounds are inclusive.
      sb.Append("	P.COD_MI = @CodMi ")
      oCmd.Parameters.AddWithValue("@CodMi", Filtro.CodMi.Value)
    End If
    If Filtro.CodMiI.HasValue Then
      If Not bWhere Then
        sb.Append(" WHERE ") : bWhere = True
      Else
        sb.Append(" AND ")
      End If
      sb.Append("	P.COD_MI >= @CodMiI ")
      oCmd.Parameters.AddWithValue("@CodMiI", Filtro.CodMiI.Value)
    End If
    If Filtro.CodMiF.HasValue Then
      If Not bWhere Then
        sb.Append(" WHERE ") : bWhere = True
      Else
        sb.Append(" AND ")
      End If
      sb.Append("	P.COD_MI <= @CodMiF ")
      oCmd.Parameters.AddWithValue("@CodMiF", Filtro.CodMiF.Value)
    End If
    If Filtro.Datahora.HasValue Then
      If Not bWhere Then
        sb.Append(" WHERE ") : bWhere = True
      Else
        sb.Append(" AND ")
      End If
      sb.Append("	P.DATAHORA = @Datahora ")
      oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
    End If
    If Filtro.DatahoraI.HasValue Then
      If Not bWhere Then
        sb.Append(" WHERE ") : bWhere = True
      Else
        sb.Append(" AND ")
      End If
      sb.Append("	P.DATAHORA >= @DatahoraI ")
      oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
    End If
    If Filtro.DatahoraF.HasValue Then
      If Not bWhere Then
        sb.Append(" WHERE ") : bWhere = True
      Else
        sb.Append(" AND ")
      End If
      sb.Append("	P.DATAHORA <= @DatahoraF ")
      oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
    End If
  End Sub

  ''' <summary>
  ''' Casts TSTAMP to INT so that CarregaDR can unbox it as Integer?. The table alias P is what
  ''' MontaFiltros refers to.
  ''' </summary>
  Protected Shared Function SqlSelect() As String
    Dim sbRet As New Text.StringBuilder
    sbRet.Append("SELECT	COD_MI ")
    sbRet.Append("	,DATAHORA ")
    sbRet.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
    sbRet.Append("FROM	MATERIAIS_INSUMOS_REMOCOES P ")
    Return sbRet.ToString
  End Function

  ''' <summary>
  ''' Turns a DBNull column into Nothing and writes the object's underscore fields directly.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOMaterialInsumoRemocao)
    If oDR.Item("COD_MI") IsNot DBNull.Value Then obj._CodMi = DirectCast(oDR.Item("COD_MI"), Integer?) Else obj._CodMi = Nothing
    If oDR.Item("DATAHORA") IsNot DBNull.Value Then obj._Datahora = DirectCast(oDR.Item("DATAHORA"), DateTime?) Else obj._Datahora = Nothing
    If oDR.Item("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = DirectCast(oDR.Item("TSTAMP"), Integer?) Else obj._Tstamp = Nothing
  End Sub

  ''' <summary>
  ''' Inserts one row with obj._CodMi. DATAHORA comes from the server's GETDATE() rather than from
  ''' obj, and obj is not updated with the stored DATAHORA or TSTAMP.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOMaterialInsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
    Dim sb As Text.StringBuilder

    Dim oAppException As ApplicationException = Nothing
    If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT

    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosRemocoesSingular"), eGenero.Masculino)
    ' Captured before IniciaTransacao, so it tells whether the caller already had a transaction
    ' open.
    Dim bTransacaoExterna As Boolean = Opcoes.bTExterna
    Try
      Opcoes.IniciaTransacao()

      Using oCmd As New SqlClient.SqlCommand

        sb = New Text.StringBuilder

        With sb
          .Append("INSERT INTO MATERIAIS_INSUMOS_REMOCOES( ")
          .Append("	COD_MI ")
          .Append("	,DATAHORA ")
          .Append(") VALUES ( ")
          .Append("	@COD_MI ")
          .Append("	,GETDATE() ")
          .Append(") ")
        End With

        ' When _CodMi is Nothing, .Value throws, and the Catch below wraps and rethrows that
        ' exception.
        oCmd.Parameters.AddWithValue("@COD_MI", obj._CodMi.Value)

        ' An insert that affects zero rows is turned into an exception and rolled back. Exit Try
        ' disposes the command and runs Finally, and the stored exception is then thrown after the
        ' Try block.
        If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
          oAppException = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
          If Not bTransacaoExterna Then Opcoes.RollbackTransacao(True)
          Exit Try
        End If

      End Using

      If Not bTransacaoExterna Then Opcoes.CommitTransacao(True)

    Catch ex As Exception
      ' This path rethrows at once; Finally still closes the connection.
      oAppException = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisInsumosRemocoesColCOD_MI")
      If Not bTransacaoExterna Then Opcoes.RollbackTransacao(True)
      Throw oAppException
    Finally
      Opcoes.FinalizaConnection(True)
    End Try

    If oAppException IsNot Nothing Then Throw oAppException

  End Sub

  ''' <summary>
  ''' Deletes the rows whose COD_MI equals obj._CodMi. The affected count is not checked, so a key
  ''' with no row completes without error.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOMaterialInsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
    Dim sb As Text.StringBuilder
    Dim oAppException As ApplicationException = Nothing
    If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT

    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosRemocoesSingular"), eGenero.Masculino)
    Dim bTransacaoExterna As Boolean = Opcoes.bTExterna
    Try
      Opcoes.IniciaTransacao()

      Using oCmd As New SqlClient.SqlCommand

        sb = New Text.StringBuilder

        With sb
          .Append("DELETE FROM MATERIAIS_INSUMOS_REMOCOES ")
          .Append("WHERE	COD_MI = @COD_MI ")
        End With

        oCmd.Parameters.AddWithValue("@COD_MI", obj._CodMi.Value)

        Opcoes.ExecutaNonQuery(oCmd, sb.ToString)

      End Using

      ' Commits only a transaction that this method started itself; an outer transaction is left
      ' for its owner to commit.
      If Not bTransacaoExterna Then Opcoes.CommitTransacao(True)

    Catch ex As Exception
      oAppException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
      If Not bTransacaoExterna Then Opcoes.RollbackTransacao(True)
    Finally
      Opcoes.FinalizaConnection(True)
    End Try
    If oAppException IsNot Nothing Then Throw oAppException
  End Sub

  ''' <summary>
  ''' Deletes every row that matches Filtro. A Nothing or empty filter produces no WHERE clause, so
  ''' all rows in the table are deleted.
  ''' </summary>
  Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialInsumoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
    Dim sb As Text.StringBuilder
    Dim oAppException As ApplicationException = Nothing
    If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT

    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosRemocoesSingular"), eGenero.Masculino)
    Dim bTransacaoExterna As Boolean = Opcoes.bTExterna
    Try
      Opcoes.IniciaTransacao()

      Using oCmd As New SqlClient.SqlCommand

        sb = New Text.StringBuilder
        ' The statement aliases the table as P because the conditions from MontaFiltros name P.
        sb.Append("DELETE P FROM MATERIAIS_INSUMOS_REMOCOES P ")

        ' The literal False is passed to the ByRef parameter as a temporary, so the first
        ' condition added always begins with WHERE.
        MontaFiltros(Filtro, sb, oCmd, False)

        Opcoes.ExecutaNonQuery(oCmd, sb.ToString)

      End Using

      If Not bTransacaoExterna Then Opcoes.CommitTransacao(True)

    Catch ex As Exception
      oAppException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
      ' Rolls back only a transaction this method started; with an external transaction the caller
      ' must roll back.
      If Not bTransacaoExterna Then Opcoes.RollbackTransacao(True)
    Finally
      Opcoes.FinalizaConnection(True)
    End Try
    If oAppException IsNot Nothing Then Throw oAppException
  End Sub

End Class
