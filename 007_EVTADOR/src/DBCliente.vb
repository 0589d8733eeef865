' Reads and writes rows of the CLIENTES table for BOCliente objects through SqlClient. Loaders
' start from the column list in SqlSelect or from their own select text, let MontaFiltros append
' parameterised conditions taken from a FiltroCliente, and then either map each row onto a
' BOCliente with CarregaDR or fill a DataTable. Salva and Remove write through a single command
' whose values come from ParametrosSqlCommand or from the COD_CL key. Each public method either
' runs on the connection of a transaction passed in by the caller, or borrows a connection from
' DBControl and releases it before returning or throwing. Failures reach the caller as
' ApplicationException wrapping the original error, with text built from Valor keys or fixed
' strings.
Imports System.Text
Imports SyleNia
Imports TeldeRex.ML
''' <summary>
''' Every method here is Shared. Every public method except CarregaTabelaPrecos takes Trans As
''' Object and uses it late-bound: it reads Trans.Connection and casts Trans to SqlTransaction. The
''' object passed must therefore be a SqlTransaction whose connection is open, or the call fails at
''' run time.
''' </summary>
Public Class DBCliente

  Friend BOCliente As Object

  ''' <summary>
  ''' Loads the single CLIENTES row whose COD_CL equals CodCl into the caller's obj through
  ''' CarregaDR and returns True. When no row matches, obj is left exactly as it was and the result
  ''' is False. With Trans the query runs on that transaction's connection, which stays open for the
  ''' caller. Without Trans a production connection is borrowed from DBControl and handed back
  ''' before the method returns or throws.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOCliente, CodCl As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing
    Dim oDR As SqlClient.SqlDataReader = Nothing
    Dim bRet As Boolean = False

    If Trans Is Nothing Then
      Try
        ' A connection failure is thrown at once, wrapped with the WErroDeConexaoBD message.
        ' Nothing has been acquired at this point, so nothing needs releasing.
        oCon = DBControl.GetDBConnection(eDatabases.Producao)
      Catch exc As Exception
        Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLIENTESSingular")), exc)
      End Try
    Else
      ' The connection is taken from the caller's transaction so that the read sees that
      ' transaction's uncommitted changes and runs inside it.
      oCon = CType(Trans.Connection, SqlClient.SqlConnection)
    End If
    Try
      sSQL = New StringBuilder()
      ' SqlSelect ends with the FROM clause and a trailing space, so the WHERE text can be
      ' appended directly. The table has no alias on this path, which is why the key column is
      ' written unqualified.
      sSQL.Append(SqlSelect())
      sSQL.Append("WHERE  COD_CL = @COD_CL ")
      Using oCmd As New SqlClient.SqlCommand(sSQL.ToString(), oCon)
        ' CodCl is sent as a parameter. AddWithValue infers an int parameter from the Integer
        ' argument.
        oCmd.Parameters.AddWithValue("@COD_CL", CodCl)
        ' A command run on a connection with a pending local transaction must have its Transaction
        ' property set, or SqlClient refuses to execute it.
        If Trans Is Nothing = False Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        oDR = oCmd.ExecuteReader()
        ' Only the first row is consumed. COD_CL is looked up as a key, so at most one match is
        ' expected, and any further rows would be ignored.
        If oDR.Read() Then
          bRet = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
      End Using
    Catch exc As Exception
      ' Failures while querying or mapping are stored in eX instead of being thrown here, so the
      ' connection release below still runs. oDR may still be Nothing if ExecuteReader itself
      ' failed, and it is passed to FechaDataReader as it stands.
      DBControl.FechaDataReader(oDR)
      eX = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabCLIENTESSingular")), exc)
    End Try

    ' The connection is released only when this method obtained it. A connection borrowed from the
    ' caller's transaction stays open for the caller.
    If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)

    ' The stored error is thrown only after the release, and the original exception is kept as its
    ' InnerException.
    If Not eX Is Nothing Then
      Throw eX
    End If
    Return bRet
  End Function


  ''' <summary>
  ''' Loads one client by its COD_CLIENTE text code rather than by COD_CL. The function has no As
  ''' clause, so it returns Object holding the Boolean found flag. When a Filtro is given, the row
  ''' must match the code and also every condition MontaFiltros builds from the filter. With no
  ''' match, obj keeps its previous contents.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BOCliente, CodCliente As String, Optional ByVal Trans As Object = Nothing, Optional ByVal Filtro As FiltroCliente = Nothing)
    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing
    Dim oDR As SqlClient.SqlDataReader = Nothing
    Dim bRet As Boolean = False

    If Trans Is Nothing Then
      Try
        oCon = DBControl.GetDBConnection(eDatabases.Producao)
      Catch exc As Exception
        Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLIENTESSingular")), exc)
      End Try
    Else
      oCon = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      ' The command is created before its text because MontaFiltros adds parameters to it while
      ' the text is being built. Connection and text are assigned only once the text is complete.
      Using oCmd As New SqlClient.SqlCommand()

        sSQL = New StringBuilder()
        sSQL.Append(SqlSelect())
        sSQL.Append("WHERE  COD_CLIENTE = @COD_CLIENTE ")
        ' This parameter is added before the Filtro branch and survives the rebuild below, because
        ' Clear empties only the StringBuilder and not oCmd.Parameters. The rebuilt condition
        ' reuses the same @COD_CLIENTE.
        oCmd.Parameters.AddWithValue("@COD_CLIENTE", CodCliente)

        If Not Filtro Is Nothing Then
          ' The unaliased text is thrown away because every condition MontaFiltros writes names
          ' its columns as P.column, and that needs the table aliased P.
          sSQL.Clear()
          sSQL.Append(SqlSelect())
          ' Replace changes every occurrence of CLIENTES in the text. In the SqlSelect list that
          ' word appears only in the FROM clause, since COD_CLIENTE lacks the final S, so only the
          ' table reference gains the alias. A new column whose name contained CLIENTES would be
          ' rewritten as well.
          sSQL.Replace("CLIENTES", "CLIENTES P ")

          ' bWhere starts False because the rebuilt text has no WHERE yet. The COD_CLIENTE
          ' condition is appended again after the filters.
          Dim bWhere As Boolean = False
          ' MontaFiltros sets bWhere to True through its ByRef parameter as soon as it writes the
          ' first condition.
          MontaFiltros(Filtro, sSQL, oCmd, bWhere)
          ' If the filter produced no condition, the code test opens the WHERE clause; otherwise
          ' it is joined with AND. For example, a filter with only Nome set yields WHERE ( P.NOME
          ' LIKE @Nome ) followed by AND P.COD_CLIENTE = @COD_CLIENTE.
          sSQL.Append(If(bWhere, " AND ", " WHERE "))
          ' If Filtro.CodCliente is also filled, MontaFiltros has already added a LIKE test on the
          ' separate @CodCliente parameter. Both tests must then hold for the row to load.
          sSQL.Append("P.COD_CLIENTE = @COD_CLIENTE ")
        End If

        oCmd.CommandText = sSQL.ToString()
        oCmd.Connection = oCon
        If Trans Is Nothing = False Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        oDR = oCmd.ExecuteReader()
        If oDR.Read() Then
          bRet = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
        ' After Close the reader variable is cleared, so the Catch below passes Nothing to
        ' FechaDataReader rather than a reader that is already closed.
        oDR = Nothing
      End Using
    Catch exc As Exception
      DBControl.FechaDataReader(oDR)
      eX = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabCLIENTESSingular")), exc)
    End Try

    If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)

    If Not eX Is Nothing Then
      Throw eX
    End If
    Return bRet
  End Function

  ''' <summary>
  ''' Reads every client, or only those passing Filtro, and returns them in a new Dictionary keyed
  ''' by CodCliente, which is the trimmed COD_CLIENTE set by CarregaDR. When no rows match, the
  ''' dictionary is empty, not Nothing. Each call builds a fresh dictionary; nothing is kept between
  ''' calls.
  ''' </summary>
  Public Shared Function CarregaAK1Cache(Optional ByVal Trans As Object = Nothing, Optional ByVal Filtro As FiltroCliente = Nothing) As Generic.Dictionary(Of String, BOCliente)
    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing
    Dim oDR As SqlClient.SqlDataReader = Nothing
    Dim objInst As BOCliente
    Dim cCache As New Generic.Dictionary(Of String, BOCliente)

    If Trans Is Nothing Then
      Try
        oCon = DBControl.GetDBConnection(eDatabases.Producao)
      Catch exc As Exception
        Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLIENTESSingular")), exc)
      End Try
    Else
      oCon = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      Using oCmd As New SqlClient.SqlCommand()

        sSQL = New StringBuilder()
        sSQL.Append(SqlSelect())

        If Not Filtro Is Nothing Then
          ' The alias P is added only when conditions that use P. will follow. With no filter, the
          ' plain SqlSelect text runs unaliased.
          sSQL.Replace("CLIENTES", "CLIENTES P ")

          ' The literal False is passed to a ByRef parameter, so VB hands MontaFiltros a
          ' temporary. The first condition therefore opens with WHERE, and the updated flag is
          ' dropped because nothing is appended after the filters.
          MontaFiltros(Filtro, sSQL, oCmd, False)
        End If

        oCmd.CommandText = sSQL.ToString()
        oCmd.Connection = oCon
        If Trans Is Nothing = False Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        oDR = oCmd.ExecuteReader()

        ' One BOCliente is created per row, so every entry in the dictionary is a separate
        ' instance filled by CarregaDR.
        While oDR.Read
          objInst = New BOCliente
          CarregaDR(oDR, objInst)
          ' Dictionary.Add throws ArgumentException on a repeated key. Two rows with the same
          ' trimmed code, or two rows whose COD_CLIENTE is NULL (both map to String.Empty), make
          ' the whole call fail with the WErroDuranteCargaDo error, and no dictionary is returned.
          cCache.Add(objInst.CodCliente, objInst)
        End While

        oDR.Close()
        oDR = Nothing
      End Using
    Catch exc As Exception
      DBControl.FechaDataReader(oDR)
      eX = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabCLIENTESSingular")), exc)
    End Try

    If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)

    If Not eX Is Nothing Then
      Throw eX
    End If
    Return cCache
  End Function

  ''' <summary>
  ''' Fills oList.Items with one SyleNia.ListItem per client, built from NOME and COD_CLIENTE and
  ''' sorted by NOME. Clients whose COD_CL equals the Value of any item in oExceptionList are left
  ''' out. oList and oExceptionList are late-bound: each needs an Items collection, and oList's must
  ''' support Clear and Add. An nMaxReg above zero limits the rows with TOP; zero or a negative
  ''' value means no limit.
  ''' </summary>
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroCliente, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing
    Dim oDR As SqlClient.SqlDataReader = Nothing
    Dim bWhere As Boolean = False

    If Trans Is Nothing Then
      Try
        oCon = DBControl.GetDBConnection(eDatabases.Producao)
      Catch exc As Exception
        Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLIENTESSingular")), exc)
      End Try
    Else
      oCon = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      Using oCmd As New SqlClient.SqlCommand()
        ' The command timeout is copied from the connection's ConnectionTimeout, in seconds, so
        ' the query may wait as long as a connection attempt would. A connection timeout of zero
        ' makes the command wait without limit.
        oCmd.CommandTimeout = oCon.ConnectionTimeout
        sSQL = New StringBuilder()
        ' The select is written by hand instead of using SqlSelect because only the two columns
        ' the list needs are read. A TOP clause, when present, sits between SELECT and the column
        ' list.
        sSQL.Append("SELECT" & vbTab)
        If nMaxReg > 0 Then
          ' nMaxReg is written into the text as a plain number. For example, 50 gives SELECT, a
          ' tab, TOP 50 COD_CLIENTE, NOME.
          sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
        End If
        sSQL.Append("COD_CLIENTE, NOME ")
        ' The alias P matches the prefix MontaFiltros puts on every condition. This FROM clause
        ' defines no TC alias, and the conditions written for the PF and PJ filter fields refer to
        ' TC, so those two fields cannot be used with this method.
        sSQL.Append("FROM" & vbTab & "CLIENTES AS P ")

        ' Filtro may be Nothing. MontaFiltros then appends nothing and bWhere stays False, so the
        ' exclusion below opens the WHERE clause itself.
        MontaFiltros(Filtro, sSQL, oCmd, bWhere)


        ' The exclusion is added only for a list with items, because NOT IN with an empty list is
        ' not valid SQL. It is joined with AND after any filter conditions, or opens WHERE when
        ' the filter wrote none.
        If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
          If Not bWhere Then
            sSQL.Append(" WHERE ")
            bWhere = True
          Else
            sSQL.Append(" AND ")
          End If
          ' The values bound here are compared against COD_CL, using each list item's Value
          ' exactly as it stands.
          sSQL.Append(" COD_CL NOT IN ( ")
          Dim _str As New StringBuilder()
          Dim li As SyleNia.ListItem
          Dim nExc As Integer = 0
          For Each li In oExceptionList.Items
            If _str.Length > 0 Then
              _str.Append(",")
            End If
            ' Each excluded value gets its own numbered parameter. For example, three items give
            ' NOT IN ( @Excecao0,@Excecao1,@Excecao2 ), with the three Values bound in list order.
            ' SQL Server accepts at most 2100 parameters per command, and that cap covers the
            ' exclusions and the filter parameters together.
            _str.Append("@Excecao" & nExc.ToString())
            oCmd.Parameters.AddWithValue("@Excecao" & nExc.ToString(), li.Value)
            nExc += 1
          Next
          sSQL.Append(_str.ToString)
          sSQL.Append(" ) ")
        End If

        ' ORDER BY 2 sorts on the second selected column, NOME. The column list must keep NOME in
        ' that position for the sort to stay on names.
        sSQL.Append("ORDER BY 2 ")

        oCmd.CommandText = sSQL.ToString()
        oCmd.Connection = oCon
        If Trans Is Nothing = False Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        oDR = oCmd.ExecuteReader()

        ' The list is cleared only after ExecuteReader succeeds, so a failed query leaves the
        ' previous items in place. A failure partway through reading leaves the items added up to
        ' that point.
        oList.Items.Clear()
        Do While oDR.Read()
          ' Column 1, NOME, becomes String.Empty when NULL. Column 0, COD_CLIENTE, is cast
          ' directly, so a NULL code makes CType throw, which ends the load with the
          ' WErroDuranteCargaListaM error.
          oList.Items.Add(New SyleNia.ListItem(If(oDR.IsDBNull(1), String.Empty, CType(oDR.Item(1), String)), CType(oDR.Item(0), String)))
        Loop
        oDR.Close()
        oDR = Nothing
      End Using

    Catch exc As Exception
      DBControl.FechaDataReader(oDR)
      ' This message uses the plural table label and a list-specific key, unlike the single-row
      ' loaders.
      eX = New ApplicationException(String.Format(Valor("WErroDuranteCargaListaM"), Valor("TabCLIENTESPlural")), exc)
    End Try

    If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)

    If Not eX Is Nothing Then
      Throw eX
    End If
  End Sub

  ''' <summary>
  ''' Appends one SQL condition to sb for each filled field of Filtro and binds its value on oCmd.
  ''' Conditions are joined with AND, and WHERE is written only once, as tracked by the ByRef
  ''' bWhere. Callers pass bWhere as True when their text already has a WHERE, and read it back when
  ''' they add conditions afterwards. Every condition names columns through the alias P, and the PF
  ''' and PJ conditions also use TC, so the caller's FROM clause must define those aliases. A
  ''' Nothing filter leaves sb, oCmd and bWhere unchanged.
  ''' </summary>
  Protected Overloads Shared Sub MontaFiltros(Filtro As FiltroCliente, ByRef sb As StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)
    If Not Filtro Is Nothing Then
      ' True only when none of the three birth-date part flags has a value. The exact DataNasc
      ' test further down depends on it. Because it checks HasValue rather than Value, a flag set
      ' to False still suppresses the exact test, while the part searches at the end need the flag
      ' to be True. So with DataNasc filled and, for example, PesquisaPeloDiaNascimento = False,
      ' no birth-date condition is written at all.
      Dim bSemDiaMesAno As Boolean = (Not Filtro.PesquisaPeloDiaNascimento.HasValue AndAlso Not Filtro.PesquisaPeloMesNascimento.HasValue AndAlso Not Filtro.PesquisaPeloAnoNascimento.HasValue)
      ' String fields are tested with LIKE against the value exactly as given, so the caller
      ' supplies any % or _ wildcards. A value without wildcard characters then matches only equal
      ' text. An empty string means the field is not filtered.
      If Filtro.Alergias <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.ALERGIAS LIKE @Alergias ")
        oCmd.Parameters.AddWithValue("@Alergias", Filtro.Alergias)
      End If
      If Filtro.Altura <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.ALTURA LIKE @Altura ")
        oCmd.Parameters.AddWithValue("@Altura", Filtro.Altura)
      End If
      If Filtro.Bandeiras <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.BANDEIRAS LIKE @Bandeiras ")
        oCmd.Parameters.AddWithValue("@Bandeiras", Filtro.Bandeiras)
      End If
      ' The BandeirasVigencia value is bound as its own type, and the comparison is left to SQL
      ' Server's LIKE conversion rules.
      If Filtro.BandeirasVigencia.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.BANDEIRAS_VIGENCIA LIKE @Bandeiras_Vigencia ")
        oCmd.Parameters.AddWithValue("@Bandeiras_Vigencia", Filtro.BandeirasVigencia.Value)
      End If
      If Filtro.DataInclusao_Band1.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        ' The equality test compares the full date and time value passed in, so a filter value
        ' carrying a time of day matches only rows stored at exactly that instant.
        sb.Append("	P.DATA_INCLUSAO_POS_1 = @DataInclusaoBand1 ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand1", Filtro.DataInclusao_Band1.Value)
      End If
      If Filtro.DataInclusao_Band1I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_1 >= @DataInclusaoBand1I ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand1I", Filtro.DataInclusao_Band1I.Value)
      End If
      If Filtro.DataInclusao_Band1F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_1 <= @DataInclusaoBand1F ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand1F", Filtro.DataInclusao_Band1F.Value)
      End If
      ' The same three tests repeat for positions 2 through 10 of the inclusion dates. Each
      ' position has its own pair of columns and its own parameter names, so filters on different
      ' positions combine freely.
      If Filtro.DataInclusao_Band2.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_2 = @DataInclusaoBand2 ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand2", Filtro.DataInclusao_Band2.Value)
      End If
      If Filtro.DataInclusao_Band2I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_2 >= @DataInclusaoBand2I ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand2I", Filtro.DataInclusao_Band2I.Value)
      End If
      If Filtro.DataInclusao_Band2F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_2 <= @DataInclusaoBand2F ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand2F", Filtro.DataInclusao_Band2F.Value)
      End If
      If Filtro.DataInclusao_Band3.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_3 = @DataInclusaoBand3 ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand3", Filtro.DataInclusao_Band3.Value)
      End If
      If Filtro.DataInclusao_Band3I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_3 >= @DataInclusaoBand3I ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand3I", Filtro.DataInclusao_Band3I.Value)
      End If
      If Filtro.DataInclusao_Band3F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_3 <= @DataInclusaoBand3F ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand3F", Filtro.DataInclusao_Band3F.Value)
      End If
      If Filtro.DataInclusao_Band4.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_4 = @DataInclusaoBand4 ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand4", Filtro.DataInclusao_Band4.Value)
      End If
      If Filtro.DataInclusao_Band4I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_4 >= @DataInclusaoBand4I ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand4I", Filtro.DataInclusao_Band4I.Value)
      End If
      If Filtro.DataInclusao_Band4F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_4 <= @DataInclusaoBand4F ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand4F", Filtro.DataInclusao_Band4F.Value)
      End If
      If Filtro.DataInclusao_Band5.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_5 = @DataInclusaoBand5 ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand5", Filtro.DataInclusao_Band5.Value)
      End If
      If Filtro.DataInclusao_Band5I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_5 >= @DataInclusaoBand5I ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand5I", Filtro.DataInclusao_Band5I.Value)
      End If
      If Filtro.DataInclusao_Band5F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_5 <= @DataInclusaoBand5F ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand5F", Filtro.DataInclusao_Band5F.Value)
      End If
      If Filtro.DataInclusao_Band6.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_6 = @DataInclusaoBand6 ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand6", Filtro.DataInclusao_Band6.Value)
      End If
      If Filtro.DataInclusao_Band6I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_6 >= @DataInclusaoBand6I ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand6I", Filtro.DataInclusao_Band6I.Value)
      End If
      If Filtro.DataInclusao_Band6F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_6 <= @DataInclusaoBand6F ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand6F", Filtro.DataInclusao_Band6F.Value)
      End If
      If Filtro.DataInclusao_Band7.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_7 = @DataInclusaoBand7 ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand7", Filtro.DataInclusao_Band7.Value)
      End If
      If Filtro.DataInclusao_Band7I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_7 >= @DataInclusaoBand7I ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand7I", Filtro.DataInclusao_Band7I.Value)
      End If
      If Filtro.DataInclusao_Band7F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_7 <= @DataInclusaoBand7F ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand7F", Filtro.DataInclusao_Band7F.Value)
      End If
      If Filtro.DataInclusao_Band8.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_8 = @DataInclusaoBand8 ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand8", Filtro.DataInclusao_Band8.Value)
      End If
      If Filtro.DataInclusao_Band8I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_8 >= @DataInclusaoBand8I ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand8I", Filtro.DataInclusao_Band8I.Value)
      End If
      If Filtro.DataInclusao_Band8F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_8 <= @DataInclusaoBand8F ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand8F", Filtro.DataInclusao_Band8F.Value)
      End If
      If Filtro.DataInclusao_Band9.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_9 = @DataInclusaoBand9 ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand9", Filtro.DataInclusao_Band9.Value)
      End If
      If Filtro.DataInclusao_Band9I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_9 >= @DataInclusaoBand9I ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand9I", Filtro.DataInclusao_Band9I.Value)
      End If
      If Filtro.DataInclusao_Band9F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_9 <= @DataInclusaoBand9F ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand9F", Filtro.DataInclusao_Band9F.Value)
      End If
      If Filtro.DataInclusao_Band10.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_10 = @DataInclusaoBand10 ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand10", Filtro.DataInclusao_Band10.Value)
      End If
      If Filtro.DataInclusao_Band10I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_10 >= @DataInclusaoBand10I ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand10I", Filtro.DataInclusao_Band10I.Value)
      End If
      If Filtro.DataInclusao_Band10F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO_POS_10 <= @DataInclusaoBand10F ")
        oCmd.Parameters.AddWithValue("@DataInclusaoBand10F", Filtro.DataInclusao_Band10F.Value)
      End If
      ' The exclusion dates of positions 1 to 10 follow the same equality, lower-bound and
      ' upper-bound pattern as the inclusion dates above.
      If Filtro.DataExclusao_Band1.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_1 = @DataExclusaoBand1 ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand1", Filtro.DataExclusao_Band1.Value)
      End If
      If Filtro.DataExclusao_Band1I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_1 >= @DataExclusaoBand1I ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand1I", Filtro.DataExclusao_Band1I.Value)
      End If
      If Filtro.DataExclusao_Band1F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_1 <= @DataExclusaoBand1F ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand1F", Filtro.DataExclusao_Band1F.Value)
      End If
      If Filtro.DataExclusao_Band2.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_2 = @DataExclusaoBand2 ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand2", Filtro.DataExclusao_Band2.Value)
      End If
      If Filtro.DataExclusao_Band2I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_2 >= @DataExclusaoBand2I ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand2I", Filtro.DataExclusao_Band2I.Value)
      End If
      If Filtro.DataExclusao_Band2F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_2 <= @DataExclusaoBand2F ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand2F", Filtro.DataExclusao_Band2F.Value)
      End If
      If Filtro.DataExclusao_Band3.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_3 = @DataExclusaoBand3 ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand3", Filtro.DataExclusao_Band3.Value)
      End If
      If Filtro.DataExclusao_Band3I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_3 >= @DataExclusaoBand3I ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand3I", Filtro.DataExclusao_Band3I.Value)
      End If
      If Filtro.DataExclusao_Band3F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_3 <= @DataExclusaoBand3F ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand3F", Filtro.DataExclusao_Band3F.Value)
      End If
      If Filtro.DataExclusao_Band4.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_4 = @DataExclusaoBand4 ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand4", Filtro.DataExclusao_Band4.Value)
      End If
      If Filtro.DataExclusao_Band4I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_4 >= @DataExclusaoBand4I ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand4I", Filtro.DataExclusao_Band4I.Value)
      End If
      If Filtro.DataExclusao_Band4F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_4 <= @DataExclusaoBand4F ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand4F", Filtro.DataExclusao_Band4F.Value)
      End If
      If Filtro.DataExclusao_Band5.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_5 = @DataExclusaoBand5 ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand5", Filtro.DataExclusao_Band5.Value)
      End If
      If Filtro.DataExclusao_Band5I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_5 >= @DataExclusaoBand5I ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand5I", Filtro.DataExclusao_Band5I.Value)
      End If
      If Filtro.DataExclusao_Band5F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_5 <= @DataExclusaoBand5F ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand5F", Filtro.DataExclusao_Band5F.Value)
      End If
      If Filtro.DataExclusao_Band6.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_6 = @DataExclusaoBand6 ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand6", Filtro.DataExclusao_Band6.Value)
      End If
      If Filtro.DataExclusao_Band6I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_6 >= @DataExclusaoBand6I ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand6I", Filtro.DataExclusao_Band6I.Value)
      End If
      If Filtro.DataExclusao_Band6F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_6 <= @DataExclusaoBand6F ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand6F", Filtro.DataExclusao_Band6F.Value)
      End If
      If Filtro.DataExclusao_Band7.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_7 = @DataExclusaoBand7 ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand7", Filtro.DataExclusao_Band7.Value)
      End If
      If Filtro.DataExclusao_Band7I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_7 >= @DataExclusaoBand7I ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand7I", Filtro.DataExclusao_Band7I.Value)
      End If
      If Filtro.DataExclusao_Band7F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_7 <= @DataExclusaoBand7F ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand7F", Filtro.DataExclusao_Band7F.Value)
      End If
      If Filtro.DataExclusao_Band8.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_8 = @DataExclusaoBand8 ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand8", Filtro.DataExclusao_Band8.Value)
      End If
      If Filtro.DataExclusao_Band8I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_8 >= @DataExclusaoBand8I ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand8I", Filtro.DataExclusao_Band8I.Value)
      End If
      If Filtro.DataExclusao_Band8F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_8 <= @DataExclusaoBand8F ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand8F", Filtro.DataExclusao_Band8F.Value)
      End If
      If Filtro.DataExclusao_Band9.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_9 = @DataExclusaoBand9 ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand9", Filtro.DataExclusao_Band9.Value)
      End If
      If Filtro.DataExclusao_Band9I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_9 >= @DataExclusaoBand9I ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand9I", Filtro.DataExclusao_Band9I.Value)
      End If
      If Filtro.DataExclusao_Band9F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_9 <= @DataExclusaoBand9F ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand9F", Filtro.DataExclusao_Band9F.Value)
      End If
      If Filtro.DataExclusao_Band10.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_10 = @DataExclusaoBand10 ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand10", Filtro.DataExclusao_Band10.Value)
      End If
      If Filtro.DataExclusao_Band10I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_10 >= @DataExclusaoBand10I ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand10I", Filtro.DataExclusao_Band10I.Value)
      End If
      If Filtro.DataExclusao_Band10F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO_POS_10 <= @DataExclusaoBand10F ")
        oCmd.Parameters.AddWithValue("@DataExclusaoBand10F", Filtro.DataExclusao_Band10F.Value)
      End If
      ' The CAMPO text columns are filtered with LIKE in the same way as the other string fields.
      ' CAMPO8 has no filter field here, although SqlSelect reads it.
      If Filtro.Campo1 <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CAMPO1 LIKE @Campo1 ")
        oCmd.Parameters.AddWithValue("@Campo1", Filtro.Campo1)
      End If
      If Filtro.Campo2 <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CAMPO2 LIKE @Campo2 ")
        oCmd.Parameters.AddWithValue("@Campo2", Filtro.Campo2)
      End If
      If Filtro.Campo9 <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.Campo9 LIKE @Campo9 ")
        oCmd.Parameters.AddWithValue("@Campo9", Filtro.Campo9)
      End If
      If Filtro.Campo10 <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CAMPO10 LIKE @Campo10 ")
        oCmd.Parameters.AddWithValue("@Campo10", Filtro.Campo10)
      End If
      If Filtro.Campo11 <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CAMPO11 LIKE @Campo11 ")
        oCmd.Parameters.AddWithValue("@Campo11", Filtro.Campo11)
      End If
      If Filtro.Campo12 <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CAMPO12 LIKE @Campo12 ")
        oCmd.Parameters.AddWithValue("@Campo12", Filtro.Campo12)
      End If
      ' CAMPO3 is an integer column (CarregaDR reads it as Integer), so its equality and range
      ' tests compare numbers, not text.
      If Filtro.Campo3.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CAMPO3 = @Campo3 ")
        oCmd.Parameters.AddWithValue("@Campo3", Filtro.Campo3.Value)
      End If
      If Filtro.Campo3I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CAMPO3 >= @Campo3I ")
        oCmd.Parameters.AddWithValue("@Campo3I", Filtro.Campo3I.Value)
      End If
      If Filtro.Campo3F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CAMPO3 <= @Campo3F ")
        oCmd.Parameters.AddWithValue("@Campo3F", Filtro.Campo3F.Value)
      End If
      ' CAMPO4 through CAMPO7 are read as dates by CarregaDR, so these bounds compare date and
      ' time values inclusively.
      If Filtro.Campo4.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CAMPO4 = @Campo4 ")
        oCmd.Parameters.AddWithValue("@Campo4", Filtro.Campo4.Value)
      End If
      If Filtro.Campo4I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CAMPO4 >= @Campo4I ")
        oCmd.Parameters.AddWithValue("@Campo4I", Filtro.Campo4I.Value)
      End If
      If Filtro.Campo4F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CAMPO4 <= @Campo4F ")
        oCmd.Parameters.AddWithValue("@Campo4F", Filtro.Campo4F.Value)
      End If
      If Filtro.Campo5.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.Campo5 = @Campo5 ")
        oCmd.Parameters.AddWithValue("@Campo5", Filtro.Campo5.Value)
      End If
      If Filtro.Campo5I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.Campo5 >= @Campo5I ")
        oCmd.Parameters.AddWithValue("@Campo5I", Filtro.Campo5I.Value)
      End If
      If Filtro.Campo5F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.Campo5 <= @Campo5F ")
        oCmd.Parameters.AddWithValue("@Campo5F", Filtro.Campo5F.Value)
      End If
      If Filtro.Campo6.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.Campo6 = @Campo6 ")
        oCmd.Parameters.AddWithValue("@Campo6", Filtro.Campo6.Value)
      End If
      If Filtro.Campo6I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.Campo6 >= @Campo6I ")
        oCmd.Parameters.AddWithValue("@Campo6I", Filtro.Campo6I.Value)
      End If
      If Filtro.Campo6F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.Campo6 <= @Campo6F ")
        oCmd.Parameters.AddWithValue("@Campo6F", Filtro.Campo6F.Value)
      End If
      If Filtro.Campo7.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.Campo7 = @Campo7 ")
        oCmd.Parameters.AddWithValue("@Campo7", Filtro.Campo7.Value)
      End If
      If Filtro.Campo7I.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.Campo7 >= @Campo7I ")
        oCmd.Parameters.AddWithValue("@Campo7I", Filtro.Campo7I.Value)
      End If
      If Filtro.Campo7F.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.Campo7 <= @Campo7F ")
        oCmd.Parameters.AddWithValue("@Campo7F", Filtro.Campo7F.Value)
      End If
      If Filtro.CirurgiasRealizadas <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CIRURGIAS_REALIZADAS LIKE @CirurgiasRealizadas ")
        oCmd.Parameters.AddWithValue("@CirurgiasRealizadas", Filtro.CirurgiasRealizadas)
      End If
      ' COD_CL is the key assigned by the database on insert, and its range bounds allow selecting
      ' a block of keys.
      If Filtro.CodCl.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_CL = @CodCl ")
        oCmd.Parameters.AddWithValue("@CodCl", Filtro.CodCl.Value)
      End If
      If Filtro.CodClI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_CL >= @CodClI ")
        oCmd.Parameters.AddWithValue("@CodClI", Filtro.CodClI.Value)
      End If
      If Filtro.CodClF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_CL <= @CodClF ")
        oCmd.Parameters.AddWithValue("@CodClF", Filtro.CodClF.Value)
      End If
      ' This LIKE test uses @CodCliente, a different name from the @COD_CLIENTE that CarregaAK1
      ' binds itself, so both parameters can sit on the same command without clashing.
      If Filtro.CodCliente <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_CLIENTE LIKE @CodCliente ")
        oCmd.Parameters.AddWithValue("@CodCliente", Filtro.CodCliente)
      End If
      If Filtro.CodTipoCl.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_TIPO_CL = @CodTipoCl ")
        oCmd.Parameters.AddWithValue("@CodTipoCl", Filtro.CodTipoCl.Value)
      End If
      If Filtro.CodTipoClI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_TIPO_CL >= @CodTipoClI ")
        oCmd.Parameters.AddWithValue("@CodTipoClI", Filtro.CodTipoClI.Value)
      End If
      If Filtro.CodTipoClF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_TIPO_CL <= @CodTipoClF ")
        oCmd.Parameters.AddWithValue("@CodTipoClF", Filtro.CodTipoClF.Value)
      End If
      If Filtro.CpfCnpj <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.CPF_CNPJ LIKE @CpfCnpj ")
        oCmd.Parameters.AddWithValue("@CpfCnpj", Filtro.CpfCnpj)
      End If
      If Filtro.DataAtualizacao.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_ATUALIZACAO = @DataAtualizacao ")
        oCmd.Parameters.AddWithValue("@DataAtualizacao", Filtro.DataAtualizacao.Value)
      End If
      If Filtro.DataAtualizacaoI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_ATUALIZACAO >= @DataAtualizacaoI ")
        oCmd.Parameters.AddWithValue("@DataAtualizacaoI", Filtro.DataAtualizacaoI.Value)
      End If
      If Filtro.DataAtualizacaoF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_ATUALIZACAO <= @DataAtualizacaoF ")
        oCmd.Parameters.AddWithValue("@DataAtualizacaoF", Filtro.DataAtualizacaoF.Value)
      End If
      If Filtro.DataExclusao.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO = @DataExclusao ")
        oCmd.Parameters.AddWithValue("@DataExclusao", Filtro.DataExclusao.Value)
      End If
      If Filtro.DataExclusaoI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO >= @DataExclusaoI ")
        oCmd.Parameters.AddWithValue("@DataExclusaoI", Filtro.DataExclusaoI.Value)
      End If
      If Filtro.DataExclusaoF.HasValue Then 'menor que
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO <= @DataExclusaoF ")
        oCmd.Parameters.AddWithValue("@DataExclusaoF", Filtro.DataExclusaoF.Value)
      End If
      ' FF is the strict form of F. For the same value v, the F test keeps rows whose
      ' DATA_EXCLUSAO equals v, while the FF test drops them.
      If Filtro.DataExclusaoFF.HasValue Then
        If Not bWhere Then 'era utilizado para pesquisar todas menores que
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_EXCLUSAO < @DataExclusaoFF  ")
        oCmd.Parameters.AddWithValue("@DataExclusaoFF", Filtro.DataExclusaoFF.Value)
      End If
      ' Keeps rows whose DATA_EXCLUSAO is NULL or not earlier than the given value. The
      ' parentheses stop the OR from escaping the AND chain, which would otherwise let every NULL
      ' row through whatever the other conditions say.
      If Filtro.DataExclusaoFX.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	( P.DATA_EXCLUSAO IS NULL OR P.DATA_EXCLUSAO >= @DataExclusaoFX ) ")
        oCmd.Parameters.AddWithValue("@DataExclusaoFX", Filtro.DataExclusaoFX.Value)
      End If
      If Filtro.DataInclusao.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO = @DataInclusao ")
        oCmd.Parameters.AddWithValue("@DataInclusao", Filtro.DataInclusao.Value)
      End If
      If Filtro.DataInclusaoI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO >= @DataInclusaoI ")
        oCmd.Parameters.AddWithValue("@DataInclusaoI", Filtro.DataInclusaoI.Value)
      End If
      If Filtro.DataInclusaoF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO <= @DataInclusaoF ")
        oCmd.Parameters.AddWithValue("@DataInclusaoF", Filtro.DataInclusaoF.Value)
      End If
      ' Strict counterpart of DataInclusaoF: rows whose inclusion date equals the value are
      ' excluded.
      If Filtro.DataInclusaoFF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_INCLUSAO < @DataInclusaoFF ")
        oCmd.Parameters.AddWithValue("@DataInclusaoFF", Filtro.DataInclusaoFF.Value)
      End If
      ' An exact birth-date test is written only when no day, month or year flag is present.
      ' Otherwise the part-based tests at the end of this method decide instead.
      If Filtro.DataNasc.HasValue AndAlso bSemDiaMesAno Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_NASC = @DataNasc ")
        oCmd.Parameters.AddWithValue("@DataNasc", Filtro.DataNasc.Value)
      End If
      If Filtro.DataNascI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_NASC >= @DataNascI ")
        oCmd.Parameters.AddWithValue("@DataNascI", Filtro.DataNascI.Value)
      End If
      If Filtro.DataNascF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DATA_NASC <= @DataNascF ")
        oCmd.Parameters.AddWithValue("@DataNascF", Filtro.DataNascF.Value)
      End If
      If Filtro.Doencas <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.DOENCAS LIKE @Doencas ")
        oCmd.Parameters.AddWithValue("@Doencas", Filtro.Doencas)
      End If
      If Filtro.EstCivil <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.EST_CIVIL LIKE @EstCivil ")
        oCmd.Parameters.AddWithValue("@EstCivil", Filtro.EstCivil)
      End If
      If Filtro.FiliacaoMae <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.FILIACAO_MAE LIKE @FiliacaoMae ")
        oCmd.Parameters.AddWithValue("@FiliacaoMae", Filtro.FiliacaoMae)
      End If
      If Filtro.FiliacaoPai <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.FILIACAO_PAI LIKE @FiliacaoPai ")
        oCmd.Parameters.AddWithValue("@FiliacaoPai", Filtro.FiliacaoPai)
      End If
      If Filtro.HospitaisAtendimento <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.HOSPITAIS_ATENDIMENTO LIKE @HospitaisAtendimento ")
        oCmd.Parameters.AddWithValue("@HospitaisAtendimento", Filtro.HospitaisAtendimento)
      End If
      If Filtro.Hospitalizacao <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.HOSPITALIZACAO LIKE @Hospitalizacao ")
        oCmd.Parameters.AddWithValue("@Hospitalizacao", Filtro.Hospitalizacao)
      End If
      If Filtro.MedicamentosUso <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.MEDICAMENTOS_USO LIKE @MedicamentosUso ")
        oCmd.Parameters.AddWithValue("@MedicamentosUso", Filtro.MedicamentosUso)
      End If
      If Filtro.MedicosAtendimento <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.MEDICOS_ATENDIMENTO LIKE @MedicosAtendimento ")
        oCmd.Parameters.AddWithValue("@MedicosAtendimento", Filtro.MedicosAtendimento)
      End If
      ' A name made only of % characters is skipped, because it would match every non-NULL name
      ' anyway. For example, %% becomes empty after Replace and adds no condition, while %ANA% is
      ' kept.
      If Filtro.Nome <> String.Empty AndAlso Filtro.Nome.Replace("%", "").Length > 0 Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        ' The opening parenthesis groups the NOME test with the optional NOME_ALT alternative, so
        ' the OR applies only between the two names and not to the rest of the AND chain.
        sb.Append("( P.NOME LIKE @Nome ")
        oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
        ' NomeAlt is considered only inside this block. Setting NomeAlt with an empty Nome
        ' therefore adds no condition.
        If Not String.IsNullOrEmpty(Filtro.NomeAlt) Then
          sb.Append(" OR ")
          sb.Append("	P.NOME_ALT LIKE @NomeAlt ")
          oCmd.Parameters.AddWithValue("@NomeAlt", Filtro.NomeAlt)
        End If
        ' AppendLine closes the group and adds a line break. SQL treats that as whitespace, so a
        ' following AND still parses.
        sb.AppendLine("	)")
      End If
      If Filtro.NroVidas.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.NRO_VIDAS = @NroVidas ")
        oCmd.Parameters.AddWithValue("@NroVidas", Filtro.NroVidas.Value)
      End If
      If Filtro.NroVidasI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.NRO_VIDAS >= @NroVidasI ")
        oCmd.Parameters.AddWithValue("@NroVidasI", Filtro.NroVidasI.Value)
      End If
      If Filtro.NroVidasF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.NRO_VIDAS <= @NroVidasF ")
        oCmd.Parameters.AddWithValue("@NroVidasF", Filtro.NroVidasF.Value)
      End If
      If Filtro.Peso <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.PESO LIKE @Peso ")
        oCmd.Parameters.AddWithValue("@Peso", Filtro.Peso)
      End If
      If Filtro.Profissao <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.PROFISSAO LIKE @Profissao ")
        oCmd.Parameters.AddWithValue("@Profissao", Filtro.Profissao)
      End If
      If Filtro.Religiao <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.RELIGIAO LIKE @Religiao ")
        oCmd.Parameters.AddWithValue("@Religiao", Filtro.Religiao)
      End If
      If Filtro.Sexo <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.SEXO LIKE @Sexo ")
        oCmd.Parameters.AddWithValue("@Sexo", Filtro.Sexo)
      End If

      ' Ativos writes a condition built from GETDATE(), the database server's clock at query time.
      ' Its form depends on two parameters read through BOParametro. True asks for active rows and
      ' False for inactive ones.
      If Filtro.Ativos.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        ' CacheValorBit returns a nullable flag, and GetValueOrDefault(False) treats a missing
        ' setting as switched off. bCamp5 decides whether CAMPO5 takes part in the test alongside
        ' DATA_EXCLUSAO.
        Dim bCamp5 As Boolean = BOParametro.CacheValorBit(eParametros.ClienteCadastroAtivoParaTransporte, Nothing).GetValueOrDefault(False)
        ' When the per-position BANDEIRAS mode is off, only the row-level dates count.
        If BOParametro.CacheValorBit(eParametros.ClienteComAtividadePorBandeira, Nothing).GetValueOrDefault(False) = False Then
          If bCamp5 = False Then
            ' Active means not excluded yet: either there is no exclusion date, or it lies after
            ' now.
            If Filtro.Ativos.Value Then
              sb.Append("	(P.DATA_EXCLUSAO IS NULL OR P.DATA_EXCLUSAO > GETDATE()) ")
            Else
              ' Inactive needs an exclusion date strictly before now.
              sb.Append("	(P.DATA_EXCLUSAO IS NOT NULL AND P.DATA_EXCLUSAO < GETDATE()) ")
            End If
          Else
            ' With CAMPO5 in use, a row is active when either date is still open (NULL or in the
            ' future). The inactive test in the Else branch is its exact complement: both dates
            ' must be filled and no later than now.
            If Filtro.Ativos.Value Then
              sb.Append(" (	(P.DATA_EXCLUSAO IS NULL OR P.DATA_EXCLUSAO > GETDATE()) OR (P.CAMPO5 IS NULL OR P.CAMPO5 > GETDATE()) ) ")
            Else
              sb.Append("	(   (P.DATA_EXCLUSAO IS NOT NULL AND P.DATA_EXCLUSAO <= GETDATE()) AND (P.CAMPO5 IS NOT NULL AND P.CAMPO5 <= GETDATE()) ) ")
            End If
          End If
        Else
          ' In the per-position mode, rows with BANDEIRAS_VIGENCIA NULL use the row-level dates,
          ' and rows with BANDEIRAS_VIGENCIA = 1 use the dates of each position flagged in
          ' BANDEIRAS. A row whose BANDEIRAS_VIGENCIA is 0 satisfies neither alternative and is
          ' left out of both the active and inactive results.
          If Filtro.Ativos.Value Then
            If bCamp5 = False Then 'Em vez de modificar d insert os updates e os selects, em bando de classes extremamente importantes
              'se camp5 false e cliente por bandeira = true
              sb.Append("  ( P.BANDEIRAS_VIGENCIA IS NULL AND  (P.DATA_EXCLUSAO IS NULL OR P.DATA_EXCLUSAO > GETDATE()) ")
            Else 'modifica aqui e deixe as outras classes usando a proc
              'else se campo5 = true e cliente por bandeira = true
              sb.Append(" (( P.BANDEIRAS_VIGENCIA IS NULL AND ((P.DATA_EXCLUSAO IS NULL OR P.DATA_EXCLUSAO > GETDATE()) ")
              sb.Append("OR (P.CAMPO5 IS NULL OR P.CAMPO5 > GETDATE()))) ")
            End If
            ' The outer parenthesis opened just above wraps both alternatives, so this OR stays
            ' inside the single condition MontaFiltros adds.
            sb.Append(" OR ( P.BANDEIRAS_VIGENCIA = 1 AND ( ") 'essa parte eh igual nos dois ifs
            ' Ten positions are checked, one per character of BANDEIRAS. A row is active if any
            ' flagged position is active.
            For nPos As Integer = 1 To 10
              If nPos <> 1 Then sb.Append(" OR ")
              ' SUBSTRING picks character nPos of BANDEIRAS, and only a '1' there lets that
              ' position's dates count. For example, with '1' only in character 3 of BANDEIRAS,
              ' only DATA_INCLUSAO_POS_3 and DATA_EXCLUSAO_POS_3 decide the result.
              sb.AppendFormat(" ( SUBSTRING (P.BANDEIRAS, {0}, 1) = '1' AND ( ", nPos)
              ' A flagged position counts as active when both of its dates are NULL, or when its
              ' inclusion date has passed and its exclusion date is still ahead. A position with
              ' an inclusion date but no exclusion date fails both tests, because a comparison
              ' with NULL is not true.
              sb.AppendFormat(" ( P.DATA_INCLUSAO_POS_{0} IS NULL AND P.DATA_EXCLUSAO_POS_{0} IS NULL) OR ( ", nPos)
              sb.AppendFormat("   P.DATA_INCLUSAO_POS_{0} <= GETDATE() AND P.DATA_EXCLUSAO_POS_{0} > GETDATE()))) ", nPos)
            Next
            ' The three parentheses close the OR group of positions, the BANDEIRAS_VIGENCIA = 1
            ' group and the outer group opened before the NULL-vigência test.
            sb.Append(" ))) ")
          Else
            ' The inactive row-level test mirrors the active branch above: strict < GETDATE()
            ' without CAMPO5, and both dates filled and no later than now with CAMPO5.
            If bCamp5 = False Then
              sb.Append(" ( P.BANDEIRAS_VIGENCIA IS NULL AND (P.DATA_EXCLUSAO IS NOT NULL AND P.DATA_EXCLUSAO <  GETDATE()) ")
            Else
              sb.Append("	( P.BANDEIRAS_VIGENCIA IS NULL AND (P.DATA_EXCLUSAO IS NOT NULL AND P.DATA_EXCLUSAO <= GETDATE()) AND (P.CAMPO5 IS NOT NULL AND P.CAMPO5 <= GETDATE()) ")
            End If
            sb.Append(" OR ( P.BANDEIRAS_VIGENCIA = 1 AND ( ")
            For nPos As Integer = 1 To 10
              If nPos <> 1 Then sb.Append(" OR ")
              sb.AppendFormat(" ( SUBSTRING (P.BANDEIRAS, {0}, 1) = '1' AND ( ", nPos)
              ' A flagged position counts as inactive when its inclusion date is still in the
              ' future or its exclusion date has already passed. The row qualifies if any flagged
              ' position does, and positions with NULL dates never qualify, because the
              ' comparisons are not true.
              sb.AppendFormat(" ( P.DATA_INCLUSAO_POS_{0} > GETDATE() OR P.DATA_EXCLUSAO_POS_{0} < GETDATE()))) ", nPos)
            Next
            sb.Append(" ))) ")
          End If
        End If

      End If
      If Filtro.CodSingular.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_SINGULAR = @CodSingular ")
        oCmd.Parameters.AddWithValue("@CodSingular", Filtro.CodSingular.Value)
      End If
      If Filtro.CodSingularI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_SINGULAR >= @CodSingularI ")
        oCmd.Parameters.AddWithValue("@CodSingularI", Filtro.CodSingularI.Value)
      End If
      If Filtro.CodSingularF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_SINGULAR <= @CodSingularF ")
        oCmd.Parameters.AddWithValue("@CodSingularF", Filtro.CodSingularF.Value)
      End If
      ' PF is tested on the joined TIPOS_CLIENTES row under alias TC, together with
      ' DIREITO_ESCRITA = 0. The caller's FROM clause must join that table as TC, as Conta and
      ' CarregaDTImportador do.
      If Filtro.PF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	( TC.DIREITO_ESCRITA = 0 AND TC.PF = @PF ) ")
        oCmd.Parameters.AddWithValue("@PF", Filtro.PF.Value)
      End If
      ' PJ is likewise read from alias TC, with no extra DIREITO_ESCRITA test.
      If Filtro.PJ.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	TC.PJ = @PJ ")
        oCmd.Parameters.AddWithValue("@PJ", Filtro.PJ.Value)
      End If
      ' sListaCodSingular is a comma-separated list turned into an IN test with one parameter per
      ' entry.
      If Not String.IsNullOrEmpty(Filtro.sListaCodSingular) Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        Dim sbListaCod As New StringBuilder()
        Dim nCod As Integer = 0
        ' Each piece is trimmed and bound as a string, and SQL Server converts it when comparing
        ' with COD_SINGULAR. For example, '3, 7' gives P.COD_SINGULAR IN
        ' (@ListaCodSingular0,@ListaCodSingular1) bound to '3' and '7'. A trailing comma adds one
        ' more parameter bound to an empty string.
        For Each sCod As String In Filtro.sListaCodSingular.Split(","c)
          If sbListaCod.Length > 0 Then sbListaCod.Append(",")
          sbListaCod.Append("@ListaCodSingular" & nCod.ToString())
          oCmd.Parameters.AddWithValue("@ListaCodSingular" & nCod.ToString(), sCod.Trim())
          nCod += 1
        Next
        sb.AppendFormat(" P.COD_SINGULAR IN ({0}) ", sbListaCod.ToString())
      End If
      'Final
      If Filtro.PesquisaPeloDiaNascimento.HasValue AndAlso Filtro.PesquisaPeloDiaNascimento.Value AndAlso Filtro.DataNasc.HasValue Then
        ' The part searches are used only when their flag is True and DataNasc holds the reference
        ' date. If two or more flags are set, their tests are joined with AND.
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        ' The numbers come from DateTime parts and are written into the text as plain integers.
        ' The day search compares day and year but not month. For example, a reference date with
        ' day 15 gives DAY(P.DATA_NASC) = 15 AND YEAR(P.DATA_NASC) = its year.
        sb.AppendFormat(" DAY(P.DATA_NASC) = {0} ", Filtro.DataNasc.Value.Day)
        sb.Append(" AND ")
        sb.AppendFormat(" YEAR(P.DATA_NASC) = {0} ", Filtro.DataNasc.Value.Year)
      End If
      If Filtro.PesquisaPeloMesNascimento.HasValue AndAlso Filtro.PesquisaPeloMesNascimento.Value AndAlso Filtro.DataNasc.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        ' The month search compares month and year. Combined with the day flag, the year test
        ' appears twice, which does not change the result.
        sb.AppendFormat(" MONTH(P.DATA_NASC) = {0} ", Filtro.DataNasc.Value.Month)
        sb.Append(" AND ")
        sb.AppendFormat(" YEAR(P.DATA_NASC) = {0} ", Filtro.DataNasc.Value.Year)
      End If
      If Filtro.PesquisaPeloAnoNascimento.HasValue AndAlso Filtro.PesquisaPeloAnoNascimento.Value AndAlso Filtro.DataNasc.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        ' The year search compares only the year of the reference date.
        sb.AppendFormat(" YEAR(P.DATA_NASC) = {0} ", Filtro.DataNasc.Value.Year)
      End If
      'Final
      If Filtro.FESCAtivoTransportePeriodo.HasValue Then
        ' Both settings are read again here, with a missing value treated as False. They choose
        ' between the row-level and per-position forms, and between CAMPO4/CAMPO5 and
        ' DATA_INCLUSAO/DATA_EXCLUSAO.
        Dim bUsaBandeiras As Boolean = BOParametro.CacheValorBit(eParametros.ClienteComAtividadePorBandeira, Nothing).GetValueOrDefault(False)
        Dim bUsaCampo5 As Boolean = BOParametro.CacheValorBit(eParametros.ClienteCadastroAtivoParaTransporte, Nothing).GetValueOrDefault(False)
        ' Any day of the requested month is reduced to the first day of that month, so only the
        ' year and month of the filter value matter.
        Dim dPeriodo As Date = New Date(Filtro.FESCAtivoTransportePeriodo.Value.Year, Filtro.FESCAtivoTransportePeriodo.Value.Month, 1)
        ' dataFimAtivo is the first day of the following month, and AddMonths carries December
        ' over into January of the next year. A client qualifies when it was included before that
        ' instant and was not excluded before it, meaning it was still active at the end of the
        ' requested month.
        Dim dataFimAtivo As Date = dPeriodo.AddMonths(1)
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        ' In the per-position mode, the row-level test applies only to rows with
        ' BANDEIRAS_VIGENCIA NULL, and an OR branch for flagged positions follows.
        If bUsaBandeiras Then
          sb.AppendLine(" ( ")
          sb.AppendLine(" ( P.BANDEIRAS_VIGENCIA IS NULL AND ")
        End If

        ' When CAMPO5 is in use, CAMPO4 and CAMPO5 act as the inclusion and exclusion dates.
        ' Otherwise DATA_INCLUSAO and DATA_EXCLUSAO do. A NULL inclusion date fails the < test, so
        ' such rows are left out on this path.
        If bUsaCampo5 Then
          sb.Append(" ( P.CAMPO5 IS NULL OR P.CAMPO5 >= @dataFimAtivo ) ")
          sb.Append(" AND P.CAMPO4 < @dataFimAtivo ")
        Else
          sb.Append(" ( P.DATA_EXCLUSAO IS NULL OR P.DATA_EXCLUSAO >= @dataFimAtivo ) ")
          sb.Append(" AND P.DATA_INCLUSAO < @dataFimAtivo  ")
        End If
        ' Only positions 5, 6 and 7 are checked here, not all ten. For these positions a NULL
        ' inclusion date is accepted, unlike the row-level test.
        If bUsaBandeiras Then
          sb.AppendLine(") OR		(")
          sb.AppendLine("		P.BANDEIRAS_VIGENCIA = 1")
          sb.AppendLine("		AND (")
          ' The flag character is compared with the number 1 rather than the text '1', so SQL
          ' Server converts the character to a number for the comparison.
          sb.AppendLine("				(SUBSTRING(P.BANDEIRAS, 5, 1) = 1 ")
          sb.AppendLine("				and ")
          sb.AppendLine("					( ")
          sb.AppendLine("						(P.DATA_EXCLUSAO_POS_5 IS NULL OR P.DATA_EXCLUSAO_POS_5 >= @dataFimAtivo)")
          sb.AppendLine("					and (P.DATA_INCLUSAO_POS_5 IS NULL OR P.DATA_INCLUSAO_POS_5 < @dataFimAtivo) ")
          sb.AppendLine("					)")
          sb.AppendLine("				)")
          sb.AppendLine("				or")
          sb.AppendLine("				(SUBSTRING(P.BANDEIRAS, 6, 1) = 1 ")
          sb.AppendLine("				and ")
          sb.AppendLine("					( ")
          sb.AppendLine("						(P.DATA_EXCLUSAO_POS_6 IS NULL OR P.DATA_EXCLUSAO_POS_6 >= @dataFimAtivo)")
          sb.AppendLine("					and (P.DATA_INCLUSAO_POS_6 IS NULL OR P.DATA_INCLUSAO_POS_6 < @dataFimAtivo ) ")
          sb.AppendLine("					)")
          sb.AppendLine("				)")
          sb.AppendLine("				or")
          sb.AppendLine("				(SUBSTRING(P.BANDEIRAS, 7, 1) = 1 ")
          sb.AppendLine("				and ")
          sb.AppendLine("					( ")
          sb.AppendLine("						(P.DATA_EXCLUSAO_POS_7 IS NULL OR P.DATA_EXCLUSAO_POS_7 >= @dataFimAtivo)")
          sb.AppendLine("					and (P.DATA_INCLUSAO_POS_7 IS NULL OR P.DATA_INCLUSAO_POS_7 < @dataFimAtivo ) ")
          sb.AppendLine("					)")
          sb.AppendLine("				)")
          sb.AppendLine("			)")
          sb.AppendLine("		)")
          sb.AppendLine(")")
        End If
        ' A single parameter serves every reference to @dataFimAtivo in the text. It is added
        ' after the text because the text is built first; the order does not matter to SqlClient.
        oCmd.Parameters.AddWithValue("@dataFimAtivo", dataFimAtivo)
      End If


    End If

  End Sub

  ''' <summary>
  ''' Returns the column list shared by the row loaders, ending with the FROM clause on CLIENTES and
  ''' a trailing space. Callers append an alias, WHERE text or filters, and some insert TOP by
  ''' replacing the SELECT keyword.
  ''' </summary>
  Protected Shared Function SqlSelect() As String
    Dim sb As New StringBuilder

    ' SELECT appears only once in this text, so callers' Replace of SELECT with SELECT TOP n
    ' affects only the start of the statement.
    sb.Append("SELECT	ALERGIAS ")
    sb.Append("	,ALTURA ")
    sb.Append("	,BANDEIRAS ")
    sb.Append("	,BANDEIRAS_VIGENCIA  ")
    sb.Append("	,DATA_INCLUSAO_POS_1 ")
    sb.Append("	,DATA_EXCLUSAO_POS_1 ")
    sb.Append("	,DATA_INCLUSAO_POS_2 ")
    sb.Append("	,DATA_EXCLUSAO_POS_2 ")
    sb.Append("	,DATA_INCLUSAO_POS_3 ")
    sb.Append("	,DATA_EXCLUSAO_POS_3 ")
    sb.Append("	,DATA_INCLUSAO_POS_4 ")
    sb.Append("	,DATA_EXCLUSAO_POS_4 ")
    sb.Append("	,DATA_INCLUSAO_POS_5 ")
    sb.Append("	,DATA_EXCLUSAO_POS_5 ")
    sb.Append("	,DATA_INCLUSAO_POS_6 ")
    sb.Append("	,DATA_EXCLUSAO_POS_6 ")
    sb.Append("	,DATA_INCLUSAO_POS_7 ")
    sb.Append("	,DATA_EXCLUSAO_POS_7 ")
    sb.Append("	,DATA_INCLUSAO_POS_8 ")
    sb.Append("	,DATA_EXCLUSAO_POS_8 ")
    sb.Append("	,DATA_INCLUSAO_POS_9 ")
    sb.Append("	,DATA_EXCLUSAO_POS_9 ")
    sb.Append("	,DATA_INCLUSAO_POS_10 ")
    sb.Append("	,DATA_EXCLUSAO_POS_10 ")
    sb.Append("	,CAMPO1 ")
    sb.Append("	,CAMPO2 ")
    ' CAMPO8 is read here and in CarregaDR, although MontaFiltros offers no filter on it.
    sb.Append("	,CAMPO8 ")
    sb.Append("	,Campo9 ")
    sb.Append("	,CAMPO10 ")
    sb.Append("	,CAMPO11 ")
    sb.Append("	,CAMPO12 ")
    sb.Append("	,CAMPO3 ")
    sb.Append("	,CAMPO4 ")
    sb.Append("	,CAMPO5 ")
    sb.Append("	,CAMPO6 ")
    sb.Append("	,CAMPO7 ")
    sb.Append("	,CIRURGIAS_REALIZADAS ")
    sb.Append("	,COD_CL ")
    sb.Append("	,COD_CLIENTE ")
    sb.Append("	,COD_TIPO_CL ")
    sb.Append("	,CPF_CNPJ ")
    sb.Append("	,DATA_ATUALIZACAO ")
    sb.Append("	,DATA_EXCLUSAO ")
    sb.Append("	,DATA_INCLUSAO ")
    sb.Append("	,DATA_NASC ")
    sb.Append("	,DOENCAS ")
    sb.Append("	,EST_CIVIL ")
    sb.Append("	,FILIACAO_MAE ")
    sb.Append("	,FILIACAO_PAI ")
    sb.Append("	,HOSPITAIS_ATENDIMENTO ")
    sb.Append("	,HOSPITALIZACAO ")
    sb.Append("	,MEDICAMENTOS_USO ")
    sb.Append("	,MEDICOS_ATENDIMENTO ")
    sb.Append("	,NOME ")
    sb.Append("	,NOME_ALT ")
    sb.Append("	,NRO_VIDAS ")
    sb.Append("	,PESO ")
    sb.Append("	,PROFISSAO ")
    sb.Append("	,RELIGIAO ")
    sb.Append("	,SEXO ")
    sb.Append("	,COD_SINGULAR ")
    ' CarregaDR reads each column by name, so every column it reads must stay in this list. A
    ' missing one makes the reader's name lookup throw IndexOutOfRangeException while rows are
    ' being mapped.
    sb.Append("FROM	CLIENTES ")

    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Copies the current reader row onto obj field by field. NULL text columns become String.Empty,
  ''' and NULL numeric, date and bit columns become Nothing. ParametrosSqlCommand turns String.Empty
  ''' back into NULL on save, so empty text and NULL round-trip the same way.
  ''' </summary>
  Protected Shared Sub CarregaDR(oDR As SqlClient.SqlDataReader, ByRef obj As BOCliente)
    If oDR("ALERGIAS") IsNot DBNull.Value Then
      obj._Alergias = CType(oDR("ALERGIAS"), String)
    Else
      obj._Alergias = String.Empty
    End If

    If oDR("ALTURA") IsNot DBNull.Value Then
      obj._Altura = CType(oDR("ALTURA"), String)
    Else
      obj._Altura = String.Empty
    End If
    If oDR("BANDEIRAS") IsNot DBNull.Value Then
      obj._Bandeiras = CType(oDR("BANDEIRAS"), String)
    Else
      obj._Bandeiras = String.Empty
    End If
    If oDR("BANDEIRAS_VIGENCIA") IsNot DBNull.Value Then
      ' BANDEIRAS_VIGENCIA is cast to Boolean, so the column must hold a bit-compatible value.
      ' NULL leaves the property Nothing, which MontaFiltros and the Ativos conditions treat as
      ' the row-level mode.
      obj.BandeirasVigencia = CType(oDR("BANDEIRAS_VIGENCIA"), Boolean)
    Else
      obj.BandeirasVigencia = Nothing
    End If
    If oDR("DATA_INCLUSAO_POS_1") IsNot DBNull.Value Then
      obj.DataInclusao_Band1 = CType(oDR("DATA_INCLUSAO_POS_1"), Date)
    Else
      obj.DataInclusao_Band1 = Nothing
    End If
    If oDR("DATA_EXCLUSAO_POS_1") IsNot DBNull.Value Then
      obj.DataExclusao_Band1 = CType(oDR("DATA_EXCLUSAO_POS_1"), Date)
    Else
      obj.DataExclusao_Band1 = Nothing
    End If
    If oDR("DATA_INCLUSAO_POS_2") IsNot DBNull.Value Then
      obj.DataInclusao_Band2 = CType(oDR("DATA_INCLUSAO_POS_2"), Date)
    Else
      obj.DataInclusao_Band2 = Nothing
    End If
    If oDR("DATA_EXCLUSAO_POS_2") IsNot DBNull.Value Then
      obj.DataExclusao_Band2 = CType(oDR("DATA_EXCLUSAO_POS_2"), Date)
    Else
      obj.DataExclusao_Band2 = Nothing
    End If
    If oDR("DATA_INCLUSAO_POS_3") IsNot DBNull.Value Then
      obj.DataInclusao_Band3 = CType(oDR("DATA_INCLUSAO_POS_3"), Date)
    Else
      obj.DataInclusao_Band3 = Nothing
    End If
    If oDR("DATA_EXCLUSAO_POS_3") IsNot DBNull.Value Then
      obj.DataExclusao_Band3 = CType(oDR("DATA_EXCLUSAO_POS_3"), Date)
    Else
      obj.DataExclusao_Band3 = Nothing
    End If
    If oDR("DATA_INCLUSAO_POS_4") IsNot DBNull.Value Then
      obj.DataInclusao_Band4 = CType(oDR("DATA_INCLUSAO_POS_4"), Date)
    Else
      obj.DataInclusao_Band4 = Nothing
    End If
    If oDR("DATA_EXCLUSAO_POS_4") IsNot DBNull.Value Then
      obj.DataExclusao_Band4 = CType(oDR("DATA_EXCLUSAO_POS_4"), Date)
    Else
      obj.DataExclusao_Band4 = Nothing
    End If
    If oDR("DATA_INCLUSAO_POS_5") IsNot DBNull.Value Then
      obj.DataInclusao_Band5 = CType(oDR("DATA_INCLUSAO_POS_5"), Date)
    Else
      obj.DataInclusao_Band5 = Nothing
    End If
    If oDR("DATA_EXCLUSAO_POS_5") IsNot DBNull.Value Then
      obj.DataExclusao_Band5 = CType(oDR("DATA_EXCLUSAO_POS_5"), Date)
    Else
      obj.DataExclusao_Band5 = Nothing
    End If
    If oDR("DATA_INCLUSAO_POS_6") IsNot DBNull.Value Then
      obj.DataInclusao_Band6 = CType(oDR("DATA_INCLUSAO_POS_6"), Date)
    Else
      obj.DataInclusao_Band6 = Nothing
    End If
    If oDR("DATA_EXCLUSAO_POS_6") IsNot DBNull.Value Then
      obj.DataExclusao_Band6 = CType(oDR("DATA_EXCLUSAO_POS_6"), Date)
    Else
      obj.DataExclusao_Band6 = Nothing
    End If
    If oDR("DATA_INCLUSAO_POS_7") IsNot DBNull.Value Then
      obj.DataInclusao_Band7 = CType(oDR("DATA_INCLUSAO_POS_7"), Date)
    Else
      obj.DataInclusao_Band7 = Nothing
    End If
    If oDR("DATA_EXCLUSAO_POS_7") IsNot DBNull.Value Then
      obj.DataExclusao_Band7 = CType(oDR("DATA_EXCLUSAO_POS_7"), Date)
    Else
      obj.DataExclusao_Band7 = Nothing
    End If
    If oDR("DATA_INCLUSAO_POS_8") IsNot DBNull.Value Then
      obj.DataInclusao_Band8 = CType(oDR("DATA_INCLUSAO_POS_8"), Date)
    Else
      obj.DataInclusao_Band8 = Nothing
    End If
    If oDR("DATA_EXCLUSAO_POS_8") IsNot DBNull.Value Then
      obj.DataExclusao_Band8 = CType(oDR("DATA_EXCLUSAO_POS_8"), Date)
    Else
      obj.DataExclusao_Band8 = Nothing
    End If
    If oDR("DATA_INCLUSAO_POS_9") IsNot DBNull.Value Then
      obj.DataInclusao_Band9 = CType(oDR("DATA_INCLUSAO_POS_9"), Date)
    Else
      obj.DataInclusao_Band9 = Nothing
    End If
    If oDR("DATA_EXCLUSAO_POS_9") IsNot DBNull.Value Then
      obj.DataExclusao_Band9 = CType(oDR("DATA_EXCLUSAO_POS_9"), Date)
    Else
      obj.DataExclusao_Band9 = Nothing
    End If
    If oDR("DATA_INCLUSAO_POS_10") IsNot DBNull.Value Then
      obj.DataInclusao_Band10 = CType(oDR("DATA_INCLUSAO_POS_10"), Date)
    Else
      obj.DataInclusao_Band10 = Nothing
    End If
    If oDR("DATA_EXCLUSAO_POS_10") IsNot DBNull.Value Then
      obj.DataExclusao_Band10 = CType(oDR("DATA_EXCLUSAO_POS_10"), Date)
    Else
      obj.DataExclusao_Band10 = Nothing
    End If
    If oDR("CAMPO1") IsNot DBNull.Value Then
      obj._Campo1 = CType(oDR("CAMPO1"), String)
    Else
      obj._Campo1 = String.Empty
    End If
    If oDR("CAMPO2") IsNot DBNull.Value Then
      obj._Campo2 = CType(oDR("CAMPO2"), String)
    Else
      obj._Campo2 = String.Empty
    End If
    If oDR("CAMPO8") IsNot DBNull.Value Then
      obj._Campo8 = CType(oDR("CAMPO8"), String)
    Else
      obj._Campo8 = String.Empty
    End If
    If oDR("Campo9") IsNot DBNull.Value Then
      obj._Campo9 = CType(oDR("Campo9"), String)
    Else
      obj._Campo9 = String.Empty
    End If
    If oDR("CAMPO10") IsNot DBNull.Value Then
      obj._Campo10 = CType(oDR("CAMPO10"), String)
    Else
      obj._Campo10 = String.Empty
    End If
    If oDR("CAMPO11") IsNot DBNull.Value Then
      obj._Campo11 = CType(oDR("CAMPO11"), String)
    Else
      obj._Campo11 = String.Empty
    End If
    If oDR("CAMPO12") IsNot DBNull.Value Then
      obj._Campo12 = CType(oDR("CAMPO12"), String)
    Else
      obj._Campo12 = String.Empty
    End If
    If oDR("CAMPO3") IsNot DBNull.Value Then
      obj._Campo3 = CType(oDR("CAMPO3"), Integer)
    Else
      obj._Campo3 = Nothing
    End If
    If oDR("CAMPO4") IsNot DBNull.Value Then
      obj._Campo4 = CType(oDR("CAMPO4"), Date)
    Else
      obj._Campo4 = Nothing
    End If
    If oDR("CAMPO5") IsNot DBNull.Value Then
      obj._Campo5 = CType(oDR("CAMPO5"), Date)
    Else
      obj._Campo5 = Nothing
    End If
    If oDR("CAMPO6") IsNot DBNull.Value Then
      obj._Campo6 = CType(oDR("CAMPO6"), Date)
    Else
      obj._Campo6 = Nothing
    End If
    If oDR("CAMPO7") IsNot DBNull.Value Then
      obj._Campo7 = CType(oDR("CAMPO7"), Date)
    Else
      obj._Campo7 = Nothing
    End If
    If oDR("CIRURGIAS_REALIZADAS") IsNot DBNull.Value Then
      obj._CirurgiasRealizadas = CType(oDR("CIRURGIAS_REALIZADAS"), String)
    Else
      obj._CirurgiasRealizadas = String.Empty
    End If
    If oDR("COD_CL") IsNot DBNull.Value Then
      obj._CodCl = CType(oDR("COD_CL"), Integer)
    Else
      obj._CodCl = Nothing
    End If
    If oDR("COD_CLIENTE") IsNot DBNull.Value Then
      obj._CodCliente = CType(oDR("COD_CLIENTE"), String)
      ' The code is trimmed so that comparisons and the CarregaAK1Cache dictionary keys use the
      ' code without surrounding spaces. For example, a stored value padded with trailing blanks
      ' becomes the bare code.
      obj._CodCliente = obj._CodCliente.Trim()
    Else
      obj._CodCliente = String.Empty
    End If
    If oDR("COD_TIPO_CL") IsNot DBNull.Value Then
      obj._CodTipoCl = CType(oDR("COD_TIPO_CL"), Integer)
    Else
      obj._CodTipoCl = Nothing
    End If
    If oDR("CPF_CNPJ") IsNot DBNull.Value Then
      obj._CpfCnpj = CType(oDR("CPF_CNPJ"), String)
    Else
      obj._CpfCnpj = String.Empty
    End If
    If oDR("DATA_ATUALIZACAO") IsNot DBNull.Value Then
      obj._DataAtualizacao = CType(oDR("DATA_ATUALIZACAO"), Date)
    Else
      obj._DataAtualizacao = Nothing
    End If
    If oDR("DATA_EXCLUSAO") IsNot DBNull.Value Then
      obj._DataExclusao = CType(oDR("DATA_EXCLUSAO"), Date)
    Else
      obj._DataExclusao = Nothing
    End If
    If oDR("DATA_INCLUSAO") IsNot DBNull.Value Then
      obj._DataInclusao = CType(oDR("DATA_INCLUSAO"), Date)
    Else
      obj._DataInclusao = Nothing
    End If
    If oDR("DATA_NASC") IsNot DBNull.Value Then
      obj._DataNasc = CType(oDR("DATA_NASC"), Date)
    Else
      obj._DataNasc = Nothing
    End If
    If oDR("DOENCAS") IsNot DBNull.Value Then
      obj._Doencas = CType(oDR("DOENCAS"), String)
    Else
      obj._Doencas = String.Empty
    End If
    If oDR("EST_CIVIL") IsNot DBNull.Value Then
      obj._EstCivil = CType(oDR("EST_CIVIL"), String)
    Else
      obj._EstCivil = String.Empty
    End If
    If oDR("FILIACAO_MAE") IsNot DBNull.Value Then
      obj._FiliacaoMae = CType(oDR("FILIACAO_MAE"), String)
    Else
      obj._FiliacaoMae = String.Empty
    End If
    If oDR("FILIACAO_PAI") IsNot DBNull.Value Then
      obj._FiliacaoPai = CType(oDR("FILIACAO_PAI"), String)
    Else
      obj._FiliacaoPai = String.Empty
    End If
    If oDR("HOSPITAIS_ATENDIMENTO") IsNot DBNull.Value Then
      obj._HospitaisAtendimento = CType(oDR("HOSPITAIS_ATENDIMENTO"), String)
    Else
      obj._HospitaisAtendimento = String.Empty
    End If
    If oDR("HOSPITALIZACAO") IsNot DBNull.Value Then
      obj._Hospitalizacao = CType(oDR("HOSPITALIZACAO"), String)
    Else
      obj._Hospitalizacao = String.Empty
    End If
    If oDR("MEDICAMENTOS_USO") IsNot DBNull.Value Then
      obj._MedicamentosUso = CType(oDR("MEDICAMENTOS_USO"), String)
    Else
      obj._MedicamentosUso = String.Empty
    End If
    If oDR("MEDICOS_ATENDIMENTO") IsNot DBNull.Value Then
      obj._MedicosAtendimento = CType(oDR("MEDICOS_ATENDIMENTO"), String)
    Else
      obj._MedicosAtendimento = String.Empty
    End If
    If oDR("NOME") IsNot DBNull.Value Then
      obj._Nome = CType(oDR("NOME"), String)
    Else
      obj._Nome = String.Empty
    End If
    If oDR("NOME_ALT") IsNot DBNull.Value Then
      obj._NomeAlt = CType(oDR("NOME_ALT"), String)
    Else
      obj._NomeAlt = String.Empty
    End If
    If oDR("NRO_VIDAS") IsNot DBNull.Value Then
      obj._NroVidas = CType(oDR("NRO_VIDAS"), Integer)
    Else
      obj._NroVidas = Nothing
    End If
    If oDR("PESO") IsNot DBNull.Value Then
      obj._Peso = CType(oDR("PESO"), String)
    Else
      obj._Peso = String.Empty
    End If
    If oDR("PROFISSAO") IsNot DBNull.Value Then
      obj._Profissao = CType(oDR("PROFISSAO"), String)
    Else
      obj._Profissao = String.Empty
    End If
    If oDR("RELIGIAO") IsNot DBNull.Value Then
      obj._Religiao = CType(oDR("RELIGIAO"), String)
    Else
      obj._Religiao = String.Empty
    End If
    If oDR("SEXO") IsNot DBNull.Value Then
      obj._Sexo = CType(oDR("SEXO"), String)
    Else
      obj._Sexo = String.Empty
    End If
    If oDR("COD_SINGULAR") IsNot DBNull.Value Then
      obj._CodSingular = CType(oDR("COD_SINGULAR"), Integer)
    Else
      obj._CodSingular = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Inserts obj when obj._CodCl is Nothing, and otherwise updates the row with that COD_CL,
  ''' writing every column from the object's current values. Without Trans the method opens and
  ''' commits its own transaction. With Trans it writes inside the caller's transaction and leaves
  ''' commit or rollback to the caller, even on failure. After an insert, obj._CodCl holds the new
  ''' key.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOCliente, Optional ByVal Trans As Object = Nothing)
    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim bTransExterna As Boolean = False
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing
    Dim bInc As Boolean

    If Trans Is Nothing Then
      bTransExterna = False
      Try
        oCon = DBControl.GetDBConnection(eDatabases.Producao)
      Catch exc As Exception
        Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLIENTESSingular")), exc)
      End Try
    Else
      bTransExterna = True
      oCon = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try

      ' A local transaction ties the write and the identity query below to one unit, so a failure
      ' in either is rolled back together.
      If Not bTransExterna Then Trans = oCon.BeginTransaction()
      Using oCmd As New SqlClient.SqlCommand()

        oCmd.Connection = oCon
        ' The cast works for both the method's own transaction and the caller's, because both
        ' arrive in the same Object variable.
        oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

        sSQL = New StringBuilder()
        With oCmd
          ' A missing key means the object has never been stored, so the column list omits COD_CL
          ' and leaves its value to the database.
          If obj._CodCl Is Nothing Then
            'Insere o novo registro
            bInc = True
            sSQL.Append("INSERT INTO CLIENTES( ")
            sSQL.Append("	ALERGIAS ")
            sSQL.Append("	,ALTURA ")
            sSQL.Append("	,BANDEIRAS ")
            sSQL.Append("	,BANDEIRAS_VIGENCIA ")
            sSQL.Append("	,DATA_INCLUSAO_POS_1 ")
            sSQL.Append("	,DATA_INCLUSAO_POS_2 ")
            sSQL.Append("	,DATA_INCLUSAO_POS_3 ")
            sSQL.Append("	,DATA_INCLUSAO_POS_4 ")
            sSQL.Append("	,DATA_INCLUSAO_POS_5 ")
            sSQL.Append("	,DATA_INCLUSAO_POS_6 ")
            sSQL.Append("	,DATA_INCLUSAO_POS_7 ")
            sSQL.Append("	,DATA_INCLUSAO_POS_8 ")
            sSQL.Append("	,DATA_INCLUSAO_POS_9 ")
            sSQL.Append("	,DATA_INCLUSAO_POS_10 ")
            sSQL.Append("	,DATA_EXCLUSAO_POS_1 ")
            sSQL.Append("	,DATA_EXCLUSAO_POS_2 ")
            sSQL.Append("	,DATA_EXCLUSAO_POS_3 ")
            sSQL.Append("	,DATA_EXCLUSAO_POS_4 ")
            sSQL.Append("	,DATA_EXCLUSAO_POS_5 ")
            sSQL.Append("	,DATA_EXCLUSAO_POS_6 ")
            sSQL.Append("	,DATA_EXCLUSAO_POS_7 ")
            sSQL.Append("	,DATA_EXCLUSAO_POS_8 ")
            sSQL.Append("	,DATA_EXCLUSAO_POS_9 ")
            sSQL.Append("	,DATA_EXCLUSAO_POS_10 ")
            sSQL.Append("	,CAMPO1 ")
            sSQL.Append("	,CAMPO2 ")
            sSQL.Append("	,CAMPO3 ")
            sSQL.Append("	,CAMPO4 ")
            sSQL.Append("	,CAMPO5 ")
            sSQL.Append("	,CAMPO6 ")
            sSQL.Append("	,CAMPO7 ")
            sSQL.Append("	,CAMPO8 ")
            sSQL.Append("	,Campo9 ")
            sSQL.Append("	,CAMPO10 ")
            sSQL.Append("	,CAMPO11 ")
            sSQL.Append("	,CAMPO12 ")
            sSQL.Append("	,CIRURGIAS_REALIZADAS ")
            sSQL.Append("	,COD_CLIENTE ")
            sSQL.Append("	,COD_TIPO_CL ")
            sSQL.Append("	,CPF_CNPJ ")
            sSQL.Append("	,DATA_ATUALIZACAO ")
            sSQL.Append("	,DATA_EXCLUSAO ")
            sSQL.Append("	,DATA_INCLUSAO ")
            sSQL.Append("	,DATA_NASC ")
            sSQL.Append("	,DOENCAS ")
            sSQL.Append("	,EST_CIVIL ")
            sSQL.Append("	,FILIACAO_MAE ")
            sSQL.Append("	,FILIACAO_PAI ")
            sSQL.Append("	,HOSPITAIS_ATENDIMENTO ")
            sSQL.Append("	,HOSPITALIZACAO ")
            sSQL.Append("	,MEDICAMENTOS_USO ")
            sSQL.Append("	,MEDICOS_ATENDIMENTO ")
            sSQL.Append("	,NOME ")
            sSQL.Append("	,NOME_ALT ")
            sSQL.Append("	,NRO_VIDAS ")
            sSQL.Append("	,PESO ")
            sSQL.Append("	,PROFISSAO ")
            sSQL.Append("	,RELIGIAO ")
            sSQL.Append("	,SEXO ")
            sSQL.Append("	,COD_SINGULAR ")
            sSQL.Append(") VALUES ( ")
            sSQL.Append("	@ALERGIAS ")
            sSQL.Append("	,@ALTURA ")
            sSQL.Append("	,@BANDEIRAS ")
            sSQL.Append("	,@BANDEIRAS_VIGENCIA ")
            sSQL.Append("	,@DATA_INCLUSAO_POS_1 ")
            sSQL.Append("	,@DATA_INCLUSAO_POS_2 ")
            sSQL.Append("	,@DATA_INCLUSAO_POS_3 ")
            sSQL.Append("	,@DATA_INCLUSAO_POS_4 ")
            sSQL.Append("	,@DATA_INCLUSAO_POS_5 ")
            sSQL.Append("	,@DATA_INCLUSAO_POS_6 ")
            sSQL.Append("	,@DATA_INCLUSAO_POS_7 ")
            sSQL.Append("	,@DATA_INCLUSAO_POS_8 ")
            sSQL.Append("	,@DATA_INCLUSAO_POS_9 ")
            sSQL.Append("	,@DATA_INCLUSAO_POS_10 ")
            sSQL.Append("	,@DATA_EXCLUSAO_POS_1 ")
            sSQL.Append("	,@DATA_EXCLUSAO_POS_2 ")
            sSQL.Append("	,@DATA_EXCLUSAO_POS_3 ")
            sSQL.Append("	,@DATA_EXCLUSAO_POS_4 ")
            sSQL.Append("	,@DATA_EXCLUSAO_POS_5 ")
            sSQL.Append("	,@DATA_EXCLUSAO_POS_6 ")
            sSQL.Append("	,@DATA_EXCLUSAO_POS_7 ")
            sSQL.Append("	,@DATA_EXCLUSAO_POS_8 ")
            sSQL.Append("	,@DATA_EXCLUSAO_POS_9 ")
            sSQL.Append("	,@DATA_EXCLUSAO_POS_10 ")
            sSQL.Append("	,@CAMPO1 ")
            sSQL.Append("	,@CAMPO2 ")
            sSQL.Append("	,@CAMPO3 ")
            sSQL.Append("	,@CAMPO4 ")
            sSQL.Append("	,@CAMPO5 ")
            sSQL.Append("	,@CAMPO6 ")
            sSQL.Append("	,@CAMPO7 ")
            sSQL.Append("	,@CAMPO8 ")
            sSQL.Append("	,@CAMPO9 ")
            sSQL.Append("	,@CAMPO10 ")
            sSQL.Append("	,@CAMPO11 ")
            sSQL.Append("	,@CAMPO12 ")
            sSQL.Append("	,@CIRURGIAS_REALIZADAS ")
            sSQL.Append("	,@COD_CLIENTE ")
            sSQL.Append("	,@COD_TIPO_CL ")
            sSQL.Append("	,@CPF_CNPJ ")
            sSQL.Append("	,@DATA_ATUALIZACAO ")
            sSQL.Append("	,@DATA_EXCLUSAO ")
            sSQL.Append("	,@DATA_INCLUSAO ")
            sSQL.Append("	,@DATA_NASC ")
            sSQL.Append("	,@DOENCAS ")
            sSQL.Append("	,@EST_CIVIL ")
            sSQL.Append("	,@FILIACAO_MAE ")
            sSQL.Append("	,@FILIACAO_PAI ")
            sSQL.Append("	,@HOSPITAIS_ATENDIMENTO ")
            sSQL.Append("	,@HOSPITALIZACAO ")
            sSQL.Append("	,@MEDICAMENTOS_USO ")
            sSQL.Append("	,@MEDICOS_ATENDIMENTO ")
            sSQL.Append("	,@NOME ")
            sSQL.Append("	,@NOME_ALT ")
            sSQL.Append("	,@NRO_VIDAS ")
            sSQL.Append("	,@PESO ")
            sSQL.Append("	,@PROFISSAO ")
            sSQL.Append("	,@RELIGIAO ")
            sSQL.Append("	,@SEXO ")
            sSQL.Append("	,@COD_SINGULAR ")
            sSQL.Append(") ")
          Else
            'Atualiza o registro existente
            sSQL.Append("UPDATE CLIENTES SET ")
            sSQL.Append("	ALERGIAS = @ALERGIAS ")
            sSQL.Append("	,ALTURA = @ALTURA ")
            sSQL.Append("	,BANDEIRAS = @BANDEIRAS ")
            sSQL.Append("	,BANDEIRAS_VIGENCIA = @BANDEIRAS_VIGENCIA ")
            sSQL.Append("	,DATA_INCLUSAO_POS_1 = @DATA_INCLUSAO_POS_1")
            sSQL.Append("	,DATA_INCLUSAO_POS_2 = @DATA_INCLUSAO_POS_2")
            sSQL.Append("	,DATA_INCLUSAO_POS_3 = @DATA_INCLUSAO_POS_3")
            sSQL.Append("	,DATA_INCLUSAO_POS_4 = @DATA_INCLUSAO_POS_4")
            sSQL.Append("	,DATA_INCLUSAO_POS_5 = @DATA_INCLUSAO_POS_5")
            sSQL.Append("	,DATA_INCLUSAO_POS_6 = @DATA_INCLUSAO_POS_6")
            sSQL.Append("	,DATA_INCLUSAO_POS_7 = @DATA_INCLUSAO_POS_7")
            sSQL.Append("	,DATA_INCLUSAO_POS_8 = @DATA_INCLUSAO_POS_8")
            sSQL.Append("	,DATA_INCLUSAO_POS_9 = @DATA_INCLUSAO_POS_9")
            sSQL.Append("	,DATA_INCLUSAO_POS_10 = @DATA_INCLUSAO_POS_10")
            sSQL.Append("	,DATA_EXCLUSAO_POS_1 = @DATA_EXCLUSAO_POS_1")
            sSQL.Append("	,DATA_EXCLUSAO_POS_2 = @DATA_EXCLUSAO_POS_2")
            sSQL.Append("	,DATA_EXCLUSAO_POS_3 = @DATA_EXCLUSAO_POS_3")
            sSQL.Append("	,DATA_EXCLUSAO_POS_4 = @DATA_EXCLUSAO_POS_4")
            sSQL.Append("	,DATA_EXCLUSAO_POS_5 = @DATA_EXCLUSAO_POS_5")
            sSQL.Append("	,DATA_EXCLUSAO_POS_6 = @DATA_EXCLUSAO_POS_6")
            sSQL.Append("	,DATA_EXCLUSAO_POS_7 = @DATA_EXCLUSAO_POS_7")
            sSQL.Append("	,DATA_EXCLUSAO_POS_8 = @DATA_EXCLUSAO_POS_8")
            sSQL.Append("	,DATA_EXCLUSAO_POS_9 = @DATA_EXCLUSAO_POS_9")
            sSQL.Append("	,DATA_EXCLUSAO_POS_10 = @DATA_EXCLUSAO_POS_10")
            sSQL.Append("	,CAMPO1 = @CAMPO1 ")
            sSQL.Append("	,CAMPO2 = @CAMPO2 ")
            sSQL.Append("	,CAMPO3 = @CAMPO3 ")
            sSQL.Append("	,CAMPO4 = @CAMPO4 ")
            sSQL.Append("	,CAMPO5 = @CAMPO5 ")
            sSQL.Append("	,CAMPO6 = @CAMPO6 ")
            sSQL.Append("	,CAMPO7 = @CAMPO7 ")
            sSQL.Append("	,CAMPO8 = @CAMPO8 ")
            sSQL.Append("	,CAMPO9 = @CAMPO9 ")
            sSQL.Append("	,CAMPO10 = @CAMPO10 ")
            sSQL.Append("	,CAMPO11 = @CAMPO11 ")
            sSQL.Append("	,CAMPO12 = @CAMPO12 ")
            sSQL.Append("	,CIRURGIAS_REALIZADAS = @CIRURGIAS_REALIZADAS ")
            sSQL.Append("	,COD_CLIENTE = @COD_CLIENTE ")
            sSQL.Append("	,COD_TIPO_CL = @COD_TIPO_CL ")
            sSQL.Append("	,CPF_CNPJ = @CPF_CNPJ ")
            sSQL.Append("	,DATA_ATUALIZACAO = @DATA_ATUALIZACAO ")
            sSQL.Append("	,DATA_EXCLUSAO = @DATA_EXCLUSAO ")
            sSQL.Append("	,DATA_INCLUSAO = @DATA_INCLUSAO ")
            sSQL.Append("	,DATA_NASC = @DATA_NASC ")
            sSQL.Append("	,DOENCAS = @DOENCAS ")
            sSQL.Append("	,EST_CIVIL = @EST_CIVIL ")
            sSQL.Append("	,FILIACAO_MAE = @FILIACAO_MAE ")
            sSQL.Append("	,FILIACAO_PAI = @FILIACAO_PAI ")
            sSQL.Append("	,HOSPITAIS_ATENDIMENTO = @HOSPITAIS_ATENDIMENTO ")
            sSQL.Append("	,HOSPITALIZACAO = @HOSPITALIZACAO ")
            sSQL.Append("	,MEDICAMENTOS_USO = @MEDICAMENTOS_USO ")
            sSQL.Append("	,MEDICOS_ATENDIMENTO = @MEDICOS_ATENDIMENTO ")
            sSQL.Append("	,NOME = @NOME ")
            sSQL.Append("	,NOME_ALT = @NOME_ALT ")
            sSQL.Append("	,NRO_VIDAS = @NRO_VIDAS ")
            sSQL.Append("	,PESO = @PESO ")
            sSQL.Append("	,PROFISSAO = @PROFISSAO ")
            sSQL.Append("	,RELIGIAO = @RELIGIAO ")
            sSQL.Append("	,SEXO = @SEXO ")
            sSQL.Append("	,COD_SINGULAR = @COD_SINGULAR ")
            ' The update touches only the row whose COD_CL matches the object's key. Every column
            ' is overwritten, including with NULL where the object holds an empty value.
            sSQL.Append("WHERE	COD_CL = @COD_CL ")
          End If
          ' Parameters are added after the text is chosen, but both texts use the same names.
          ' @COD_CL is added only when the key has a value, so it exists only for the update that
          ' needs it.
          ParametrosSqlCommand(oCmd, obj)
          .CommandText = sSQL.ToString()
          ' Zero affected rows is taken as the row having been changed or removed since it was
          ' read, typically an update whose COD_CL no longer exists. The method's own transaction
          ' is rolled back here; a caller's transaction is left untouched.
          If .ExecuteNonQuery() = 0 Then
            eX = New ApplicationException(String.Format(Valor("WDadoAlteradoM"), Valor("TabCLIENTESSingular")))
            If Not bTransExterna Then
              Trans.Rollback()
              Trans.Dispose()
              Trans = Nothing
            End If
            ' Exit Try skips the commit and jumps to Finally, which releases the connection. The
            ' stored error is then thrown by the check at the end of the method.
            Exit Try
          End If
          'Cria esta instância
          If bInc Then
            ' The same command is reused for the identity query, so the insert's parameters are
            ' dropped first.
            .Parameters.Clear()
            .CommandText = "SELECT @@IDENTITY"
            ' @@IDENTITY returns the last identity value generated in this connection's session.
            ' It runs inside the same transaction, right after the insert, so the new key is
            ' stored on the object before the commit.
            obj._CodCl = CType(.ExecuteScalar(), Integer)
          End If
        End With

      End Using

      ' Only a transaction this method began is committed and disposed here. An external
      ' transaction is left for the caller to finish.
      If Not bTransExterna Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch SqlEx As SqlClient.SqlException
      ' The two duplicate-key error numbers are mapped to a message saying COD_CLIENTE cannot
      ' repeat, and every other SQL error gets the generic write message. The SqlException is kept
      ' as the inner exception.
      If SqlEx.Number = SQL_CHAVE_DUPLICADA Or SqlEx.Number = SQL_CHAVE_INDICE_DUPLICADA Then
        eX = New ApplicationException(String.Format(Valor("WErroJaCadastradoM"), Valor("TabCLIENTESSingular"), String.Format("{0} {1}.", Valor("WNaoPodeHaverRepeticaoEntre"), Valor("frmClientesColCOD_CLIENTE"))), SqlEx)
      Else
        eX = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDo"), Valor("TabCLIENTESSingular")), SqlEx)
      End If

      ' Rollback is tried only for this method's own transaction, and only while it still has a
      ' connection. A transaction that has already been committed or rolled back reports no
      ' connection.
      If Not bTransExterna AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If

      ' The error is rethrown from inside the Catch. The Finally block still releases the
      ' connection before it propagates.
      Throw eX
    Catch exc As Exception
      eX = New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDo"), Valor("TabCLIENTESSingular")), exc)

      If Not bTransExterna AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If

      Throw eX
    Finally
      ' The release sits in Finally because both Catch blocks rethrow and would otherwise skip it.
      If Not bTransExterna Then DBControl.ReleaseDBConnection(oCon)
    End Try

    ' Only the zero-rows path reaches this point with an error, since both Catch blocks throw on
    ' their own.
    If Not eX Is Nothing Then
      Throw eX
    End If
  End Sub

  ''' <summary>
  ''' Deletes the CLIENTES row whose COD_CL equals obj._CodCl, inside its own transaction or the
  ''' caller's, in the same way as Salva. obj itself is not changed and keeps its key.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOCliente, Optional ByVal Trans As Object = Nothing)

    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim bTransExterna As Boolean = False
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing

    If Trans Is Nothing Then
      bTransExterna = False
      Try
        oCon = DBControl.GetDBConnection(eDatabases.Producao)
      Catch exc As Exception
        Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLIENTESSingular")), exc)
      End Try
    Else
      bTransExterna = True
      oCon = CType(Trans.Connection, SqlClient.SqlConnection)
    End If
    Try
      If Not bTransExterna Then Trans = oCon.BeginTransaction()

      Using oCmd As New SqlClient.SqlCommand()
        oCmd.Connection = oCon
        oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

        With oCmd
          sSQL = New StringBuilder()
          sSQL.Append("DELETE FROM CLIENTES ")
          sSQL.Append("WHERE	COD_CL = @COD_CL ")
          ' Reading .Value on a key that is Nothing throws InvalidOperationException. The general
          ' Catch below turns that into the removal error, and nothing is sent to the database.
          .Parameters.AddWithValue("@COD_CL", obj._CodCl.Value)
          .CommandText = sSQL.ToString()
          ' The affected row count is not checked, so removing a key that no longer exists
          ' completes without error.
          .ExecuteNonQuery()
        End With

      End Using

      If Not bTransExterna Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch SqlEx As SqlClient.SqlException
      ' A foreign-key dependency error is reported with the dependency message, and any other SQL
      ' error with the generic removal message.
      If SqlEx.Number = SQL_POSSUI_DEPENDENCIAS Then
        eX = New ApplicationException(String.Format(Valor("WErroDependenciaM"), Valor("TabCLIENTESSingular")), SqlEx)
      Else
        eX = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDo"), Valor("TabCLIENTESSingular")), SqlEx)
      End If

      ' Unlike Salva, these Catch blocks only store the error. The connection is released after
      ' the Try block, and the error is thrown at the end.
      If Not bTransExterna AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch exc As Exception
      eX = New ApplicationException(String.Format(Valor("WErroDuranteRemocaoDo"), Valor("TabCLIENTESSingular")), exc)

      If Not bTransExterna AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If

    End Try

    ' Release and throw happen in this order so the connection is returned even when the removal
    ' failed.
    If Not bTransExterna Then DBControl.ReleaseDBConnection(oCon)

    If Not eX Is Nothing Then
      Throw eX
    End If
  End Sub

  ''' <summary>
  ''' Fills a DataTable with the SqlSelect columns for the clients passing Filtro, limited by TOP
  ''' when nMaxReg is above zero. A Nothing Filtro returns every row.
  ''' </summary>
  Public Overloads Shared Function CarregaDTViewer(Filtro As FiltroCliente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal dTable As DataTable = Nothing) As DataTable
    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing
    Dim oDT As DataTable
    Dim bWhere As Boolean = False

    ' A table passed in receives the rows in addition to anything it already holds, so the caller
    ' can reuse or prefill it. Otherwise a new table is created.
    If dTable Is Nothing Then oDT = New DataTable() Else oDT = dTable

    If Trans Is Nothing Then
      Try
        oCon = DBControl.GetDBConnection(eDatabases.Producao)
      Catch exc As Exception
        ' Connection errors here use a fixed message instead of a Valor key.
        Throw New ApplicationException("Cliente: Erro durante a conexão com o banco de dados. ", exc)
      End Try
    Else
      oCon = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      Using oCmd As New SqlClient.SqlCommand()

        sSQL = New StringBuilder()
        sSQL.Append(SqlSelect())

        If nMaxReg > 0 Then
          ' Inserting TOP by replacing SELECT relies on that keyword appearing once in SqlSelect.
          ' For example, nMaxReg = 100 turns the start into SELECT TOP 100 followed by the column
          ' list.
          sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If

        ' Appending P right after FROM CLIENTES makes P the table alias that MontaFiltros expects,
        ' without rewriting the text.
        sSQL.Append(" P ")

        MontaFiltros(Filtro, sSQL, oCmd, bWhere)

        oCmd.CommandText = sSQL.ToString()
        oCmd.Connection = oCon
        If Trans Is Nothing = False Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        Dim oDtAdapter As New SqlClient.SqlDataAdapter(oCmd)

        ' Fill opens no connection of its own here, because the connection is already open. It
        ' reads all rows into oDT before the adapter is disposed.
        oDtAdapter.Fill(oDT)

        oDtAdapter.Dispose()

      End Using

    Catch exc As Exception
      eX = New ApplicationException("Erro durante a carga do data table do Cliente. ", exc)
    End Try

    If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)

    If Not eX Is Nothing Then
      Throw eX
    End If
    Return oDT
  End Function

  ''' <summary>
  ''' Fills a DataTable for export with readable column headings. It joins the singular and
  ''' client-type names, and for each of the ten positions adds the position name and its two dates.
  ''' Filtro and nMaxReg work as in CarregaDTViewer, and because this query defines TC, the PF and
  ''' PJ filters can be used.
  ''' </summary>
  Public Overloads Shared Function CarregaDTImportador(Filtro As FiltroCliente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal dTable As DataTable = Nothing) As DataTable
    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing
    Dim oDT As DataTable
    Dim bWhere As Boolean = False

    If dTable Is Nothing Then oDT = New DataTable() Else oDT = dTable

    If Trans Is Nothing Then
      Try
        oCon = DBControl.GetDBConnection(eDatabases.Producao)
      Catch exc As Exception
        Throw New ApplicationException("Cliente: Erro durante a conexão com o banco de dados. ", exc)
      End Try
    Else
      oCon = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      Using oCmd As New SqlClient.SqlCommand()

        sSQL = New StringBuilder()
        ' Starting with SELECT lets the same Replace used by the other loaders insert TOP. The
        ' leading space is harmless.
        sSQL.Append(" SELECT ")

        If nMaxReg > 0 Then
          sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If

        ' The quoted aliases become the DataTable column names. Code that reads the table by
        ' column name depends on these exact headings.
        sSQL.AppendLine(" P.COD_CL ")
        sSQL.AppendLine(", P.COD_SINGULAR AS 'CODIGO SINGULAR' ")
        sSQL.AppendLine(", S.NOME AS 'NOME SINGULAR' ")
        sSQL.AppendLine(", TC.NOME AS 'TIPO CLIENTE' ")
        sSQL.AppendLine(", P.COD_CLIENTE AS 'CÓDIGO UNIMED CLIENTE' ")
        sSQL.AppendLine(", P.NOME AS 'NOME' ")
        sSQL.AppendLine(", P.SEXO AS 'SEXO' ")
        sSQL.AppendLine(", P.DATA_NASC AS 'DATA NASCIMENTO' ")
        sSQL.AppendLine(", P.CPF_CNPJ AS 'CPF OU CNPJ' ")
        sSQL.AppendLine(", P.FILIACAO_MAE AS 'NOME DA MÃE' ")
        sSQL.AppendLine(", P.DATA_ATUALIZACAO AS 'DATA ATUALIZAÇÃO' ")
        sSQL.AppendLine(", P.DATA_INCLUSAO AS 'DATA INCLUSÃO' ")
        sSQL.AppendLine(", P.DATA_EXCLUSAO AS 'DATA EXCLUSÃO' ")
        sSQL.AppendLine(", P.CAMPO4 AS 'DATA INCLUSÃO TRANSPORTE' ")
        sSQL.AppendLine(", P.CAMPO6 AS 'DATA  TÉRMINO CARÊNCIA TRANSPORTE' ")
        sSQL.AppendLine(", P.CAMPO5 AS 'DATA EXCLUSÃO TRANSPORTE' ")
        sSQL.AppendLine(", P.CAMPO1 AS 'PLANO DE SAÚDE' ")
        sSQL.AppendLine(", P.BANDEIRAS AS 'BANDEIRAS' ")
        ' Each position adds three columns: its name, its inclusion date and its exclusion date.
        ' For example, position 3 gives NOME DA BANDEIRA 3, DATA INCLUSÃO BANDEIRA 3 and DATA
        ' EXCLUSÃO BANDEIRA 3.
        For nPos As Integer = 1 To 10
          sSQL.AppendFormat(", CASE SUBSTRING (P.BANDEIRAS, {0}, 1) ", nPos)
          sSQL.AppendLine()
          ' The name is looked up only when character nPos of BANDEIRAS is '1', and otherwise is
          ' an empty string. The subquery must find at most one BANDEIRAS row per POSICAO, or SQL
          ' Server raises an error for a subquery returning more than one value.
          sSQL.AppendFormat(" WHEN '1' THEN (SELECT NOME FROM BANDEIRAS WHERE POSICAO = {0}) ", nPos)
          sSQL.AppendLine()
          sSQL.AppendFormat(" ELSE '' END AS 'NOME DA BANDEIRA {0}' ", nPos)
          sSQL.AppendLine()

          sSQL.AppendFormat(", P.DATA_INCLUSAO_POS_{0} As 'DATA INCLUSÃO BANDEIRA {0}' ", nPos)
          sSQL.AppendLine()
          sSQL.AppendFormat(", P.DATA_EXCLUSAO_POS_{0} AS 'DATA EXCLUSÃO BANDEIRA {0}' ", nPos)
          sSQL.AppendLine()
        Next
        sSQL.AppendLine(", P.CAMPO9 AS 'TABELA DE PREÇO' ")

        sSQL.AppendLine(" FROM CLIENTES P ")
        ' LEFT JOINs keep clients that have no matching singular or client type, with NULL in the
        ' joined name columns.
        sSQL.AppendLine(" LEFT JOIN SINGULARES S ON P.COD_SINGULAR = S.COD_SINGULAR ")
        sSQL.AppendLine(" LEFT JOIN TIPOS_CLIENTES TC ON P.COD_TIPO_CL = TC.COD_TIPO_CL ")
        ' The filters are appended after the joins, so the TC alias is already defined when the PF
        ' or PJ conditions refer to it.
        MontaFiltros(Filtro, sSQL, oCmd, bWhere)

        oCmd.CommandText = sSQL.ToString()
        oCmd.Connection = oCon
        If Trans Is Nothing = False Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        Dim oDtAdapter As New SqlClient.SqlDataAdapter(oCmd)

        oDtAdapter.Fill(oDT)

        oDtAdapter.Dispose()

      End Using

    Catch exc As Exception
      eX = New ApplicationException("Erro durante a carga do data table do Cliente. ", exc)
    End Try

    If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)

    If Not eX Is Nothing Then
      Throw eX
    End If
    Return oDT
  End Function

  ''' <summary>
  ''' Builds the same query as CarregaDTViewer: SqlSelect, optional TOP, alias P, then the filter
  ''' conditions, filled into the given table or a new one.
  ''' </summary>
  Public Shared Function CarregaDT(Filtro As FiltroCliente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal dTable As DataTable = Nothing) As DataTable
    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing
    Dim oDT As DataTable
    Dim bWhere As Boolean = False

    If dTable Is Nothing Then oDT = New DataTable() Else oDT = dTable

    If Trans Is Nothing Then
      Try
        oCon = DBControl.GetDBConnection(eDatabases.Producao)
      Catch exc As Exception
        Throw New ApplicationException("Cliente: Erro durante a conexão com o banco de dados. ", exc)
      End Try
    Else
      oCon = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      Using oCmd As New SqlClient.SqlCommand()

        sSQL = New StringBuilder()
        sSQL.Append(SqlSelect())

        If nMaxReg > 0 Then
          sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If

        sSQL.Append(" P ")

        MontaFiltros(Filtro, sSQL, oCmd, bWhere)

        oCmd.CommandText = sSQL.ToString()
        oCmd.Connection = oCon
        If Trans Is Nothing = False Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        Dim oDtAdapter As New SqlClient.SqlDataAdapter(oCmd)

        oDtAdapter.Fill(oDT)

        oDtAdapter.Dispose()

      End Using

    Catch exc As Exception
      eX = New ApplicationException("Erro durante a carga do data table do Cliente. ", exc)
    End Try

    If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)

    If Not eX Is Nothing Then
      Throw eX
    End If
    Return oDT
  End Function

  ''' <summary>
  ''' Loads the matching clients as BOCliente objects, limited by TOP when nMaxReg is above zero.
  ''' It never returns Nothing; when nothing matches, it returns an empty array. UseDB chooses the
  ''' database DBControl connects to when no Trans is given. With a Trans, that transaction's
  ''' connection is used whatever UseDB says.
  ''' </summary>
  Public Shared Function CarregaArray(Filtro As FiltroCliente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOCliente()
    ' UseDB is the only way in this class to read from a database other than production.
    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing
    Dim oDR As SqlClient.SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim oLst As New ArrayList()

    If Trans Is Nothing Then
      Try
        oCon = DBControl.GetDBConnection(UseDB)
      Catch exc As Exception
        Throw New ApplicationException(String.Format(Valor("WErroDeConexaoBD"), Valor("TabCLIENTESSingular")), exc)
      End Try
    Else
      oCon = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      Using oCmd As New SqlClient.SqlCommand()

        sSQL = New StringBuilder()
        sSQL.Append(SqlSelect())

        If nMaxReg > 0 Then
          ' TOP is inserted before the alias replacement. Neither Replace affects the other's
          ' text, because the TOP text does not contain CLIENTES.
          sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If

        ' The alias is added by Replace on the FROM clause instead of by appending P as the
        ' DataTable loaders do. Either way, CLIENTES ends up aliased P.
        sSQL.Replace("CLIENTES", "CLIENTES P ")

        MontaFiltros(Filtro, sSQL, oCmd, bWhere)

        oCmd.CommandText = sSQL.ToString()
        oCmd.Connection = oCon
        If Trans Is Nothing = False Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        oDR = oCmd.ExecuteReader()

        Do While oDR.Read()
          Dim oInst As New BOCliente()

          CarregaDR(oDR, oInst)

          oLst.Add(oInst)
        Loop
        oDR.Close()
        oDR = Nothing

      End Using

    Catch exc As Exception
      DBControl.FechaDataReader(oDR)
      eX = New ApplicationException(String.Format(Valor("WErroDuranteCargaDo"), Valor("TabCLIENTESSingular")), exc)
    End Try

    If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)

    If Not eX Is Nothing Then
      Throw eX
    End If
    ' ToArray with the element type yields a typed BOCliente array in read order. With no rows it
    ' is an empty array.
    Return CType(oLst.ToArray(GetType(BOCliente)), BOCliente())
  End Function

  ''' <summary>
  ''' Counts the clients passing Filtro with a single COUNT(*).
  ''' </summary>
  Public Overloads Shared Function Conta(Filtro As FiltroCliente, Optional ByVal Trans As Object = Nothing) As Integer
    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing
    Dim bWhere As Boolean = False
    Dim nConta As Integer

    If Trans Is Nothing Then
      Try
        oCon = DBControl.GetDBConnection(eDatabases.Producao)
      Catch exc As Exception
        Throw New ApplicationException("Cliente: Erro durante a conexão com o banco de dados. ", exc)
      End Try
    Else
      oCon = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      Using oCmd As New SqlClient.SqlCommand()

        sSQL = New StringBuilder()
        sSQL.Append("SELECT COUNT(*) FROM CLIENTES P ")

        ' Filtro is used here without a Nothing check, so a Nothing filter raises
        ' NullReferenceException inside the Try and comes back as the wrapped load error. The
        ' TIPOS_CLIENTES join is added only when PF or PJ is set, because only those conditions
        ' refer to TC. Being an inner join, it also drops clients whose COD_TIPO_CL has no match.
        If Filtro.PF.HasValue Or Filtro.PJ.HasValue Then
          sSQL.Append("	INNER JOIN TIPOS_CLIENTES TC ON TC.COD_TIPO_CL = P.COD_TIPO_CL ")
        End If

        MontaFiltros(Filtro, sSQL, oCmd, bWhere)

        oCmd.CommandText = sSQL.ToString()
        oCmd.Connection = oCon
        If Trans Is Nothing = False Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

        ' COUNT(*) always returns one integer row, so the scalar is never empty. With no matches
        ' it is zero.
        nConta = CType(oCmd.ExecuteScalar(), Integer)

      End Using

    Catch exc As Exception
      eX = New ApplicationException("Erro durante a carga do data table do Cliente. ", exc)
    End Try

    If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)

    If Not eX Is Nothing Then
      Throw eX
    End If
    Return nConta
  End Function

  ''' <summary>
  ''' Fills a DataTable of name and count pairs from a fixed set of queries. Filtro is never read,
  ''' so every call returns the same summary whatever filter is passed.
  ''' </summary>
  Public Shared Function PesquisaContadores(Filtro As FiltroCliente, Optional ByVal Trans As Object = Nothing, Optional ByVal dTable As DataTable = Nothing) As DataTable
    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing
    Dim oDT As DataTable

    If dTable Is Nothing Then oDT = New DataTable() Else oDT = dTable

    If Trans Is Nothing Then
      Try
        oCon = DBControl.GetDBConnection(eDatabases.Producao)
      Catch exc As Exception
        Throw New ApplicationException("Cliente: Erro durante a conexão com o banco de dados. ", exc)
      End Try
    Else
      oCon = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      Using oCmd As New SqlClient.SqlCommand()

        sSQL = New StringBuilder()
        ' The first block gives one count per client type. Because of the GROUP BY, a type with no
        ' clients produces no row at all, not a zero.
        sSQL.Append(" select 'TIPO CLIENTE: ' + tc.nome as nome, count(*) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")
        ' UNION removes duplicate rows across the blocks, so two groups with identical label and
        ' count appear only once.
        sSQL.Append(" UNION ")
        sSQL.Append(" select 'TIPO CLIENTE: ' + tc.nome + ' ENDEREÇOS: ' as nome, count(E.COD_END ) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        sSQL.Append(" INNER JOIN ENDERECOS E ON E.COD_CLIENTE = C.COD_CLIENTE ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")
        sSQL.Append(" UNION ")
        sSQL.Append(" select 'TIPO CLIENTE: ' + tc.nome + ' TELEFONES: ' as nome, count(T.COD_FONE ) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        sSQL.Append(" INNER JOIN TELEFONES T ON T.COD_CLIENTE = C.COD_CLIENTE ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")
        sSQL.Append("  UNION ")
        sSQL.Append(" select 'TIPO CLIENTE: ' + tc.nome + ' PACIENTES: ' as nome, count(P.COD_PACIENTE ) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        ' Patient counts come from the PACIENTES table of another database, matched on
        ' COD_CLIENTE. The login used must be able to read that database, or the whole query
        ' fails.
        sSQL.Append(" INNER JOIN SAPH_DW.DBO.PACIENTES P ON P.COD_CLIENTE = C.COD_CLIENTE ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")
        sSQL.Append(" UNION ")
        ' These blocks split type-1 clients by whether the first four characters of COD_CLIENTE
        ' equal the fixed text written here. The plain counts have no GROUP BY, so they return one
        ' row even when the count is zero.
        sSQL.Append(" select 'ASSOCIADOS 0048: ' as nome, count(*) as conta from clientes c  ")
        sSQL.Append(" where substring(cod_cliente, 1, 4) = '0048' and cod_tipo_cl = 1 ")
        sSQL.Append(" UNION ")
        sSQL.Append(" select 'ASSOCIADOS 0048: '  + ' ENDEREÇOS: ' as nome, count(E.COD_END ) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        sSQL.Append(" INNER JOIN ENDERECOS E ON E.COD_CLIENTE = C.COD_CLIENTE ")
        sSQL.Append(" where substring(c.cod_cliente, 1, 4) = '0048' and c.cod_tipo_cl = 1 ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")
        sSQL.Append(" UNION ")
        sSQL.Append(" select 'ASSOCIADOS 0048: '  + ' TELEFONES: ' as nome, count(T.COD_FONE  ) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        sSQL.Append(" INNER JOIN TELEFONES T ON T.COD_CLIENTE = C.COD_CLIENTE ")
        sSQL.Append(" where substring(c.cod_cliente, 1, 4) = '0048' and c.cod_tipo_cl = 1 ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")
        sSQL.Append(" UNION ")
        sSQL.Append(" select 'ASSOCIADOS 0048: '  + ' PACIENTES: ' as nome, count(P.COD_PACIENTE  ) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        sSQL.Append(" INNER JOIN SAPH_DW.DBO.PACIENTES P ON P.COD_CLIENTE = C.COD_CLIENTE ")
        sSQL.Append(" where substring(c.cod_cliente, 1, 4) = '0048' and c.cod_tipo_cl = 1 ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")
        sSQL.Append("   UNION ")
        sSQL.Append(" select 'ASSOCIADOS NÃO 0048: ' as nome, count(*) as conta from clientes c  ")
        sSQL.Append(" where substring(cod_cliente, 1, 4) <> '0048' and cod_tipo_cl = 1 ")
        sSQL.Append(" UNION ")
        sSQL.Append(" select 'ASSOCIADOS NÃO 0048: ' + ' ENDEREÇOS: ' as nome, count(E.COD_END ) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        sSQL.Append(" INNER JOIN ENDERECOS E ON E.COD_CLIENTE = C.COD_CLIENTE ")
        sSQL.Append(" where substring(c.cod_cliente, 1, 4) <> '0048' and c.cod_tipo_cl = 1 ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")
        sSQL.Append(" UNION ")
        sSQL.Append(" select 'ASSOCIADOS NÃO 0048: '  + ' TELEFONES: ' as nome, count(T.COD_FONE  ) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        sSQL.Append(" INNER JOIN TELEFONES T ON T.COD_CLIENTE = C.COD_CLIENTE ")
        sSQL.Append(" where substring(c.cod_cliente, 1, 4) <> '0048' and c.cod_tipo_cl = 1 ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")
        sSQL.Append(" UNION ")
        sSQL.Append(" select 'ASSOCIADOS NÃO 0048: '  + ' PACIENTES: ' as nome, count(P.COD_PACIENTE  ) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        sSQL.Append(" INNER JOIN SAPH_DW.DBO.PACIENTES P ON P.COD_CLIENTE = C.COD_CLIENTE ")
        sSQL.Append(" where substring(c.cod_cliente, 1, 4) <> '0048' and c.cod_tipo_cl = 1 ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")
        sSQL.Append(" UNION ")
        ' The last group counts type-1 clients whose DATA_ATUALIZACAO falls in a fixed year
        ' written into the text, with the same breakdown into addresses, phones and patients.
        sSQL.Append(" select 'ASSOCIADOS Atualizados 2012: ' as nome, count(*) as conta  from clientes c  ")
        sSQL.Append(" where datepart(Year, C.data_atualizacao) = '2012' and C.cod_tipo_cl = 1 ")
        sSQL.Append(" UNION ")
        sSQL.Append(" select 'ASSOCIADOS Atualizados 2012: ' + ' ENDEREÇOS: ' as nome, count(E.COD_END ) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        sSQL.Append(" INNER JOIN ENDERECOS E ON E.COD_CLIENTE = C.COD_CLIENTE ")
        sSQL.Append(" where datepart(Year, C.data_atualizacao) = '2012' and C.cod_tipo_cl = 1 ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")
        sSQL.Append(" UNION ")
        sSQL.Append(" select 'ASSOCIADOS Atualizados 2012: '  + ' TELEFONES: ' as nome, count(T.COD_FONE  ) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        sSQL.Append(" INNER JOIN TELEFONES T ON T.COD_CLIENTE = C.COD_CLIENTE ")
        sSQL.Append(" where datepart(Year, C.data_atualizacao) = '2012' and C.cod_tipo_cl = 1 ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")
        sSQL.Append(" UNION ")
        sSQL.Append(" select 'ASSOCIADOS Atualizados 2012: '  + ' PACIENTES: ' as nome, count(P.COD_PACIENTE  ) as conta ")
        sSQL.Append(" from clientes c ")
        sSQL.Append(" inner join tipos_clientes tc on tc.cod_tipo_cl = c.cod_tipo_cl ")
        sSQL.Append(" INNER JOIN SAPH_DW.DBO.PACIENTES P ON P.COD_CLIENTE = C.COD_CLIENTE ")
        sSQL.Append(" where datepart(Year, C.data_atualizacao) = '2012' and C.cod_tipo_cl = 1 ")
        sSQL.Append(" group by tc.nome, tc.cod_tipo_cl ")

        oCmd.CommandText = sSQL.ToString()
        oCmd.Connection = oCon
        If Trans Is Nothing = False Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        Dim oDtAdapter As New SqlClient.SqlDataAdapter(oCmd)

        ' As in the other DataTable loaders, rows are added to the table passed in, if there is
        ' one.
        oDtAdapter.Fill(oDT)

        oDtAdapter.Dispose()


      End Using

    Catch exc As Exception
      eX = New ApplicationException("Erro durante a carga do data table do Cliente. ", exc)
    End Try

    If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)

    If Not eX Is Nothing Then
      Throw eX
    End If
    Return oDT
  End Function
  'Final

  Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BOCliente)
    ' Adds one parameter for every column named in Salva's INSERT and UPDATE texts. Empty strings
    ' and Nothing values are sent as DBNull with an explicit SqlDbType, because DBNull.Value gives
    ' no type for the parameter to take on.
    With oCmd
      ' @COD_CL exists only for a stored object. It feeds the UPDATE's WHERE clause, and the
      ' INSERT text never references it.
      If obj._CodCl Is Nothing = False Then
        .Parameters.AddWithValue("@COD_CL", obj._CodCl.Value)
      End If
      ' An empty string is stored as NULL, not as '', which matches CarregaDR mapping NULL back to
      ' String.Empty.
      If obj._Alergias <> String.Empty Then
        .Parameters.AddWithValue("@ALERGIAS", obj._Alergias)
      Else
        .Parameters.Add("@ALERGIAS", SqlDbType.VarChar)
        .Parameters("@ALERGIAS").Value = DBNull.Value
      End If
      If obj._Altura <> String.Empty Then
        .Parameters.AddWithValue("@ALTURA", obj._Altura)
      Else
        .Parameters.Add("@ALTURA", SqlDbType.VarChar)
        .Parameters("@ALTURA").Value = DBNull.Value
      End If
      If obj._Bandeiras <> String.Empty Then
        .Parameters.AddWithValue("@BANDEIRAS", obj._Bandeiras)
      Else
        ' BANDEIRAS is typed Char when NULL, while the other text columns use VarChar.
        .Parameters.Add("@BANDEIRAS", SqlDbType.Char)
        .Parameters("@BANDEIRAS").Value = DBNull.Value
      End If
      If obj.BandeirasVigencia Is Nothing = False Then
        .Parameters.AddWithValue("@BANDEIRAS_VIGENCIA", obj.BandeirasVigencia.Value)
      Else
        .Parameters.Add("@BANDEIRAS_VIGENCIA", SqlDbType.Bit)
        .Parameters("@BANDEIRAS_VIGENCIA").Value = DBNull.Value
      End If
      If obj.DataInclusao_Band1 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_INCLUSAO_POS_1", obj.DataInclusao_Band1.Value)
      Else
        .Parameters.Add("@DATA_INCLUSAO_POS_1", SqlDbType.DateTime)
        .Parameters("@DATA_INCLUSAO_POS_1").Value = DBNull.Value
      End If
      If obj.DataInclusao_Band2 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_INCLUSAO_POS_2", obj.DataInclusao_Band2.Value)
      Else
        .Parameters.Add("@DATA_INCLUSAO_POS_2", SqlDbType.DateTime)
        .Parameters("@DATA_INCLUSAO_POS_2").Value = DBNull.Value
      End If
      If obj.DataInclusao_Band3 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_INCLUSAO_POS_3", obj.DataInclusao_Band3.Value)
      Else
        .Parameters.Add("@DATA_INCLUSAO_POS_3", SqlDbType.DateTime)
        .Parameters("@DATA_INCLUSAO_POS_3").Value = DBNull.Value
      End If
      If obj.DataInclusao_Band4 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_INCLUSAO_POS_4", obj.DataInclusao_Band4.Value)
      Else
        .Parameters.Add("@DATA_INCLUSAO_POS_4", SqlDbType.DateTime)
        .Parameters("@DATA_INCLUSAO_POS_4").Value = DBNull.Value
      End If
      If obj.DataInclusao_Band5 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_INCLUSAO_POS_5", obj.DataInclusao_Band5.Value)
      Else
        .Parameters.Add("@DATA_INCLUSAO_POS_5", SqlDbType.DateTime)
        .Parameters("@DATA_INCLUSAO_POS_5").Value = DBNull.Value
      End If
      If obj.DataInclusao_Band6 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_INCLUSAO_POS_6", obj.DataInclusao_Band6.Value)
      Else
        .Parameters.Add("@DATA_INCLUSAO_POS_6", SqlDbType.DateTime)
        .Parameters("@DATA_INCLUSAO_POS_6").Value = DBNull.Value
      End If
      If obj.DataInclusao_Band7 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_INCLUSAO_POS_7", obj.DataInclusao_Band7.Value)
      Else
        .Parameters.Add("@DATA_INCLUSAO_POS_7", SqlDbType.DateTime)
        .Parameters("@DATA_INCLUSAO_POS_7").Value = DBNull.Value
      End If
      If obj.DataInclusao_Band8 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_INCLUSAO_POS_8", obj.DataInclusao_Band8.Value)
      Else
        .Parameters.Add("@DATA_INCLUSAO_POS_8", SqlDbType.DateTime)
        .Parameters("@DATA_INCLUSAO_POS_8").Value = DBNull.Value
      End If
      If obj.DataInclusao_Band9 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_INCLUSAO_POS_9", obj.DataInclusao_Band9.Value)
      Else
        .Parameters.Add("@DATA_INCLUSAO_POS_9", SqlDbType.DateTime)
        .Parameters("@DATA_INCLUSAO_POS_9").Value = DBNull.Value
      End If
      If obj.DataInclusao_Band10 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_INCLUSAO_POS_10", obj.DataInclusao_Band10.Value)
      Else
        .Parameters.Add("@DATA_INCLUSAO_POS_10", SqlDbType.DateTime)
        .Parameters("@DATA_INCLUSAO_POS_10").Value = DBNull.Value
      End If
      If obj.DataExclusao_Band1 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_EXCLUSAO_POS_1", obj.DataExclusao_Band1.Value)
      Else
        .Parameters.Add("@DATA_EXCLUSAO_POS_1", SqlDbType.DateTime)
        .Parameters("@DATA_EXCLUSAO_POS_1").Value = DBNull.Value
      End If
      If obj.DataExclusao_Band2 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_EXCLUSAO_POS_2", obj.DataExclusao_Band2.Value)
      Else
        .Parameters.Add("@DATA_EXCLUSAO_POS_2", SqlDbType.DateTime)
        .Parameters("@DATA_EXCLUSAO_POS_2").Value = DBNull.Value
      End If
      If obj.DataExclusao_Band3 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_EXCLUSAO_POS_3", obj.DataExclusao_Band3.Value)
      Else
        .Parameters.Add("@DATA_EXCLUSAO_POS_3", SqlDbType.DateTime)
        .Parameters("@DATA_EXCLUSAO_POS_3").Value = DBNull.Value
      End If
      If obj.DataExclusao_Band4 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_EXCLUSAO_POS_4", obj.DataExclusao_Band4.Value)
      Else
        .Parameters.Add("@DATA_EXCLUSAO_POS_4", SqlDbType.DateTime)
        .Parameters("@DATA_EXCLUSAO_POS_4").Value = DBNull.Value
      End If
      If obj.DataExclusao_Band5 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_EXCLUSAO_POS_5", obj.DataExclusao_Band5.Value)
      Else
        .Parameters.Add("@DATA_EXCLUSAO_POS_5", SqlDbType.DateTime)
        .Parameters("@DATA_EXCLUSAO_POS_5").Value = DBNull.Value
      End If
      If obj.DataExclusao_Band6 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_EXCLUSAO_POS_6", obj.DataExclusao_Band6.Value)
      Else
        .Parameters.Add("@DATA_EXCLUSAO_POS_6", SqlDbType.DateTime)
        .Parameters("@DATA_EXCLUSAO_POS_6").Value = DBNull.Value
      End If
      If obj.DataExclusao_Band7 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_EXCLUSAO_POS_7", obj.DataExclusao_Band7.Value)
      Else
        .Parameters.Add("@DATA_EXCLUSAO_POS_7", SqlDbType.DateTime)
        .Parameters("@DATA_EXCLUSAO_POS_7").Value = DBNull.Value
      End If
      If obj.DataExclusao_Band8 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_EXCLUSAO_POS_8", obj.DataExclusao_Band8.Value)
      Else
        .Parameters.Add("@DATA_EXCLUSAO_POS_8", SqlDbType.DateTime)
        .Parameters("@DATA_EXCLUSAO_POS_8").Value = DBNull.Value
      End If
      If obj.DataExclusao_Band9 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_EXCLUSAO_POS_9", obj.DataExclusao_Band9.Value)
      Else
        .Parameters.Add("@DATA_EXCLUSAO_POS_9", SqlDbType.DateTime)
        .Parameters("@DATA_EXCLUSAO_POS_9").Value = DBNull.Value
      End If
      If obj.DataExclusao_Band10 Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_EXCLUSAO_POS_10", obj.DataExclusao_Band10.Value)
      Else
        .Parameters.Add("@DATA_EXCLUSAO_POS_10", SqlDbType.DateTime)
        .Parameters("@DATA_EXCLUSAO_POS_10").Value = DBNull.Value
      End If
      If obj._Campo1 <> String.Empty Then
        .Parameters.AddWithValue("@CAMPO1", obj._Campo1)
      Else
        .Parameters.Add("@CAMPO1", SqlDbType.VarChar)
        .Parameters("@CAMPO1").Value = DBNull.Value
      End If
      If obj._Campo2 <> String.Empty Then
        .Parameters.AddWithValue("@CAMPO2", obj._Campo2)
      Else
        .Parameters.Add("@CAMPO2", SqlDbType.VarChar)
        .Parameters("@CAMPO2").Value = DBNull.Value
      End If
      If obj._Campo8 <> String.Empty Then
        .Parameters.AddWithValue("@CAMPO8", obj._Campo8)
      Else
        .Parameters.Add("@CAMPO8", SqlDbType.VarChar)
        .Parameters("@CAMPO8").Value = DBNull.Value
      End If
      ' The parameter is named @CAMPO9 while the column is Campo9. Salva's texts use @CAMPO9 in
      ' both the INSERT and the UPDATE.
      If obj._Campo9 <> String.Empty Then
        .Parameters.AddWithValue("@CAMPO9", obj._Campo9)
      Else
        .Parameters.Add("@CAMPO9", SqlDbType.VarChar)
        .Parameters("@CAMPO9").Value = DBNull.Value
      End If
      If obj._Campo10 <> String.Empty Then
        .Parameters.AddWithValue("@CAMPO10", obj._Campo10)
      Else
        .Parameters.Add("@CAMPO10", SqlDbType.VarChar)
        .Parameters("@CAMPO10").Value = DBNull.Value
      End If
      If obj._Campo11 <> String.Empty Then
        .Parameters.AddWithValue("@CAMPO11", obj._Campo11)
      Else
        .Parameters.Add("@CAMPO11", SqlDbType.VarChar)
        .Parameters("@CAMPO11").Value = DBNull.Value
      End If
      If obj._Campo12 <> String.Empty Then
        .Parameters.AddWithValue("@CAMPO12", obj._Campo12)
      Else
        .Parameters.Add("@CAMPO12", SqlDbType.VarChar)
        .Parameters("@CAMPO12").Value = DBNull.Value
      End If
      If obj._Campo3 Is Nothing = False Then
        .Parameters.AddWithValue("@CAMPO3", obj._Campo3.Value)
      Else
        .Parameters.Add("@CAMPO3", SqlDbType.Int)
        .Parameters("@CAMPO3").Value = DBNull.Value
      End If
      If obj._Campo4 Is Nothing = False Then
        .Parameters.AddWithValue("@CAMPO4", obj._Campo4.Value)
      Else
        .Parameters.Add("@CAMPO4", SqlDbType.DateTime)
        .Parameters("@CAMPO4").Value = DBNull.Value
      End If
      If obj._Campo5 Is Nothing = False Then
        .Parameters.AddWithValue("@CAMPO5", obj._Campo5.Value)
      Else
        .Parameters.Add("@CAMPO5", SqlDbType.DateTime)
        .Parameters("@CAMPO5").Value = DBNull.Value
      End If
      If obj._Campo6 Is Nothing = False Then
        .Parameters.AddWithValue("@CAMPO6", obj._Campo6.Value)
      Else
        .Parameters.Add("@CAMPO6", SqlDbType.DateTime)
        .Parameters("@CAMPO6").Value = DBNull.Value
      End If
      If obj._Campo7 Is Nothing = False Then
        .Parameters.AddWithValue("@CAMPO7", obj._Campo7.Value)
      Else
        .Parameters.Add("@CAMPO7", SqlDbType.DateTime)
        .Parameters("@CAMPO7").Value = DBNull.Value
      End If
      If obj._CirurgiasRealizadas <> String.Empty Then
        .Parameters.AddWithValue("@CIRURGIAS_REALIZADAS", obj._CirurgiasRealizadas)
      Else
        .Parameters.Add("@CIRURGIAS_REALIZADAS", SqlDbType.VarChar)
        .Parameters("@CIRURGIAS_REALIZADAS").Value = DBNull.Value
      End If
      If obj._CodCliente <> String.Empty Then
        .Parameters.AddWithValue("@COD_CLIENTE", obj._CodCliente)
      Else
        .Parameters.Add("@COD_CLIENTE", SqlDbType.VarChar)
        .Parameters("@COD_CLIENTE").Value = DBNull.Value
      End If
      If obj._CodTipoCl Is Nothing = False Then
        .Parameters.AddWithValue("@COD_TIPO_CL", obj._CodTipoCl.Value)
      Else
        .Parameters.Add("@COD_TIPO_CL", SqlDbType.Int)
        .Parameters("@COD_TIPO_CL").Value = DBNull.Value
      End If
      If obj._CpfCnpj <> String.Empty Then
        .Parameters.AddWithValue("@CPF_CNPJ", obj._CpfCnpj)
      Else
        .Parameters.Add("@CPF_CNPJ", SqlDbType.VarChar)
        .Parameters("@CPF_CNPJ").Value = DBNull.Value
      End If
      If obj._DataAtualizacao Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_ATUALIZACAO", obj._DataAtualizacao.Value)
      Else
        .Parameters.Add("@DATA_ATUALIZACAO", SqlDbType.DateTime)
        .Parameters("@DATA_ATUALIZACAO").Value = DBNull.Value
      End If
      If obj._DataExclusao Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_EXCLUSAO", obj._DataExclusao.Value)
      Else
        .Parameters.Add("@DATA_EXCLUSAO", SqlDbType.DateTime)
        .Parameters("@DATA_EXCLUSAO").Value = DBNull.Value
      End If
      If obj._DataInclusao Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_INCLUSAO", obj._DataInclusao.Value)
      Else
        .Parameters.Add("@DATA_INCLUSAO", SqlDbType.DateTime)
        .Parameters("@DATA_INCLUSAO").Value = DBNull.Value
      End If
      If obj._DataNasc Is Nothing = False Then
        .Parameters.AddWithValue("@DATA_NASC", obj._DataNasc.Value)
      Else
        .Parameters.Add("@DATA_NASC", SqlDbType.DateTime)
        .Parameters("@DATA_NASC").Value = DBNull.Value
      End If
      If obj._Doencas <> String.Empty Then
        .Parameters.AddWithValue("@DOENCAS", obj._Doencas)
      Else
        .Parameters.Add("@DOENCAS", SqlDbType.VarChar)
        .Parameters("@DOENCAS").Value = DBNull.Value
      End If
      If obj._EstCivil <> String.Empty Then
        .Parameters.AddWithValue("@EST_CIVIL", obj._EstCivil)
      Else
        .Parameters.Add("@EST_CIVIL", SqlDbType.VarChar)
        .Parameters("@EST_CIVIL").Value = DBNull.Value
      End If
      If obj._FiliacaoMae <> String.Empty Then
        .Parameters.AddWithValue("@FILIACAO_MAE", obj._FiliacaoMae)
      Else
        .Parameters.Add("@FILIACAO_MAE", SqlDbType.VarChar)
        .Parameters("@FILIACAO_MAE").Value = DBNull.Value
      End If
      If obj._FiliacaoPai <> String.Empty Then
        .Parameters.AddWithValue("@FILIACAO_PAI", obj._FiliacaoPai)
      Else
        .Parameters.Add("@FILIACAO_PAI", SqlDbType.VarChar)
        .Parameters("@FILIACAO_PAI").Value = DBNull.Value
      End If
      If obj._HospitaisAtendimento <> String.Empty Then
        .Parameters.AddWithValue("@HOSPITAIS_ATENDIMENTO", obj._HospitaisAtendimento)
      Else
        .Parameters.Add("@HOSPITAIS_ATENDIMENTO", SqlDbType.VarChar)
        .Parameters("@HOSPITAIS_ATENDIMENTO").Value = DBNull.Value
      End If
      If obj._Hospitalizacao <> String.Empty Then
        .Parameters.AddWithValue("@HOSPITALIZACAO", obj._Hospitalizacao)
      Else
        .Parameters.Add("@HOSPITALIZACAO", SqlDbType.VarChar)
        .Parameters("@HOSPITALIZACAO").Value = DBNull.Value
      End If
      If obj._MedicamentosUso <> String.Empty Then
        .Parameters.AddWithValue("@MEDICAMENTOS_USO", obj._MedicamentosUso)
      Else
        .Parameters.Add("@MEDICAMENTOS_USO", SqlDbType.VarChar)
        .Parameters("@MEDICAMENTOS_USO").Value = DBNull.Value
      End If
      If obj._MedicosAtendimento <> String.Empty Then
        .Parameters.AddWithValue("@MEDICOS_ATENDIMENTO", obj._MedicosAtendimento)
      Else
        .Parameters.Add("@MEDICOS_ATENDIMENTO", SqlDbType.VarChar)
        .Parameters("@MEDICOS_ATENDIMENTO").Value = DBNull.Value
      End If
      If obj._Nome <> String.Empty Then
        .Parameters.AddWithValue("@NOME", obj._Nome)
      Else
        .Parameters.Add("@NOME", SqlDbType.VarChar)
        .Parameters("@NOME").Value = DBNull.Value
      End If
      If obj._NomeAlt <> String.Empty Then
        .Parameters.AddWithValue("@NOME_ALT", obj._NomeAlt)
      Else
        .Parameters.Add("@NOME_ALT", SqlDbType.VarChar)
        .Parameters("@NOME_ALT").Value = DBNull.Value
      End If
      If obj._NroVidas Is Nothing = False Then
        .Parameters.AddWithValue("@NRO_VIDAS", obj._NroVidas.Value)
      Else
        .Parameters.Add("@NRO_VIDAS", SqlDbType.Int)
        .Parameters("@NRO_VIDAS").Value = DBNull.Value
      End If
      If obj._Peso <> String.Empty Then
        .Parameters.AddWithValue("@PESO", obj._Peso)
      Else
        .Parameters.Add("@PESO", SqlDbType.VarChar)
        .Parameters("@PESO").Value = DBNull.Value
      End If
      If obj._Profissao <> String.Empty Then
        .Parameters.AddWithValue("@PROFISSAO", obj._Profissao)
      Else
        .Parameters.Add("@PROFISSAO", SqlDbType.VarChar)
        .Parameters("@PROFISSAO").Value = DBNull.Value
      End If
      If obj._Religiao <> String.Empty Then
        .Parameters.AddWithValue("@RELIGIAO", obj._Religiao)
      Else
        .Parameters.Add("@RELIGIAO", SqlDbType.VarChar)
        .Parameters("@RELIGIAO").Value = DBNull.Value
      End If
      If obj._Sexo <> String.Empty Then
        .Parameters.AddWithValue("@SEXO", obj._Sexo)
      Else
        .Parameters.Add("@SEXO", SqlDbType.VarChar)
        .Parameters("@SEXO").Value = DBNull.Value
      End If
      If obj._CodSingular Is Nothing = False Then
        .Parameters.AddWithValue("@COD_SINGULAR", obj._CodSingular.Value)
      Else
        .Parameters.Add("@COD_SINGULAR", SqlDbType.Int)
        .Parameters("@COD_SINGULAR").Value = DBNull.Value
      End If

    End With
  End Sub
  ''' <summary>
  ''' Lists, ordered by CAMPO9, the clients of one singular that count as active at the end of a
  ''' given month, using the FESCAtivoTransportePeriodo test in MontaFiltros. It always uses its own
  ''' production connection and takes no transaction.
  ''' </summary>
  Public Shared Function CarregaTabelaPrecos(periodo As String, CodSingular As Integer) As DataTable
    Dim oCon As SqlClient.SqlConnection = Nothing
    Dim sSQL As StringBuilder
    Dim eX As ApplicationException = Nothing
    Dim oDT As New DataTable()
    Dim bWhere As Boolean = False
    Dim filtro As New FiltroCliente
    With filtro
      ' periodo must start with four year digits followed by two month digits. A shorter or
      ' non-numeric string makes Substring or CInt throw here, before any connection is opened and
      ' without being wrapped. Any valid day of the month works, since MontaFiltros keeps only the
      ' year and month.
      .FESCAtivoTransportePeriodo = New DateTime(CInt(periodo.Substring(0, 4)), CInt(periodo.Substring(4, 2)), 1)
      .CodSingular = CodSingular
    End With

    Try
      ' A connection failure is wrapped in a fixed message. The filter has already been built at
      ' this point, but nothing needs releasing.
      oCon = DBControl.GetDBConnection(eDatabases.Producao)
    Catch exc As Exception
      Throw New ApplicationException("Cliente: Erro durante a conexão com o banco de dados. ", exc)
    End Try

    Try
      Using oCmd As New SqlClient.SqlCommand()

        sSQL = New StringBuilder()
        sSQL.Append(" SELECT ")

        ' The selected columns include the inclusion dates of positions 5, 6 and 7, the same
        ' positions the period test checks in per-position mode.
        sSQL.Append(" P.COD_CLIENTE,")
        sSQL.Append(" P.BANDEIRAS ")
        sSQL.Append(" ,P.BANDEIRAS_VIGENCIA ")
        sSQL.Append(" ,P.CAMPO4 ")
        sSQL.Append(" ,P.CAMPO9 ")
        sSQL.Append(" ,P.DATA_INCLUSAO")
        sSQL.Append(" ,P.DATA_INCLUSAO_POS_5")
        sSQL.Append(" ,P.DATA_INCLUSAO_POS_6")
        sSQL.Append(" ,P.DATA_INCLUSAO_POS_7")
        sSQL.Append(" FROM     clientes p ")

        ' The filter always has a period and a singular, so MontaFiltros always writes a WHERE
        ' clause here, and the ORDER BY follows its last condition.
        MontaFiltros(filtro, sSQL, oCmd, bWhere)
        sSQL.Append("order by p.campo9 ")

        oCmd.CommandText = sSQL.ToString()
        oCmd.Connection = oCon

        Dim oDtAdapter As New SqlClient.SqlDataAdapter(oCmd)

        oDtAdapter.Fill(oDT)

        oDtAdapter.Dispose()

      End Using

    Catch exc As Exception
      eX = New ApplicationException("Erro durante a carga do data table do Cliente. ", exc)
    End Try

    ' The release is not guarded by a Trans check, because this method always opens its own
    ' connection.
    DBControl.ReleaseDBConnection(oCon)

    If Not eX Is Nothing Then
      Throw eX
    End If
    Return oDT
  End Function
End Class
