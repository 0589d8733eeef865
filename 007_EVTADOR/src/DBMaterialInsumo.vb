' Reads and writes rows of the MATERIAIS_INSUMOS table, mapping them to and from BOMaterialInsumo
' objects. Each public method follows the same frame: take the given BOOpcoes or create one, call
' InicializaConnection, do the work inside a Try, turn any failure into an ApplicationException
' through one of the Opcoes ExceptionIn methods, call FinalizaConnection, and only then let the
' exception out. The read methods share SqlSelect for the column list and MontaFiltros for the
' optional WHERE clause, and CarregaDR copies a reader row into the object. Salva and Remove also
' run inside a transaction, which they commit or roll back only when Opcoes.bTExterna was False on
' entry.
Imports System.Text

Imports System.Data.SqlClient

Imports SyleNia
Imports TeldeRex


Public Class DBMaterialInsumo

  Friend BOMaterialInsumo As Object

  ''' <summary>
  ''' Looks up one row by COD_MI. It returns True and fills obj only when a row comes back; with no
  ''' row, obj is left as it was and the result is False. When Opcoes is omitted, a new one comes
  ''' from BOOpcoes.InicializaMAT.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOMaterialInsumo, ByVal CodMi As Int32, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
    Dim SQL As StringBuilder
    Dim oEX As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bRet As Boolean = False

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT()
    End If

    ' The connection is opened outside the Try, so a failure here leaves the method directly,
    ' without the ExceptionInConsulta conversion and without FinalizaConnection.
    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosSingular"), eGenero.Masculino)

    Try
      SQL = New StringBuilder
      SQL.Append(SqlSelect)
      SQL.Append("WHERE  COD_MI = @COD_MI ")

      Using oCmd As New SqlCommand
        oCmd.Parameters.AddWithValue("@COD_MI", CodMi)

        oDR = Opcoes.ExecutaDataReader(oCmd, SQL.ToString)
        ' Only the first row is copied into obj, even if the query returned more.
        If oDR.Read Then
          bRet = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
      End Using

    Catch ex As Exception
      ' The reader may still be open if the failure came during Read or CarregaDR, so it is closed
      ' here before the exception is converted.
      DBControl.FechaDataReader(oDR)
      oEX = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
    End Try

    ' This runs on both the success and the failure path, because the exception is held in oEX
    ' instead of being thrown from the Catch.
    Opcoes.FinalizaConnection(False)

    ' Retorna a exceção
    If oEX IsNot Nothing Then
      Throw oEX
    End If

    Return bRet

  End Function

  ''' <summary>
  ''' Finds a row by the pair COD_MT and COD_MT_INSUMO. Both arguments must have values, because
  ''' reading .Value on an empty one raises InvalidOperationException, which lands in the Catch and
  ''' is rethrown as a query error. As in Carrega, only the first matching row fills obj.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BOMaterialInsumo, ByVal CodMt As Integer?, ByVal CodMtInsumo As Integer?, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
    Dim SQL As StringBuilder
    Dim oEX As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bRet As Boolean = False

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT()
    End If

    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosSingular"), eGenero.Masculino)

    Try
      Using oCmd As SqlCommand = New SqlCommand
        SQL = New StringBuilder
        SQL.Append(SqlSelect)
        SQL.Append("WHERE  COD_MT = @COD_MT ")
        oCmd.Parameters.AddWithValue("@COD_MT", CodMt.Value)

        SQL.Append("AND  COD_MT_INSUMO = @COD_MT_INSUMO ")
        oCmd.Parameters.AddWithValue("@COD_MT_INSUMO", CodMtInsumo.Value)

        oDR = Opcoes.ExecutaDataReader(oCmd, SQL.ToString)
        If oDR.Read Then
          bRet = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
        ' Cleared after closing, so a failure after this point does not hand the closed reader to
        ' FechaDataReader.
        oDR = Nothing
      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(oDR)
      oEX = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
    End Try

    Opcoes.FinalizaConnection(False)

    ' Retorna a exceção
    If oEX IsNot Nothing Then
      Throw oEX
    End If

    Return bRet

  End Function

  ''' <summary>
  ''' Fills oList with one ListItem per row: the text is the two material-type names joined by " -
  ''' ", the value is COD_MI, and the items are sorted by that text. Rows whose COD_MI equals any
  ''' value in oExceptionList are left out. Both lists are typed Object and used through late
  ''' binding, so they only need an Items collection offering Count, Clear and Add.
  ''' </summary>
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterialInsumo, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0)
    Dim SQL As StringBuilder
    Dim oEX As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bWhere As Boolean = False

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT()
    End If

    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosSingular"), eGenero.Masculino)

    Try
      Using oCmd As New SqlCommand
        SQL = New StringBuilder
        SQL.Append("SELECT	")

        If MaxReg > 0 Then
          SQL.AppendFormat("TOP {0} ", MaxReg.ToString)
        End If
        ' In the second column, each subquery looks up MATERIAIS_TIPOS.NOME, one for COD_MT and
        ' one for COD_MT_INSUMO, and the two are joined with " - ".
        SQL.Append("COD_MI, (SELECT MT.NOME FROM MATERIAIS_TIPOS MT WHERE MT.COD_MT = P.COD_MT) + ' - ' + (SELECT MT.NOME FROM MATERIAIS_TIPOS MT WHERE MT.COD_MT = P.COD_MT_INSUMO) ")

        ' The alias P is needed because MontaFiltros writes every condition in the P.column form.
        SQL.Append("FROM	MATERIAIS_INSUMOS AS P ")
        ' bWhere is passed ByRef, so after this call it shows whether MontaFiltros has already
        ' opened a WHERE clause and the exclusion must join with AND.
        MontaFiltros(Filtro, SQL, oCmd, bWhere)

        If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
          If Not bWhere Then
            SQL.Append(" WHERE ")
            bWhere = True
          Else
            SQL.Append(" AND ")
          End If

          ' Each excluded value gets its own parameter. Three items produce "COD_MI NOT IN (
          ' @EXC0,@EXC1,@EXC2 )", with each li.Value bound in turn. A missing or empty exception
          ' list skips this whole clause.
          SQL.Append(" COD_MI NOT IN ( ")

          Dim sItens As New StringBuilder

          Dim li As ListItem
          Dim iExc As Integer = 0

          For Each li In oExceptionList.Items
            If sItens.Length > 0 Then
              sItens.Append(",")
            End If
            sItens.Append("@EXC" & iExc.ToString)
            oCmd.Parameters.AddWithValue("@EXC" & iExc.ToString, li.Value)
            iExc += 1
          Next li

          SQL.Append(sItens.ToString())

          SQL.Append(" ) ")
        End If

        ' ORDER BY 2 sorts by the computed name column, which has no alias that could be named
        ' here.
        SQL.Append("ORDER BY 2 ")

        oDR = Opcoes.ExecutaDataReader(oCmd, SQL.ToString)
        ' The list is cleared only after the query has run, so if ExecutaDataReader throws, the
        ' caller's list keeps its previous items.
        oList.Items.Clear()

        While (oDR.Read())
          ' oDR(1) is the display text and oDR(0) is COD_MI, in the text-then-value order that the
          ' ListItem constructor takes.
          oList.Items.Add(New ListItem(CStr(oDR(1)), CStr(oDR(0))))
        End While
        oDR.Close()
        oDR = Nothing
      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(oDR)
      oEX = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
    End Try

    Opcoes.FinalizaConnection(False)

    ' Retorna a exceção
    If oEX IsNot Nothing Then
      Throw oEX
    End If

  End Sub

  ''' <summary>
  ''' Returns each row matching Filtro as a new BOMaterialInsumo, in reader order, capped at MaxReg
  ''' when MaxReg is positive. With no matches the result is an empty array, not Nothing.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialInsumo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0) As BOMaterialInsumo()
    Dim SQL As StringBuilder
    Dim oEX As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim oArray As New ArrayList

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT()
    End If

    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosSingular"), eGenero.Masculino)

    Try
      Using oCmd As New SqlCommand
        SQL = New StringBuilder
        SQL.Append(SqlSelect)

        If MaxReg > 0 Then
          SQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
        End If

        MontaFiltros(Filtro, SQL, oCmd, bWhere)

        oDR = Opcoes.ExecutaDataReader(oCmd, SQL.ToString)

        While (oDR.Read())
          Dim BAux As BOMaterialInsumo = New BOMaterialInsumo
          CarregaDR(oDR, BAux)
          oArray.Add(BAux)
        End While
        oDR.Close()
        oDR = Nothing
      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(oDR)
      oEX = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
    End Try

    Opcoes.FinalizaConnection(False)

    ' Retorna a exceção
    If oEX IsNot Nothing Then
      Throw oEX
    End If

    ' ToArray with the element type builds a typed array, which is what lets CType cast it to
    ' BOMaterialInsumo().
    Return CType(oArray.ToArray(GetType(BOMaterialInsumo)), BOMaterialInsumo())

  End Function

  ''' <summary>
  ''' Builds the same query and TOP limit as CarregaArray, but returns the rows as a DataTable from
  ''' ExecutaDataAdapter instead of as objects.
  ''' </summary>
  Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialInsumo, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0) As DataTable
    Dim SQL As StringBuilder
    Dim oEX As ApplicationException = Nothing
    Dim bWhere As Boolean = False
    Dim PDT As New DataTable

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT()
    End If

    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosSingular"), eGenero.Masculino)

    Try
      Using oCmd As New SqlCommand
        SQL = New StringBuilder
        SQL.Append(SqlSelect)

        If MaxReg > 0 Then
          SQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
        End If

        MontaFiltros(Filtro, SQL, oCmd, bWhere)

        PDT = Opcoes.ExecutaDataAdapter(oCmd, SQL.ToString)
      End Using

    Catch ex As Exception
      ' No reader is opened in this method, so unlike the other reads there is nothing to close
      ' before converting the exception.
      oEX = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
    End Try

    Opcoes.FinalizaConnection(False)

    ' Retorna a exceção
    If oEX IsNot Nothing Then
      Throw oEX
    End If

    Return PDT

  End Function

  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialInsumo, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
    If Filtro IsNot Nothing Then
      If Filtro.CodMi.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_MI = @CodMi ")
        oCmd.Parameters.AddWithValue("@CodMi", Filtro.CodMi.Value)
      End If

      If Filtro.CodMiI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_MI >= @CodMiI ")
        oCmd.Parameters.AddWithValue("@CodMiI", Filtro.CodMiI.Value)
      End If

      If Filtro.CodMiF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_MI <= @CodMiF ")
        oCmd.Parameters.AddWithValue("@CodMiF", Filtro.CodMiF.Value)
      End If

      If Filtro.CodMt.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_MT = @CodMt ")
        oCmd.Parameters.AddWithValue("@CodMt", Filtro.CodMt.Value)
      End If

      If Filtro.CodMtI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_MT >= @CodMtI ")
        oCmd.Parameters.AddWithValue("@CodMtI", Filtro.CodMtI.Value)
      End If

      If Filtro.CodMtF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_MT <= @CodMtF ")
        oCmd.Parameters.AddWithValue("@CodMtF", Filtro.CodMtF.Value)
      End If

      If Filtro.CodMtInsumo.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_MT_INSUMO = @CodMtInsumo ")
        oCmd.Parameters.AddWithValue("@CodMtInsumo", Filtro.CodMtInsumo.Value)
      End If

      If Filtro.CodMtInsumoI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_MT_INSUMO >= @CodMtInsumoI ")
        oCmd.Parameters.AddWithValue("@CodMtInsumoI", Filtro.CodMtInsumoI.Value)
      End If

      If Filtro.CodMtInsumoF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_MT_INSUMO <= @CodMtInsumoF ")
        oCmd.Parameters.AddWithValue("@CodMtInsumoF", Filtro.CodMtInsumoF.Value)
      End If

      If Filtro.CodUm.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_UM = @CodUm ")
        oCmd.Parameters.AddWithValue("@CodUm", Filtro.CodUm.Value)
      End If

      If Filtro.CodUmI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_UM >= @CodUmI ")
        oCmd.Parameters.AddWithValue("@CodUmI", Filtro.CodUmI.Value)
      End If

      If Filtro.CodUmF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_UM <= @CodUmF ")
        oCmd.Parameters.AddWithValue("@CodUmF", Filtro.CodUmF.Value)
      End If

      If Filtro.Quantidade.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.QUANTIDADE = @Quantidade ")
        oCmd.Parameters.AddWithValue("@Quantidade", Filtro.Quantidade.Value)
      End If

      If Filtro.QuantidadeI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.QUANTIDADE >= @QuantidadeI ")
        oCmd.Parameters.AddWithValue("@QuantidadeI", Filtro.QuantidadeI.Value)
      End If

      If Filtro.QuantidadeF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.QUANTIDADE <= @QuantidadeF ")
        oCmd.Parameters.AddWithValue("@QuantidadeF", Filtro.QuantidadeF.Value)
      End If

      ' Keeps only rows whose stamp, cast to INT, is strictly greater than the given value.
      If Filtro.Timestamp.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
      End If

    End If

  End Sub

  ''' <summary>
  ''' Builds the shared column list and FROM clause and ends without a WHERE, so MontaFiltros or the
  ''' caller can append one. CarregaDR reads these columns by name, so dropping one here breaks
  ''' CarregaDR.
  ''' </summary>
  Protected Shared Function SqlSelect() As String
    Dim sb As New StringBuilder
    sb.Append("SELECT	COD_MI ")
    sb.Append("	,COD_MT ")
    sb.Append("	,COD_MT_INSUMO ")
    sb.Append("	,COD_UM ")
    sb.Append("	,QUANTIDADE ")
    ' TSTAMP is read as INT so it fits in _Tstamp. Salva casts the column to INT the same way for
    ' the comparison, and the Timestamp filter compares the same INT form.
    sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
    ' The alias P matches the P.column form that MontaFiltros uses.
    sb.Append("FROM	MATERIAIS_INSUMOS P ")
    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Copies the six columns of the current row into obj's fields, turning DBNull into Nothing so
  ''' the nullable fields become empty instead of failing conversion. The reader must already be on
  ''' a row and must contain every column that SqlSelect produces.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOMaterialInsumo)
    If oDR("COD_MI") IsNot DBNull.Value Then
      obj._CodMi = oDR("COD_MI")
    Else
      obj._CodMi = Nothing
    End If
    If oDR("COD_MT") IsNot DBNull.Value Then
      obj._CodMt = oDR("COD_MT")
    Else
      obj._CodMt = Nothing
    End If
    If oDR("COD_MT_INSUMO") IsNot DBNull.Value Then
      obj._CodMtInsumo = oDR("COD_MT_INSUMO")
    Else
      obj._CodMtInsumo = Nothing
    End If
    If oDR("COD_UM") IsNot DBNull.Value Then
      obj._CodUm = oDR("COD_UM")
    Else
      obj._CodUm = Nothing
    End If
    If oDR("QUANTIDADE") IsNot DBNull.Value Then
      obj._Quantidade = oDR("QUANTIDADE")
    Else
      obj._Quantidade = Nothing
    End If
    If oDR("TSTAMP") IsNot DBNull.Value Then
      obj._Tstamp = oDR("TSTAMP")
    Else
      obj._Tstamp = Nothing
    End If
  End Sub

  ''' <summary>
  ''' An empty _CodMi means INSERT and a set one means UPDATE. After an insert, obj carries the new
  ''' key, and _Tstamp the stored stamp.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOMaterialInsumo, Optional ByVal Opcoes As BOOpcoes = Nothing)
    Dim bInsert As Boolean
    Dim SQL As StringBuilder
    Dim oEX As ApplicationException = Nothing

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT()
    End If

    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosSingular"), eGenero.Masculino)

    ' This is read before IniciaTransacao. When it is True the caller owns the transaction, and
    ' this method neither commits nor rolls back.
    Dim bTExterna As Boolean = Opcoes.bTExterna
    Try
      Opcoes.IniciaTransacao()

      Using oCmd As New SqlCommand
        SQL = New StringBuilder
        With oCmd
          If Not obj._CodMi.HasValue Then

            bInsert = True

            SQL.Append("INSERT INTO MATERIAIS_INSUMOS( ")
            SQL.Append("	COD_MT ")
            SQL.Append("	,COD_MT_INSUMO ")
            SQL.Append("	,COD_UM ")
            SQL.Append("	,QUANTIDADE ")
            SQL.Append(") VALUES ( ")
            SQL.Append("	@COD_MT ")
            SQL.Append("	,@COD_MT_INSUMO ")
            SQL.Append("	,@COD_UM ")
            SQL.Append("	,@QUANTIDADE ")
            SQL.Append(") ")

          Else

            SQL.Append("UPDATE MATERIAIS_INSUMOS SET ")
            SQL.Append("	COD_MT = @COD_MT ")
            SQL.Append("	,COD_MT_INSUMO = @COD_MT_INSUMO ")
            SQL.Append("	,COD_UM = @COD_UM ")
            SQL.Append("	,QUANTIDADE = @QUANTIDADE ")
            SQL.Append("WHERE	COD_MI = @COD_MI ")
            .Parameters.AddWithValue("@COD_MI", obj._CodMi.Value)
            ' This makes the update optimistic: it matches only while the stored stamp still
            ' equals the one held in obj. For example, if obj was loaded with stamp 1500 and
            ' another save moved the row to 1502, no row matches and the zero-count branch below
            ' raises the error.
            SQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

          End If

          ' Null values need an explicit SqlDbType because AddWithValue cannot infer a type from
          ' DBNull. The codes go as Int and QUANTIDADE as Decimal.
          If obj._CodMt.HasValue Then
            .Parameters.AddWithValue("@COD_MT", obj._CodMt.Value)
          Else
            .Parameters.Add("@COD_MT", SqlDbType.Int)
            .Parameters("@COD_MT").Value = DBNull.Value
          End If
          If obj._CodMtInsumo.HasValue Then
            .Parameters.AddWithValue("@COD_MT_INSUMO", obj._CodMtInsumo.Value)
          Else
            .Parameters.Add("@COD_MT_INSUMO", SqlDbType.Int)
            .Parameters("@COD_MT_INSUMO").Value = DBNull.Value
          End If
          If obj._CodUm.HasValue Then
            .Parameters.AddWithValue("@COD_UM", obj._CodUm.Value)
          Else
            .Parameters.Add("@COD_UM", SqlDbType.Int)
            .Parameters("@COD_UM").Value = DBNull.Value
          End If
          If obj._Quantidade.HasValue Then
            .Parameters.AddWithValue("@QUANTIDADE", obj._Quantidade.Value)
          Else
            .Parameters.Add("@QUANTIDADE", SqlDbType.Decimal)
            .Parameters("@QUANTIDADE").Value = DBNull.Value
          End If

          ' A zero count covers an update whose key is gone or whose stamp no longer matches. The
          ' error is kept in oEX, and Exit Try skips the identity and stamp reads and goes
          ' straight to Finally, so the throw after End Try is what reports it.
          If Opcoes.ExecutaNonQuery(oCmd, SQL.ToString) = 0 Then
            oEX = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
            If Not bTExterna Then Opcoes.RollbackTransacao(True)
            Exit Try
          End If

        End With

        ' Captura o Id
        If bInsert Then
          ' Parameters are cleared because the command is reused. ExecuteScalar is called on oCmd
          ' itself, so it needs oCmd to still hold the connection the INSERT used.
          oCmd.Parameters.Clear()
          oCmd.CommandText = "SELECT @@IDENTITY"
          obj._CodMi = CInt(oCmd.ExecuteScalar())
        End If

        ' The stored TSTAMP is read back, so a later Salva on this instance sends the
        ' current value.
        oCmd.Parameters.Clear()
        oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM MATERIAIS_INSUMOS WHERE COD_MI = @COD_MI"
        oCmd.Parameters.AddWithValue("@COD_MI", obj._CodMi.Value)
        obj._Tstamp = CInt(oCmd.ExecuteScalar())
      End Using

      If Not bTExterna Then
        Opcoes.CommitTransacao(True)
      End If

    Catch ex As Exception
      ' The exception is thrown inside the Catch, but Finally still runs first, clearing a new key
      ' and finalizing the connection.
      oEX = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisInsumosColCODMT", "frmMateriaisInsumosColCODMTINSUMO")
      If Not bTExterna Then
        Opcoes.RollbackTransacao(True)
      End If
      Throw oEX

    Finally
      ' A failed insert drops any key it had already captured, so the object still looks unsaved
      ' and the next Salva issues an INSERT again.
      If bInsert AndAlso oEX IsNot Nothing Then obj._CodMi = Nothing
      Opcoes.FinalizaConnection(True)
    End Try

    ' Retorna qualquer exceção não esperada
    If oEX IsNot Nothing Then
      Throw oEX
    End If

  End Sub

  ''' <summary>
  ''' Deletes the row keyed by obj._CodMi after first saving a BOMaterialInsumoRemocao record for
  ''' the same key, with both steps using the same Opcoes between IniciaTransacao and the commit.
  ''' obj must have a key, because an empty _CodMi makes .Value throw, which is reported as a
  ''' removal error. obj itself is not changed.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOMaterialInsumo, Optional ByVal Opcoes As BOOpcoes = Nothing)
    Dim SQL As StringBuilder
    Dim oEX As ApplicationException = Nothing

    If Opcoes Is Nothing Then
      Opcoes = BOOpcoes.InicializaMAT()
    End If

    Opcoes.InicializaConnection(ML.Valor("TabMateriaisInsumosSingular"), eGenero.Masculino)

    Dim bTExterna As Boolean = Opcoes.bTExterna
    Try
      Opcoes.IniciaTransacao()

      ' Gera uma instância do BO de remoção e salva
      Dim BOX As BOMaterialInsumoRemocao = New BOMaterialInsumoRemocao
      BOX.CodMi = obj._CodMi.Value
      ' The removal record is written before the DELETE, so a failure in either step reaches the
      ' Catch and, when this method owns the transaction, the rollback.
      BOX.Salva(Opcoes)

      Using oCmd As New SqlCommand
        SQL = New StringBuilder
        SQL.Append("DELETE FROM MATERIAIS_INSUMOS ")
        SQL.Append("WHERE	COD_MI = @COD_MI ")
        oCmd.Parameters.AddWithValue("@COD_MI", obj._CodMi.Value)
        ' The affected-row count is ignored here, so removing a key that no longer exists is not
        ' reported as an error, unlike the zero-count check in Salva.
        Opcoes.ExecutaNonQuery(oCmd, SQL.ToString)
      End Using

      If Not bTExterna Then
        Opcoes.CommitTransacao(True)
      End If

    Catch ex As Exception
      oEX = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
      If Not bTExterna Then
        Opcoes.RollbackTransacao(True)
      End If
    Finally
      Opcoes.FinalizaConnection(True)
    End Try

    ' Retorna qualquer exceção não esperada
    If oEX IsNot Nothing Then
      Throw oEX
    End If

  End Sub

End Class
