' Loads, lists, counts, saves and deletes rows of the CONDUTAS table for BOConduta objects through
' SqlClient commands. Each public method takes a connection from DBControl or borrows the one of
' the caller's transaction. It then builds parameterized SQL, runs it, releases the connection
' only when it opened it, and rethrows failures wrapped in an ApplicationException. SqlSelect
' supplies the shared column list, MontaFiltros appends WHERE conditions from a FiltroConduta, and
' CarregaDR copies one reader row into a BOConduta. Salva and Remove write CONDUTAS and then a
' second CONDUTAS table named from DBControl.UserDW, both in one transaction, and Salva checks
' TSTAMP for optimistic concurrency.
Imports System.Text
Imports TeldeRex

''' <summary>
''' All data access goes through Shared methods, so callers need no instance; BOConduta state moves
''' in and out only through parameters.
''' </summary>
Public Class DBConduta

  Friend BOConduta As Object

#Region " Métodos Públicos "

  ''' <summary>
  ''' Loads one row by COD_CONDUTA into obj and returns True when found. When no row matches, obj is
  ''' left untouched and False is returned. With Trans, the query runs on that transaction's
  ''' connection and the connection is not released here. Without Trans, obj must not be Nothing,
  ''' because obj.CurrentDB picks the database.
  ''' </summary>
  Public Shared Function Carrega( _
    ByRef obj As BOConduta, _
    ByVal CodConduta As Integer, _
    Optional ByVal Trans As Object = Nothing _
  ) As Boolean

    Dim cn As SqlClient.SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oErro As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bCarregado As Boolean = False

    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch excConn As Exception
        ' A connection failure is rethrown at once, since there is nothing to release yet.
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCONDUTASSingular")), excConn)
      End Try
    Else
      ' Trans is typed Object, so .Connection is late-bound; the value must be a SqlTransaction,
      ' as the CType below also requires.
      cn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      '.:. Monta query SQL
      sql = New StringBuilder
      sql.Append(SqlSelect())
      ' SqlSelect ends with "FROM CONDUTAS P " and a trailing space, so the WHERE clause can be
      ' appended directly and P is the alias it refers to.
      sql.Append("WHERE  P.COD_CONDUTA = @COD_CONDUTA ")

      Using cmd As New SqlClient.SqlCommand(sql.ToString, cn)
        '.:. Monta parametro SqlCommand
        cmd.Parameters.AddWithValue("@COD_CONDUTA", CodConduta)
        If Trans IsNot Nothing Then
          ' SqlClient refuses to run a command on a connection with a pending transaction unless
          ' the command is enlisted in it.
          cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        End If

        '.:. Executa o DataReader
        dr = cmd.ExecuteReader
        '.:. Se encontrou o registro, fassa a carga
        If dr.Read Then
          bCarregado = True
          ' Only the first row is copied; any further rows are ignored.
          CarregaDR(dr, obj)
        End If
        dr.Close()
      End Using

    Catch ex As Exception
      ' Depending on where the failure happened, dr may be Nothing or still open. The error is
      ' kept in oErro rather than thrown, so the connection is released first.
      DBControl.FechaDataReader(dr)
      oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCONDUTASSingular")), ex)

    End Try
    ' The connection is released on both success and failure, and only when this method opened it.
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If
    If oErro IsNot Nothing Then
      Throw oErro
    End If

    Return bCarregado
  End Function

  ''' <summary>
  ''' Follows the same flow as Carrega but matches P.NOME by equality, unlike the LIKE used by
  ''' MontaFiltros. The result is the Boolean bCarregado returned as Object, True when a row was
  ''' copied into obj.
  ''' </summary>
  Public Shared Function CarregaAK1( _
    ByRef obj As BOConduta, _
    ByVal Nome As String, _
    Optional ByVal Trans As Object = Nothing _
  ) As Object

    Dim cn As SqlClient.SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oErro As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bCarregado As Boolean = False

    If Trans Is Nothing Then
      Try
        ' Opens the database given by obj.CurrentDB, as Carrega does.
        cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch excConn As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCONDUTASSingular")), excConn)
      End Try
    Else
      cn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      Using cmd As New SqlClient.SqlCommand
        '.:. Monta query SQL
        sql = New StringBuilder
        sql.Append(SqlSelect())
        sql.Append("WHERE  P.NOME = @NOME ")

        '.:. Monta parametro SqlCommand
        cmd.Parameters.AddWithValue("@NOME", Nome)
        cmd.CommandText = sql.ToString
        cmd.Connection = cn
        If Trans IsNot Nothing Then
          cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        End If

        '.:. Executa o DataReader
        dr = cmd.ExecuteReader
        '.:. Se encontrou o registro, fassa a carga
        If dr.Read Then
          bCarregado = True
          CarregaDR(dr, obj)
        End If
        dr.Close()
        ' After Close, dr is cleared, so a failure past this point hands Nothing to
        ' FechaDataReader instead of a closed reader.
        dr = Nothing

      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabCONDUTASSingular")), ex)
    End Try
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If
    If oErro IsNot Nothing Then
      Throw oErro
    End If

    Return bCarregado
  End Function

  ''' <summary>
  ''' Refills oList.Items with one SyleNia.ListItem per matching row, sorted by NOME, leaving out
  ''' codes listed in oExceptionList. Both lists are late-bound and need an Items collection. The
  ''' default nMaxReg of Nothing is 0 for Integer, so no TOP limit is added. UseDB chooses the
  ''' database only when no transaction is passed.
  ''' </summary>
  Public Shared Sub CarregaListaAK1Excecao( _
  ByVal oList As Object, _
  ByVal Filtro As FiltroConduta, _
  Optional ByVal oExceptionList As Object = Nothing, _
  Optional ByVal nMaxReg As Integer = Nothing, _
  Optional Trans As Object = Nothing, _
  Optional ByVal UseDB As eDatabases = eDatabases.Producao _
  )

    Dim cn As SqlClient.SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oErro As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bWhere As Boolean = False

    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(UseDB)
      Catch excConn As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCONDUTASSingular")), excConn)
      End Try
    Else
      cn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      Using cmd As New SqlClient.SqlCommand
        '.:. Monta query SQL
        sql = New StringBuilder
        sql.Append("SELECT	")
        If nMaxReg > 0 Then
          ' For example, nMaxReg = 50 makes the query start "SELECT TOP 50 COD_CONDUTA, NOME".
          sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
        End If
        ' Ordinal 0 is COD_CONDUTA and ordinal 1 is NOME; ORDER BY 2 and the ListItem construction
        ' below rely on this order.
        sql.Append("COD_CONDUTA, NOME ")
        sql.Append("FROM	CONDUTAS AS P ")
        '.:. Monta Filtro
        MontaFiltros(Filtro, sql, cmd, bWhere)

        ' bWhere comes back from MontaFiltros True if it already wrote WHERE, so this clause is
        ' joined with AND in that case.
        If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
          If Not bWhere Then
            sql.Append(" WHERE ")
            bWhere = True
          Else
            sql.Append(" AND ")
          End If
          sql.Append(" COD_CONDUTA NOT IN ( ")
          Dim sValidLES_Sem As New StringBuilder
          Dim item As SyleNia.ListItem
          Dim nExcecao As Integer = 0
          ' Each excluded value becomes its own parameter. Three items give "COD_CONDUTA NOT IN (
          ' @CodExcecao0,@CodExcecao1,@CodExcecao2 )". Items are typed as SyleNia.ListItem, so the
          ' list must hold those.
          For Each item In oExceptionList.Items
            If sValidLES_Sem.Length > 0 Then sValidLES_Sem.Append(",")
            sValidLES_Sem.AppendFormat("@CodExcecao{0}", nExcecao)
            cmd.Parameters.AddWithValue(String.Format("@CodExcecao{0}", nExcecao), item.Value)
            nExcecao += 1
          Next
          sql.Append(sValidLES_Sem.ToString)
          sql.Append(" ) ")
        End If

        ' Sorts by the second selected column, NOME.
        sql.Append("ORDER BY 2 ")

        '.:. Monta parametro SqlCommand
        cmd.CommandText = sql.ToString
        cmd.Connection = cn
        If Trans IsNot Nothing Then
          cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        End If

        '.:. Executa o DataReader
        dr = cmd.ExecuteReader
        ' Items are cleared only after ExecuteReader succeeded, so a failing query leaves the list
        ' as it was; a failure while reading leaves it partly filled.
        oList.Items.Clear()
        '.:. Se encontrou o registro, faz a carga
        While dr.Read
          ' The ListItem gets CStr of NOME as its first argument and CStr of COD_CONDUTA as its
          ' second.
          oList.Items.Add(New SyleNia.ListItem(CStr(dr(1)), CStr(dr(0))))
        End While
        dr.Close()
        dr = Nothing

      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabCONDUTASPlural")), ex)
    End Try
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If
    If oErro IsNot Nothing Then
      Throw oErro
    End If

  End Sub

  ''' <summary>
  ''' Returns every row matching Filtro as a BOConduta array, capped at nMaxReg when it is positive.
  ''' Without Trans it always uses the Producao database. Its error messages are fixed Portuguese
  ''' strings instead of ML.Valor lookups. There is no ORDER BY, so row order is whatever the server
  ''' returns.
  ''' </summary>
  Public Shared Function CarregaArray( _
    ByVal Filtro As FiltroConduta, _
    Optional ByVal nMaxReg As Integer = Nothing, _
    Optional ByVal Trans As Object = Nothing _
  ) As BOConduta()

    Dim cn As SqlClient.SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oErro As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim oArrList As New ArrayList
    Dim obj As BOConduta

    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(eDatabases.Producao)
      Catch excConn As Exception
        Throw New ApplicationException("Condutas: Erro durante a conexão com o banco de dados. ", excConn)
      End Try
    Else
      cn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      Using cmd As New SqlClient.SqlCommand
        '.:. Monta query SQL
        sql = New StringBuilder
        sql.Append(SqlSelect())
        If nMaxReg > 0 Then
          sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If

        '.:. Monta Filtro
        MontaFiltros(Filtro, sql, cmd, bWhere)

        '.:. Monta parametro SqlCommand
        cmd.CommandText = sql.ToString
        cmd.Connection = cn
        If Trans IsNot Nothing Then
          cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        End If

        '.:. Executa o DataReader
        dr = cmd.ExecuteReader
        '.:. Se encontrou o registro, faz a carga
        While dr.Read
          ' A new instance per row keeps the array elements independent of each other.
          obj = New BOConduta
          CarregaDR(dr, obj)
          oArrList.Add(obj)
        End While
        dr.Close()
        dr = Nothing

      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      oErro = New ApplicationException("Erro durante a carga do array de condutas. ", ex)
    End Try
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If
    If oErro IsNot Nothing Then
      Throw oErro
    End If

    ' Zero rows give an empty BOConduta array, not Nothing.
    Return oArrList.ToArray(GetType(BOConduta))
  End Function


  ''' <summary>
  ''' Writes into oDados the number of rows matching oFiltro and the highest TSTAMP among them, read
  ''' in its INT form. oDados must already exist, since only its fields are assigned.
  ''' </summary>
  Public Shared Sub InfoDados( _
    ByRef oDados As CacheInfoDados, _
    ByVal oFiltro As FiltroConduta, _
    Optional ByVal Trans As Object = Nothing, _
    Optional ByVal UseDB As eDatabases = eDatabases.Producao _
    )

    Dim cn As SqlClient.SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oErro As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bWhere As Boolean = False

    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(UseDB)
      Catch excConn As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCONDUTASSingular")), excConn)
      End Try
    Else
      cn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      Using cmd As New SqlClient.SqlCommand
        '.:. Monta query SQL
        sql = New StringBuilder
        sql.Append("SELECT	")
        sql.Append("COUNT(*) CONTA,   ")
        ' COUNT of zero rows is 0, but MAX of zero rows is NULL, which is why MAX_TS gets a DBNull
        ' check below.
        sql.Append("CAST(MAX( P.[TSTAMP]) AS INT ) MAX_TS ")
        sql.Append("FROM	CONDUTAS AS P ")

        '.:. Monta Filtro
        MontaFiltros(oFiltro, sql, cmd, bWhere)

        '.:. Monta parametro SqlCommand
        cmd.CommandText = sql.ToString
        cmd.Connection = cn
        If Trans IsNot Nothing Then
          cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        End If

        '.:. Executa o DataReader
        dr = cmd.ExecuteReader
        '.:. Se encontrou o registro, faz a carga
        If dr.Read Then
          ' An aggregate without GROUP BY returns exactly one row, so Read succeeds whenever the
          ' query ran.
          If dr("CONTA") IsNot DBNull.Value Then oDados.nConta = CInt(dr("CONTA"))
          If dr("MAX_TS") IsNot DBNull.Value Then
            oDados.nMaxTS = CType(dr("MAX_TS"), Integer?)
          Else
            ' With no matching rows, the result is nConta = 0 and nMaxTS = Nothing.
            oDados.nMaxTS = Nothing
          End If
        End If
        dr.Close()
        dr = Nothing

      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCONDUTASPlural")), ex)
    End Try
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If
    If oErro IsNot Nothing Then
      Throw oErro
    End If

  End Sub

#End Region

#Region " Métodos Privados "

  Protected Shared Sub MontaFiltros( _
    ByVal Filtro As FiltroConduta, _
    ByRef sb As StringBuilder, _
    ByRef oCmd As SqlClient.SqlCommand, _
    ByRef bWhere As Boolean _
  )
    ' A Nothing filter adds no condition and leaves bWhere unchanged.
    If Filtro Is Nothing Then Exit Sub

    If Filtro.Ativo.HasValue Then
      If Not bWhere Then
        sb.Append(" WHERE ")
        bWhere = True
      Else
        sb.Append(" AND ")
      End If
      sb.Append("	P.ATIVO = @Ativo ")
      oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
    End If
    If Filtro.CodConduta.HasValue Then
      If Not bWhere Then
        sb.Append(" WHERE ")
        bWhere = True
      Else
        sb.Append(" AND ")
      End If
      sb.Append("	P.COD_CONDUTA = @CodConduta ")
      oCmd.Parameters.AddWithValue("@CodConduta", Filtro.CodConduta.Value)
    End If
    If Filtro.CodCondutaI.HasValue Then
      If Not bWhere Then
        sb.Append(" WHERE ")
        bWhere = True
      Else
        sb.Append(" AND ")
      End If
      sb.Append("	P.COD_CONDUTA >= @CodCondutaI ")
      oCmd.Parameters.AddWithValue("@CodCondutaI", Filtro.CodCondutaI.Value)
    End If
    If Filtro.CodCondutaF.HasValue Then
      If Not bWhere Then
        sb.Append(" WHERE ")
        bWhere = True
      Else
        sb.Append(" AND ")
      End If
      sb.Append("	P.COD_CONDUTA <= @CodCondutaF ")
      oCmd.Parameters.AddWithValue("@CodCondutaF", Filtro.CodCondutaF.Value)
    End If
    ' In VB, comparing Nothing with String.Empty gives equality, so both Nothing and "" skip this
    ' filter. The value goes to LIKE unchanged, so wildcards such as % must be part of it; without
    ' them the match is exact.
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
    If Filtro.UrlHelp <> String.Empty Then
      If Not bWhere Then
        sb.Append(" WHERE ")
        bWhere = True
      Else
        sb.Append(" AND ")
      End If
      sb.Append("	P.URL_HELP LIKE @UrlHelp ")
      oCmd.Parameters.AddWithValue("@UrlHelp", Filtro.UrlHelp)
    End If
    If Not String.IsNullOrEmpty(Filtro.sListaCodConduta) Then
      If Not bWhere Then
        sb.Append(" WHERE ")
        bWhere = True
      Else
        sb.Append(" AND ")
      End If
      ' For example, "3, 7" splits into "3" and " 7", which are trimmed to "3" and "7". This gives
      ' "P.COD_CONDUTA IN (@ListaCodConduta0,@ListaCodConduta1)", with the codes sent as strings.
      Dim aCodigos() As String = Filtro.sListaCodConduta.Split(","c)
      Dim sParametros As New StringBuilder
      For nIdx As Integer = 0 To aCodigos.Length - 1
        If sParametros.Length > 0 Then sParametros.Append(",")
        sParametros.AppendFormat("@ListaCodConduta{0}", nIdx)
        oCmd.Parameters.AddWithValue(String.Format("@ListaCodConduta{0}", nIdx), aCodigos(nIdx).Trim)
      Next
      sb.AppendFormat("	P.COD_CONDUTA IN ({0}) ", sParametros.ToString)
    End If
  End Sub

  ''' <summary>
  ''' Builds the column list shared by Carrega, CarregaAK1 and CarregaArray. CarregaDR reads these
  ''' columns by name, so a column changed here must change there too. The text stops after "FROM
  ''' CONDUTAS P " so callers can append WHERE or TOP edits.
  ''' </summary>
  Protected Shared Function SqlSelect() As String
    Dim sql As New StringBuilder
    sql.Append("SELECT	ATIVO ")
    sql.Append("	,COD_CONDUTA ")
    sql.Append("	,NOME ")
    ' The rowversion is cast to INT so it fits the Integer? field _Tstamp. Salva compares it in this
    ' INT form for the concurrency check.
    sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
    sql.Append("	,URL_HELP ")
    sql.Append("FROM	CONDUTAS P ")
    Return sql.ToString
  End Function

  ''' <summary>
  ''' Copies the reader's current row into obj; the reader must already be positioned by Read. Every
  ''' field is assigned: NULL becomes Nothing for nullable values and String.Empty for strings.
  ''' Because of this, a reused obj keeps no stale values.
  ''' </summary>
  Protected Shared Sub CarregaDR( _
    ByVal oDR As SqlClient.SqlDataReader, _
    ByRef obj As BOConduta _
  )
    If oDR("ATIVO") IsNot DBNull.Value Then obj._Ativo = CType(oDR("ATIVO"), Boolean?) Else obj._Ativo = Nothing
    If oDR("COD_CONDUTA") IsNot DBNull.Value Then obj._CodConduta = CType(oDR("COD_CONDUTA"), Integer?) Else obj._CodConduta = Nothing
    If oDR("NOME") IsNot DBNull.Value Then obj._Nome = CStr(oDR("NOME")) Else obj._Nome = String.Empty
    If oDR("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = CType(oDR("TSTAMP"), Integer?) Else obj._Tstamp = Nothing
    If oDR("URL_HELP") IsNot DBNull.Value Then obj._UrlHelp = CStr(oDR("URL_HELP")) Else obj._UrlHelp = String.Empty
  End Sub

#End Region
#Region " Métodos de Gravação "

  ''' <summary>
  ''' Inserts when obj._CodConduta has no value, otherwise updates under the TSTAMP check. It then
  ''' writes the same values to the second CONDUTAS table and reads the stored TSTAMP back into obj.
  ''' Without Trans it opens, commits or rolls back its own transaction. With Trans, committing or
  ''' rolling back is left to the caller, and obj._CodConduta is not reset on failure.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOConduta, Optional ByVal Trans As Object = Nothing)
    Dim cn As SqlClient.SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oErro As ApplicationException = Nothing
    Dim boTransExterna As Boolean
    Dim boNovoRegistro As Boolean
    If Trans Is Nothing Then
      boTransExterna = False
      Try
        cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch excConn As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCONDUTASSingular")), excConn)
      End Try
    Else
      boTransExterna = True
      cn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      ' Assigning Trans here means the code below can treat both cases alike, with Trans always
      ' set.
      If Not boTransExterna Then Trans = cn.BeginTransaction()

      '.:. Cria Command
      Using cmd As New SqlClient.SqlCommand
        cmd.Connection = cn
        cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

        If DBControl.UtilizarLinkServer Then
          ' SQL Server requires XACT_ABORT ON for data changes through a linked server inside a
          ' transaction. It also makes a statement error roll back the whole transaction.
          cmd.CommandText = "SET XACT_ABORT ON"
          cmd.ExecuteNonQuery()
        End If

        '.:. Gera comando SQL
        sql = New StringBuilder
        Dim sTabela As String
        With cmd
          ' No key means the row was never stored. The identity column supplies COD_CONDUTA, so
          ' the INSERT does not list it.
          If Not obj._CodConduta.HasValue Then
            boNovoRegistro = True
            sql.Append("INSERT INTO CONDUTAS( ")
            sql.Append("	ATIVO ")
            sql.Append("	,NOME ")
            sql.Append("	,URL_HELP ")
            sql.Append(") VALUES ( ")
            sql.Append("	@ATIVO ")
            sql.Append("	,@NOME ")
            sql.Append("	,@URL_HELP ")
            sql.Append(") ")
          Else
            sql.Append("UPDATE CONDUTAS SET ")
            sql.Append("	ATIVO = @ATIVO ")
            sql.Append("	,NOME = @NOME ")
            sql.Append("	,URL_HELP = @URL_HELP ")
            sql.Append("WHERE	COD_CONDUTA = @COD_CONDUTA ")
            ' Optimistic concurrency check. The row is updated only if its TSTAMP still equals the
            ' value read at load time. The column is cast to INT because SqlSelect hands it out
            ' as INT. If someone else saved in between, no row matches and the check below reports
            ' it.
            sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
          End If
          ParametrosSqlCommand(cmd, obj)

          .CommandText = sql.ToString
          ' Zero affected rows on UPDATE means the key is gone or TSTAMP changed. Exit Try skips
          ' the rest, Finally releases the connection, and oErro is thrown after End Try. With an
          ' external Trans nothing is rolled back here.
          If .ExecuteNonQuery = 0 Then
            oErro = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabCONDUTASSingular")))
            If Not boTransExterna Then
              Trans.Rollback()
              Trans.Dispose()
              Trans = Nothing
            End If
            Exit Try
          End If

        End With
        '.:. Verifica se tem replicação
        If DBControl.UtilizarLinkServer Then
          ' The four-part name reaches the table through the SAPH_Historico linked server.
          ' Otherwise it uses a three-part name in the database named by DBControl.UserDW.
          sTabela = String.Format("SAPH_Historico.{0}.dbo.CONDUTAS", DBControl.UserDW)
        Else
          sTabela = String.Format("{0}.dbo.CONDUTAS", DBControl.UserDW)
        End If

        sql = New StringBuilder
        If boNovoRegistro Then
          ' Clearing lets ParametrosSqlCommand add the full set again, now with @COD_CONDUTA,
          ' without repeating parameter names.
          cmd.Parameters.Clear()
          ' @@IDENTITY gives the last identity value made on this session, read on the same
          ' connection and transaction right after the INSERT.
          cmd.CommandText = "SELECT @@IDENTITY"
          ' obj now holds the new key, which is why the failure paths reset _CodConduta to Nothing
          ' for new records.
          obj._CodConduta = CInt(cmd.ExecuteScalar())

          ' COD_CONDUTA is listed explicitly so both tables share the same key.
          sql.Append(String.Format("INSERT INTO {0}(ATIVO, COD_CONDUTA, NOME, URL_HELP ", sTabela))
          sql.Append(") VALUES ( ")
          sql.Append("	@ATIVO ")
          sql.Append("	,@COD_CONDUTA ")
          sql.Append("	,@NOME ")
          sql.Append("	,@URL_HELP ")
          sql.Append(") ")
        Else
          ' The second table is updated by key alone; the TSTAMP check applies only to the main
          ' table.
          cmd.Parameters.Clear()
          sql.Append(String.Format("UPDATE {0} SET ", sTabela))
          sql.Append("	ATIVO = @ATIVO ")
          sql.Append("	,NOME = @NOME ")
          sql.Append("	,URL_HELP = @URL_HELP ")
          sql.Append("WHERE	COD_CONDUTA = @COD_CONDUTA ")
        End If
        ParametrosSqlCommand(cmd, obj)
        cmd.CommandText = sql.ToString
        ' If no row changes here, for example because the second table lacks the key, the same
        ' data-changed error is raised. With an own transaction the main-table change is also
        ' rolled back.
        If cmd.ExecuteNonQuery = 0 Then
          oErro = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabCONDUTASSingular")))
          If Not boTransExterna Then
            If boNovoRegistro Then obj._CodConduta = Nothing
            Trans.Rollback()
            Trans.Dispose()
            Trans = Nothing
          End If
          Exit Try
        End If

        ' The stored TSTAMP is read back, so a later Salva on this instance sends the current value.
        cmd.Parameters.Clear()
        cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CONDUTAS WHERE COD_CONDUTA = @COD_CONDUTA"
        cmd.Parameters.AddWithValue("@COD_CONDUTA", obj._CodConduta.Value)
        obj._Tstamp = CInt(cmd.ExecuteScalar())

      End Using

      If Not boTransExterna Then
        ' The commit happens only after the main write, the second write and the TSTAMP read-back
        ' have all succeeded.
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch excSQL As SqlClient.SqlException
      ' Errors numbered SQL_CHAVE_DUPLICADA or SQL_CHAVE_INDICE_DUPLICADA get a message built from
      ' WErroJaCadastradoF and the NOME column label. Any other SQL error gets the generic save
      ' message.
      Select Case excSQL.Number
        Case SQL_CHAVE_DUPLICADA, SQL_CHAVE_INDICE_DUPLICADA
          oErro = New ApplicationException( _
          String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabCONDUTASSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmCondutasColNOME"))), excSQL)
        Case Else
          oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabCONDUTASSingular")), excSQL)
      End Select
      If Not boTransExterna AndAlso Trans IsNot Nothing Then
        If boNovoRegistro Then obj._CodConduta = Nothing
        ' SqlTransaction.Connection is Nothing once the transaction has already ended, for
        ' instance after a server-side rollback. Calling Rollback then would throw and hide the
        ' real error.
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      ' Throwing inside Catch still runs Finally, so the connection is released first.
      Throw oErro

    Catch ex As Exception
      oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabCONDUTASSingular")), ex)
      If Not boTransExterna AndAlso Trans IsNot Nothing Then
        If boNovoRegistro Then obj._CodConduta = Nothing
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw oErro

    Finally
      If Not boTransExterna Then
        DBControl.ReleaseDBConnection(cn)
      End If

    End Try
    ' Only the Exit Try paths reach this point with an error, and both of them set oErro.
    If oErro IsNot Nothing Then
      Throw oErro
    End If
  End Sub

  ''' <summary>
  ''' Deletes the key from CONDUTAS and then from the second CONDUTAS table in one transaction;
  ''' obj._CodConduta must have a value. Affected row counts are not checked, so a key that no
  ''' longer exists ends without error. Errors are kept in oErro and thrown after the connection is
  ''' released.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOConduta, Optional ByVal Trans As Object = Nothing)
    Dim cn As SqlClient.SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oErro As ApplicationException = Nothing
    Dim boTransExterna As Boolean

    If Trans Is Nothing Then
      boTransExterna = False
      Try
        cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch excConn As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCONDUTASSingular")), excConn)
      End Try
    Else
      boTransExterna = True
      cn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If

    Try
      If Not boTransExterna Then Trans = cn.BeginTransaction()
      Using cmd As New SqlClient.SqlCommand
        cmd.Connection = cn
        cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

        With cmd
          If DBControl.UtilizarLinkServer Then
            cmd.CommandText = "SET XACT_ABORT ON"
            cmd.ExecuteNonQuery()
          End If
          sql = New StringBuilder
          sql.Append("DELETE FROM CONDUTAS ")
          sql.Append("WHERE	COD_CONDUTA = @COD_CONDUTA ")
          .Parameters.AddWithValue("@COD_CONDUTA", obj._CodConduta.Value)
          .CommandText = sql.ToString
          ' The main table is deleted first, so a failure there raises SqlException before the
          ' second table is touched.
          .ExecuteNonQuery()
          sql = New StringBuilder
          If DBControl.UtilizarLinkServer Then
            ' {1} is the table name and {0} the integer key. Key 42 gives "DELETE FROM
            ' SAPH_Historico.<UserDW>.dbo.CONDUTAS WHERE COD_CONDUTA = 42".
            sql.Append(String.Format("DELETE FROM {1} WHERE COD_CONDUTA = {0} ", obj._CodConduta.Value, String.Format("SAPH_Historico.{0}.dbo.CONDUTAS", DBControl.UserDW)))
          Else
            sql.Append(String.Format("DELETE FROM {1} WHERE COD_CONDUTA = {0} ", obj._CodConduta.Value, String.Format("{0}.dbo.CONDUTAS", DBControl.UserDW)))
          End If
          .CommandText = sql.ToString
          .ExecuteNonQuery()

        End With
      End Using
      If Not boTransExterna Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch excSQL As SqlClient.SqlException
      Select Case excSQL.Number
        ' A SQL_POSSUI_DEPENDENCIAS number gets the dependency message; any other SQL error gets
        ' the generic removal message.
        Case SQL_POSSUI_DEPENDENCIAS
          oErro = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabCONDUTASSingular")), excSQL)
        Case Else
          oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCONDUTASSingular")), excSQL)
      End Select
      If Not boTransExterna AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch ex As Exception
      oErro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCONDUTASSingular")), ex)
      If Not boTransExterna AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If

    End Try

    ' There is no Finally here, so the connection is released after the Catch blocks on every path
    ' that got past opening it.
    If Not boTransExterna Then
      DBControl.ReleaseDBConnection(cn)
    End If
    If oErro IsNot Nothing Then
      Throw oErro
    End If
  End Sub

  Private Shared Sub ParametrosSqlCommand( _
    ByRef oCmd As SqlClient.SqlCommand, _
    ByVal obj As BOConduta _
  )

    With oCmd
      If obj._CodConduta.HasValue Then
        .Parameters.AddWithValue("@COD_CONDUTA", obj._CodConduta.Value)
      End If
      If obj._Ativo.HasValue Then
        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
      Else
        .Parameters.Add("@ATIVO", SqlDbType.Bit)
        .Parameters("@ATIVO").Value = DBNull.Value
      End If
      If obj._Nome <> String.Empty Then
        .Parameters.AddWithValue("@NOME", obj._Nome)
      Else
        .Parameters.Add("@NOME", SqlDbType.VarChar)
        .Parameters("@NOME").Value = DBNull.Value
      End If
      If obj._UrlHelp <> String.Empty Then
        .Parameters.AddWithValue("@URL_HELP", obj._UrlHelp)
      Else
        .Parameters.Add("@URL_HELP", SqlDbType.VarChar)
        .Parameters("@URL_HELP").Value = DBNull.Value
      End If
    End With
  End Sub

#End Region

End Class
