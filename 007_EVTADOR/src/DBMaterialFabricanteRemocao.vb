' Provides data access for the MATERIAIS_FABRICANTES_REMOCOES table. It can read one row by code,
' read filtered rows as an array or a DataTable, insert a row, delete rows by code and delete rows
' matching a filter. SqlSelect supplies the shared column list, MontaFiltros builds the
' parameterized WHERE clause and CarregaDR copies a reader row into the object. Each public method
' falls back to BOOpcoes.InicializaMAT, opens the connection first and finalizes it before any
' captured error is thrown. Write methods commit or roll back only when the caller had not
' supplied its own transaction.
Imports System.Text
Imports System.Data.SqlClient
Imports SAPHPBO
Imports TeldeRex

Public Class DBMaterialFabricanteRemocao

  Friend BOMaterialFabricanteRemocao As Object

  ''' <summary>
  ''' Fills obj from the first row with this code and returns True, or returns False and leaves obj
  ''' untouched when no row matches. Errors are kept in Ex until FinalizaConnection has run.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOMaterialFabricanteRemocao, ByVal CodMaterialFabricante As Int32, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
    Dim strSQL As StringBuilder
    Dim Ex As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bExisteRegistro As Boolean = False

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT
    End If
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesRemocoesSingular"), eGenero.Masculino)

    Try
      strSQL = New StringBuilder
      strSQL.Append(SqlSelect())
      ' SqlSelect ends with the alias "P ", so this clause follows it with a space. The column
      ' needs no alias because only one table is queried.
      strSQL.Append("WHERE  COD_MATERIAL_FABRICANTE = @COD_MATERIAL_FABRICANTE ")

      Using oCmd As New SqlCommand
        oCmd.Parameters.AddWithValue("@COD_MATERIAL_FABRICANTE", CodMaterialFabricante)

        oDR = Opcoes.ExecutaDataReader(oCmd, strSQL.ToString)

        ' Only the first row is read. Any further rows with the same code are ignored.
        If oDR.Read Then
          bExisteRegistro = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
      End Using

    Catch exSQL As Exception
      ' A failure after the reader opened would otherwise leave it open on the connection.
      DBControl.FechaDataReader(oDR)
      Ex = Opcoes.ExceptionInConsulta(exSQL, eMetodoDaException.Consulta)
    End Try

    ' This runs on both the success and failure paths, because the Catch stores the error instead
    ' of rethrowing it.
    Opcoes.FinalizaConnection(False)

    If Not Ex Is Nothing Then
      Throw Ex
    End If

    Return bExisteRegistro
  End Function

  ''' <summary>
  ''' Returns every row matching Filtro, capped at MaxReg rows when MaxReg is positive. A MaxReg of
  ''' 0 or less means no cap. When nothing matches, the result is an empty array.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0) As BOMaterialFabricanteRemocao()
    Dim strSQL As StringBuilder
    Dim Ex As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim CRArray As New ArrayList

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT
    End If
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesRemocoesSingular"), eGenero.Masculino)

    Try
      Dim obj As BOMaterialFabricanteRemocao

      Using oCmd As New SqlCommand
        strSQL = New StringBuilder
        strSQL.Append(SqlSelect())
        If MaxReg > 0 Then
          ' SqlSelect contains "SELECT" only once, so MaxReg 50 turns the start into "SELECT TOP
          ' 50" followed by a tab and the first column.
          strSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
        End If
        ' bWhere starts False because SqlSelect emits no WHERE, so the first active filter opens
        ' the clause.
        MontaFiltros(Filtro, strSQL, oCmd, bWhere)

        oDR = Opcoes.ExecutaDataReader(oCmd, strSQL.ToString)

        Do While oDR.Read

          ' A fresh object is created for each row so that array elements do not share state.
          obj = New BOMaterialFabricanteRemocao()

          CarregaDR(oDR, obj)

          CRArray.Add(obj)
        Loop
        oDR.Close()
        oDR = Nothing
      End Using

    Catch exSQL As Exception
      DBControl.FechaDataReader(oDR)
      Ex = Opcoes.ExceptionInConsulta(exSQL, eMetodoDaException.Consulta)
    End Try

    Opcoes.FinalizaConnection(False)

    If Not Ex Is Nothing Then
      Throw Ex
    End If

    Return CRArray.ToArray(GetType(BOMaterialFabricanteRemocao))
  End Function

  ''' <summary>
  ''' Runs the same query as CarregaArray but returns the raw columns through ExecutaDataAdapter,
  ''' with TSTAMP already cast to an integer. No reader is involved, so there is nothing to close in
  ''' the Catch.
  ''' </summary>
  Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0) As DataTable
    Dim strSQL As StringBuilder
    Dim Ex As ApplicationException = Nothing
    Dim bWhere As Boolean = False
    Dim dt As New DataTable

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT
    End If
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesRemocoesSingular"), eGenero.Masculino)

    Try
      Using oCmd As New SqlCommand
        strSQL = New StringBuilder
        strSQL.Append(SqlSelect())
        If MaxReg > 0 Then
          strSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
        End If
        MontaFiltros(Filtro, strSQL, oCmd, bWhere)

        dt = Opcoes.ExecutaDataAdapter(oCmd, strSQL.ToString)
      End Using

    Catch exSQL As Exception
      Ex = Opcoes.ExceptionInConsulta(exSQL, eMetodoDaException.Consulta)
    End Try

    Opcoes.FinalizaConnection(False)

    If Not Ex Is Nothing Then
      Throw Ex
    End If

    Return dt
  End Function

  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialFabricanteRemocao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

    If Not Filtro Is Nothing Then
      'filtros de igualdade
      If Filtro.CodMaterialFabricante.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        ' Conditions refer to the alias P, so every statement passed in must alias the table as P.
        ' Each condition uses its own parameter name, so exact and range filters can be combined.
        sb.Append(vbTab & "P.COD_MATERIAL_FABRICANTE = @CodMaterialFabricante ")
        oCmd.Parameters.AddWithValue("@CodMaterialFabricante", Filtro.CodMaterialFabricante.Value)
      End If

      'filtros de desigualdade
      If Filtro.CodMaterialFabricanteI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab & "P.COD_MATERIAL_FABRICANTE >= @CodMaterialFabricanteI ")
        oCmd.Parameters.AddWithValue("@CodMaterialFabricanteI", Filtro.CodMaterialFabricanteI.Value)
      End If

      If Filtro.CodMaterialFabricanteF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab & "P.COD_MATERIAL_FABRICANTE <= @CodMaterialFabricanteF ")
        oCmd.Parameters.AddWithValue("@CodMaterialFabricanteF", Filtro.CodMaterialFabricanteF.Value)
      End If

      If Filtro.Datahora.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab & "P.DATAHORA = @Datahora ")
        oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
      End If

      If Filtro.DatahoraI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab & "P.DATAHORA >= @DatahoraI ")
        oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
      End If

      If Filtro.DatahoraF.HasValue Then
        If Not bWhere Then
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

  Protected Shared Function SqlSelect() As String
    Dim sb As New StringBuilder
    ' CarregaDR reads these columns by name, so renaming one here requires the same change there.
    sb.Append("SELECT" & vbTab & "COD_MATERIAL_FABRICANTE ")
    sb.Append(vbTab & ",DATAHORA ")
    'a coluna timestamp tem que estar sempre por último na clausula
    sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")

    ' The alias P is required by the conditions that MontaFiltros appends.
    sb.Append("FROM" & vbTab & "MATERIAIS_FABRICANTES_REMOCOES P ")

    Return sb.ToString
  End Function

  ''' <summary>
  ''' Copies each column into obj and stores Nothing for DBNull. Values are assigned from Object,
  ''' which depends on late-bound conversion to the field types.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOMaterialFabricanteRemocao)
    If oDR("COD_MATERIAL_FABRICANTE") IsNot DBNull.Value Then
      obj._CodMaterialFabricante = oDR("COD_MATERIAL_FABRICANTE")
    Else
      obj._CodMaterialFabricante = Nothing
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
  ''' Always inserts a new row and never updates an existing one. DATAHORA comes from the server's
  ''' GETDATE(), not from obj, and obj is not refreshed with the stored DATAHORA or TSTAMP.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOMaterialFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
    Dim strSQL As StringBuilder
    Dim Ex As ApplicationException = Nothing
    Dim bTransExterna As Boolean
    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT
    End If
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesRemocoesSingular"), eGenero.Masculino)
    ' This is read before IniciaTransacao, so it reflects the state the caller passed in. When it
    ' is True, commit and rollback are left to the caller.
    bTransExterna = Opcoes.bTExterna
    Try
      Opcoes.IniciaTransacao()
      Using oCmd As New SqlCommand

        strSQL = New StringBuilder
        With oCmd
          strSQL.Append("INSERT INTO MATERIAIS_FABRICANTES_REMOCOES( ")
          strSQL.Append(vbTab & "COD_MATERIAL_FABRICANTE ")
          strSQL.Append(vbTab & ",DATAHORA ")
          strSQL.Append(") VALUES ( ")
          strSQL.Append(vbTab & "@COD_MATERIAL_FABRICANTE ")
          strSQL.Append(vbTab & ",GETDATE() ")
          strSQL.Append(") ")
          ' If _CodMaterialFabricante has no value, .Value throws inside the Try and the error is
          ' reported through ExceptionInSalva.
          .Parameters.AddWithValue("@COD_MATERIAL_FABRICANTE", obj._CodMaterialFabricante.Value)

          ' Zero affected rows counts as a failure. Exit Try skips the commit, Finally still
          ' finalizes the connection and Ex is thrown afterwards.
          If Opcoes.ExecutaNonQuery(oCmd, strSQL.ToString) = 0 Then
            Ex = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
            If bTransExterna = False Then Opcoes.RollbackTransacao(True)
            Exit Try
          End If
        End With
      End Using
      If bTransExterna = False Then
        Opcoes.CommitTransacao(True)
      End If

    Catch exSQL As Exception
      Ex = Opcoes.ExceptionInSalva(exSQL, eMetodoDaException.Manutencao, "frmMateriaisFabricantesRemocoesColCOD_MATERIAL_FABRICANTE")
      If bTransExterna = False Then
        Opcoes.RollbackTransacao(True)
      End If
      ' Unlike the other methods, this Catch rethrows at once, but Finally still runs before the
      ' exception leaves the method.
      Throw Ex
    Finally
      Opcoes.FinalizaConnection(True)
    End Try

    If Not Ex Is Nothing Then
      Throw Ex
    End If
  End Sub

  ''' <summary>
  ''' Deletes every row with obj's code. Zero deleted rows is not treated as an error here, unlike
  ''' the zero-row check in Salva.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOMaterialFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
    Dim strSQL As StringBuilder
    Dim Ex As ApplicationException = Nothing
    Dim bTransExterna As Boolean

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT
    End If
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesRemocoesSingular"), eGenero.Masculino)
    bTransExterna = Opcoes.bTExterna
    Try
      Opcoes.IniciaTransacao()
      Using oCmd As New SqlCommand

        strSQL = New StringBuilder
        strSQL.Append("DELETE FROM MATERIAIS_FABRICANTES_REMOCOES ")
        strSQL.Append("WHERE" & vbTab & "COD_MATERIAL_FABRICANTE = @COD_MATERIAL_FABRICANTE ")
        oCmd.Parameters.AddWithValue("@COD_MATERIAL_FABRICANTE", obj._CodMaterialFabricante.Value)

        Opcoes.ExecutaNonQuery(oCmd, strSQL.ToString)
      End Using
      If bTransExterna = False Then
        Opcoes.CommitTransacao(True)
      End If
    Catch exSQL As Exception
      Ex = Opcoes.ExceptionInExclusao(exSQL, eMetodoDaException.Exclusao)
      If bTransExterna = False Then
        Opcoes.RollbackTransacao(True)
      End If
    Finally
      Opcoes.FinalizaConnection(True)
    End Try

    If Not Ex Is Nothing Then
      Throw Ex
    End If
  End Sub

  ''' <summary>
  ''' Deletes the rows matching Filtro inside the same transaction handling as Remove. A null or
  ''' empty filter produces no WHERE, so every row in the table is deleted.
  ''' </summary>
  Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialFabricanteRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
    Dim strSQL As StringBuilder
    Dim Ex As ApplicationException = Nothing
    Dim bTransExterna As Boolean

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT
    End If
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesRemocoesSingular"), eGenero.Masculino)
    bTransExterna = Opcoes.bTExterna
    Try
      Opcoes.IniciaTransacao()
      Using oCmd As New SqlCommand

        strSQL = New StringBuilder
        strSQL.Append("DELETE P FROM MATERIAIS_FABRICANTES_REMOCOES P ")
        ' False is passed for bWhere because the DELETE has no WHERE yet. The alias P in the
        ' DELETE lets MontaFiltros' P-qualified columns resolve.
        MontaFiltros(Filtro, strSQL, oCmd, False)

        Opcoes.ExecutaNonQuery(oCmd, strSQL.ToString)
      End Using
      If bTransExterna = False Then
        Opcoes.CommitTransacao(True)
      End If
    Catch exSQL As Exception
      Ex = Opcoes.ExceptionInExclusao(exSQL, eMetodoDaException.Exclusao)
      If bTransExterna = False Then
        Opcoes.RollbackTransacao(True)
      End If
    Finally
      Opcoes.FinalizaConnection(True)
    End Try

    If Not Ex Is Nothing Then
      Throw Ex
    End If
  End Sub

End Class
