' Reads, inserts, updates and deletes rows of the ESPECIALIDADES table for BOEspecialidade objects
' through SQL Server ADO.NET commands. Each public method either opens its own connection through
' DBControl and releases it before returning, or, when handed a transaction object, runs on that
' transaction's connection and leaves commit, rollback and release to the caller. The loaders
' build their SQL from SqlSelect plus MontaFiltros and copy rows into objects through CarregaDR,
' so the selected columns, the P alias and the field mapping must stay in step. Salva and Remove
' repeat each change on a second ESPECIALIDADES table named from DBControl.UserDW inside the same
' transaction. Failures are rethrown as ApplicationException carrying the original exception as
' InnerException.
Imports System.Text
Imports TeldeRex

Public Class DBEspecialidade
  Friend BOEspecialidade As Object
  ''' <summary>
  ''' Loads the row whose COD_ESPECIALIDADE equals CodEspecialidade into obj and returns True, or
  ''' returns False and leaves obj unchanged when no row matches. Without Trans the database is
  ''' taken from obj.CurrentDB, so obj must already exist before the call.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOEspecialidade, ByVal CodEspecialidade As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

    Dim cn As SqlClient.SqlConnection = Nothing
    Dim strSQL As StringBuilder
    Dim ex As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bAchou As Boolean = False

    ' Without a transaction the method owns the connection and releases it after the query; with
    ' one, Trans.Connection is borrowed and left open for the caller.
    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex1 As Exception
        ' A connection failure is thrown at once because there is nothing to release yet.
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADESSingular")), ex1)
      End Try
    Else
      cn = Trans.Connection
    End If

    Try
      strSQL = New StringBuilder
      strSQL.Append(SqlSelect())
      strSQL.Append("WHERE  COD_ESPECIALIDADE = @COD_ESPECIALIDADE ")

      Using cm As New SqlClient.SqlCommand(strSQL.ToString, cn)
        cm.Parameters.AddWithValue("@COD_ESPECIALIDADE", CodEspecialidade)
        ' A command on a connection that has an open transaction must be enlisted in it, otherwise
        ' ADO.NET refuses to execute it.
        If Not Trans Is Nothing Then cm.Transaction = Trans

        dr = cm.ExecuteReader()
        ' Only the first row is read; the equality test on the code expects at most one match.
        If dr.Read() Then
          bAchou = True
          CarregaDR(dr, obj)
        End If
        dr.Close()
      End Using

    Catch ex1 As Exception
      ' The error is kept in ex instead of being thrown here, so the connection release below
      ' still runs before it surfaces.
      DBControl.FechaDataReader(dr)
      ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabESPECIALIDADESSingular")), ex1)
    End Try

    If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
    If Not ex Is Nothing Then Throw ex

    Return bAchou
  End Function


  ''' <summary>
  ''' Same flow as Carrega, but matches NOME exactly with "=", unlike the LIKE used by MontaFiltros.
  ''' The result is True when a row matched and was copied into obj.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BOEspecialidade, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
    Dim cn As SqlClient.SqlConnection = Nothing
    Dim strSQL As System.Text.StringBuilder
    Dim ex As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bAchou As Boolean = False

    If Trans Is Nothing Then
      Try
        ' Reads the database the object came from, as Carrega does.
        cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex1 As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADESSingular")), ex1)
      End Try
    Else
      cn = Trans.Connection
    End If

    Try
      Using cm As New SqlClient.SqlCommand
        strSQL = New StringBuilder
        strSQL.Append(SqlSelect())
        strSQL.Append("WHERE  NOME = @NOME ")
        cm.Parameters.AddWithValue("@NOME", Nome)

        cm.CommandText = strSQL.ToString
        cm.Connection = cn
        If Not Trans Is Nothing Then cm.Transaction = Trans

        dr = cm.ExecuteReader
        If dr.Read Then
          bAchou = True
          CarregaDR(dr, obj)
        End If
        dr.Close()
        dr = Nothing
      End Using

    Catch ex1 As Exception
      DBControl.FechaDataReader(dr)
      ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabESPECIALIDADESSingular")), ex1)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If
    If Not ex Is Nothing Then Throw ex

    Return bAchou
  End Function


  ''' <summary>
  ''' Replaces the contents of oList.Items with one ListItem per specialty, ordered by name, holding
  ''' NOME and COD_ESPECIALIDADE, and leaves out every code whose value appears in oExceptionList.
  ''' Without Trans it always reads the Producao database.
  ''' </summary>
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEspecialidade, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
    Dim cn As SqlClient.SqlConnection = Nothing
    Dim strSQL As StringBuilder
    Dim ex As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bWhere As Boolean = False

    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(eDatabases.Producao)
      Catch ex1 As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADESSingular")), ex1)
      End Try
    Else
      cn = Trans.Connection
    End If

    Try
      Using cm As New SqlClient.SqlCommand
        strSQL = New StringBuilder
        strSQL.Append("SELECT	")
        If nMaxReg > 0 Then
          ' For example, nMaxReg = 20 yields "SELECT TOP 20 COD_ESPECIALIDADE, NOME FROM
          ' ESPECIALIDADES AS P"; zero or a negative value returns every row. The alias P is
          ' needed because MontaFiltros qualifies its columns with it.
          strSQL.AppendFormat("TOP {0} ", nMaxReg.ToString())
        End If
        strSQL.Append("COD_ESPECIALIDADE, NOME ")
        strSQL.Append("FROM	ESPECIALIDADES AS P ")
        ' MontaFiltros sets bWhere when it writes WHERE, which tells the exclusion clause below
        ' whether to start with WHERE or AND.
        MontaFiltros(Filtro, strSQL, cm, bWhere)

        If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
          If Not bWhere Then
            strSQL.Append(" WHERE ")
            bWhere = True
          Else
            strSQL.Append(" AND ")
          End If
          strSQL.Append(" COD_ESPECIALIDADE NOT IN ( ")
          Dim slExceptionID As New StringBuilder
          Dim nExcecao As Integer = 0
          ' Each excluded item becomes its own numbered parameter: three items give
          ' "COD_ESPECIALIDADE NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )", bound in order to the
          ' items' Value properties. An empty or Nothing list adds no clause.
          For Each objItem As SyleNia.ListItem In oExceptionList.Items
            If slExceptionID.Length > 0 Then
              slExceptionID.Append(",")
            End If
            slExceptionID.Append("@EXCECAO" & nExcecao.ToString())
            cm.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString(), objItem.Value)
            nExcecao += 1
          Next
          strSQL.Append(slExceptionID.ToString())
          strSQL.Append(" ) ")
        End If

        ' Sorts by the second selected column, NOME.
        strSQL.Append("ORDER BY 2 ")

        cm.CommandText = strSQL.ToString
        cm.Connection = cn
        If Not Trans Is Nothing Then cm.Transaction = Trans

        dr = cm.ExecuteReader
        ' The list is cleared only after the reader has opened, so a failure in ExecuteReader
        ' leaves the previous items in place.
        oList.Items.Clear()
        While dr.Read
          ' Column 1 is NOME and column 0 is COD_ESPECIALIDADE, following the order written in the
          ' SELECT above.
          oList.Items.Add(New SyleNia.ListItem(dr.Item(1), dr.Item(0)))
        End While
        dr.Close()
        dr = Nothing
      End Using

    Catch ex1 As Exception
      DBControl.FechaDataReader(dr)
      ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabESPECIALIDADESPlural")), ex1)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If
    If Not ex Is Nothing Then Throw ex
  End Sub


  ''' <summary>
  ''' Returns every row matching Filtro as a new BOEspecialidade, with no ORDER BY, so row order is
  ''' whatever the server returns. No match gives a zero-length array. UseDB picks the database only
  ''' when no transaction is supplied.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroEspecialidade,
                                      Optional ByVal nMaxReg As Integer = 0,
                                      Optional ByVal Trans As Object = Nothing,
                                      Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOEspecialidade()
    Dim cn As SqlClient.SqlConnection = Nothing
    Dim strSQL As StringBuilder
    Dim ex As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim array As ArrayList = New ArrayList
    Dim obj As BOEspecialidade

    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(UseDB)
      Catch ex1 As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADESSingular")), ex1)
      End Try
    Else
      cn = Trans.Connection
    End If

    Try
      Using cm As New SqlClient.SqlCommand
        strSQL = New StringBuilder
        strSQL.Append(SqlSelect())

        If nMaxReg > 0 Then
          ' Replace rewrites every "SELECT" in the builder; SqlSelect contains it once, at the
          ' start, so nMaxReg = 50 turns the statement into "SELECT TOP 50" followed by the column
          ' list.
          strSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
        End If

        MontaFiltros(Filtro, strSQL, cm, bWhere)

        cm.CommandText = strSQL.ToString
        cm.Connection = cn
        If Not Trans Is Nothing Then cm.Transaction = Trans

        dr = cm.ExecuteReader
        While dr.Read
          obj = New BOEspecialidade
          CarregaDR(dr, obj)
          array.Add(obj)
        End While
        dr.Close()
        dr = Nothing
      End Using

    Catch ex1 As Exception
      DBControl.FechaDataReader(dr)
      ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabESPECIALIDADESSingular")), ex1)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If
    If Not ex Is Nothing Then Throw ex

    ' The ArrayList is converted into a typed BOEspecialidade array; this point is reached only
    ' when no error was captured.
    Return array.ToArray(GetType(BOEspecialidade))
  End Function

  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEspecialidade,
                                    ByRef sb As StringBuilder,
                                    ByRef oCmd As SqlClient.SqlCommand,
                                    ByRef bWhere As Boolean)
    If Not Filtro Is Nothing Then
      If Filtro.CodEspecialidade.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_ESPECIALIDADE = @CodEspecialidade ")
        oCmd.Parameters.AddWithValue("@CodEspecialidade", Filtro.CodEspecialidade.Value)
      End If
      If Filtro.CodEspecialidadeI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_ESPECIALIDADE >= @CodEspecialidadeI ")
        oCmd.Parameters.AddWithValue("@CodEspecialidadeI", Filtro.CodEspecialidadeI.Value)
      End If
      If Filtro.CodEspecialidadeF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_ESPECIALIDADE <= @CodEspecialidadeF ")
        oCmd.Parameters.AddWithValue("@CodEspecialidadeF", Filtro.CodEspecialidadeF.Value)
      End If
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

    End If
  End Sub


  ''' <summary>
  ''' Returns the shared SELECT and FROM text with no WHERE; it ends in a space so callers can
  ''' append "WHERE ..." directly after it.
  ''' </summary>
  Protected Shared Function SqlSelect() As String
    Dim sbSql As StringBuilder

    sbSql = New StringBuilder()

    sbSql.Append("SELECT	COD_ESPECIALIDADE ")
    sbSql.Append("	,NOME ")
    ' Read as INT so the object holds a number. Salva casts the column the same way for the
    ' comparison.
    sbSql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
    ' The alias P must stay, because MontaFiltros refers to P.COD_ESPECIALIDADE and P.NOME.
    sbSql.Append("FROM	ESPECIALIDADES P ")

    Return sbSql.ToString
  End Function

  ''' <summary>
  ''' Copies the current reader row into obj's private fields. A NULL code or stamp becomes Nothing,
  ''' and a NULL name becomes an empty string. The reader must be positioned on a row and expose all
  ''' three columns named in SqlSelect, so it cannot serve the two-column query in
  ''' CarregaListaAK1Excecao.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOEspecialidade)
    If oDR("COD_ESPECIALIDADE") IsNot System.DBNull.Value Then
      obj._CodEspecialidade = oDR("COD_ESPECIALIDADE")
    Else
      obj._CodEspecialidade = Nothing
    End If
    If oDR("NOME") IsNot System.DBNull.Value Then
      obj._Nome = oDR("NOME")
    Else
      obj._Nome = String.Empty
    End If
    If oDR("TSTAMP") IsNot System.DBNull.Value Then
      obj._Tstamp = oDR("TSTAMP")
    Else
      obj._Tstamp = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Inserts obj when _CodEspecialidade is Nothing; otherwise updates it only if TSTAMP still
  ''' matches. It then writes the same change to the mirror table, stores the new code and stamp
  ''' back in obj, and does all of this inside one transaction, either its own or the caller's. When
  ''' the transaction belongs to the caller, Salva does not roll it back on failure.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOEspecialidade, Optional ByVal Trans As Object = Nothing)
    Dim cn As SqlClient.SqlConnection = Nothing
    Dim strSQL As StringBuilder
    Dim ex As ApplicationException = Nothing
    Dim bNewTrans As Boolean = (Trans Is Nothing)
    Dim bNovoRegistro As Boolean

    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex1 As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADESSingular")), ex1)
      End Try
    Else
      cn = Trans.Connection
    End If

    Try
      ' Both tables are written inside this one transaction, so a failure on the mirror table also
      ' undoes the change to ESPECIALIDADES.
      If bNewTrans Then Trans = cn.BeginTransaction()

      Using cm As New SqlClient.SqlCommand
        cm.Connection = cn
        cm.Transaction = Trans

        ' Se o link server estiver habilitado.
        If DBControl.UtilizarLinkServer Then
          ' XACT_ABORT ON makes SQL Server roll back the whole transaction on any runtime error,
          ' which SQL Server requires for most data changes through a linked server inside a
          ' transaction.
          cm.CommandText = "SET XACT_ABORT ON"
          cm.ExecuteNonQuery()
        End If

        strSQL = New StringBuilder

        If obj._CodEspecialidade Is Nothing Then
          bNovoRegistro = True
          strSQL.Append("INSERT INTO ESPECIALIDADES( ")
          strSQL.Append("	NOME ")
          strSQL.Append(") VALUES ( ")
          strSQL.Append("	@NOME ")
          strSQL.Append(") ")
        Else
          strSQL.Append("UPDATE ESPECIALIDADES SET ")
          strSQL.Append("	NOME = @NOME ")
          strSQL.Append("WHERE	COD_ESPECIALIDADE = @COD_ESPECIALIDADE ")
          ' Optimistic concurrency. SqlSelect reads TSTAMP as INT and the column is cast the same
          ' way here, so the row is updated only if it still carries the stamp read at load time;
          ' otherwise no row matches.
          strSQL.Append("AND	CAST([TSTAMP] AS INT) = @TSTAMP ")
          cm.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
        End If
        ParametrosSqlCommand(cm, obj)
        cm.CommandText = strSQL.ToString
        ' Zero rows means the stamp no longer matches or the row was deleted. Exit Try skips the
        ' remaining steps; Finally releases the connection, and the Throw after the Try raises ex.
        If cm.ExecuteNonQuery() = 0 Then
          ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabESPECIALIDADESSingular")))
          If bNewTrans Then
            Trans.Rollback()
            Trans.Dispose()
            Trans = Nothing
          End If
          Exit Try
        End If

        ' Se estiver utilizando o DW
        Dim sTabelaDestino As String
        If DBControl.UtilizarLinkServer Then
          ' With UserDW = "HIST" the target is "SAPH_Historico.HIST.dbo.ESPECIALIDADES" through
          ' the linked server, or "HIST.dbo.ESPECIALIDADES" on the same server.
          sTabelaDestino = String.Format("SAPH_Historico.{0}.dbo.ESPECIALIDADES", DBControl.UserDW)
        Else
          sTabelaDestino = String.Format("{0}.dbo.ESPECIALIDADES", DBControl.UserDW)
        End If
        strSQL = New StringBuilder

        If bNovoRegistro Then
          ' The parameters are cleared because ParametrosSqlCommand adds @NOME and
          ' @COD_ESPECIALIDADE again below, and SqlCommand rejects a parameter name used twice.
          cm.Parameters.Clear()
          cm.CommandText = "SELECT @@IDENTITY"
          ' The new identity must be stored before ParametrosSqlCommand runs, because that method
          ' adds @COD_ESPECIALIDADE only when the code is set, and the mirror INSERT needs it.
          obj._CodEspecialidade = CInt(cm.ExecuteScalar())
          strSQL.Append(String.Format("INSERT INTO {0}(COD_ESPECIALIDADE, NOME ", sTabelaDestino))
          strSQL.Append(") VALUES ( ")
          strSQL.Append("	@COD_ESPECIALIDADE ")
          strSQL.Append("	,@NOME ")
          strSQL.Append(") ")
        Else
          cm.Parameters.Clear()
          strSQL.Append(String.Format("UPDATE {0} SET ", sTabelaDestino))
          strSQL.Append("	NOME = @NOME ")
          strSQL.Append("WHERE	COD_ESPECIALIDADE = @COD_ESPECIALIDADE ")
        End If
        ParametrosSqlCommand(cm, obj)
        cm.CommandText = strSQL.ToString
        ' A mirror UPDATE that matches no row is reported with the same changed-data message and
        ' takes the same early exit.
        If cm.ExecuteNonQuery() = 0 Then
          ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabESPECIALIDADESSingular")))
          If bNewTrans Then
            Trans.Rollback()
            Trans.Dispose()
            Trans = Nothing
          End If
          Exit Try
        End If
        ' The stored TSTAMP is read back, so a later Salva on this instance sends the
        ' current value.
        cm.Parameters.Clear()
        cm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM ESPECIALIDADES WHERE COD_ESPECIALIDADE = @COD_ESPECIALIDADE"
        cm.Parameters.AddWithValue("@COD_ESPECIALIDADE", obj._CodEspecialidade.Value)
        obj._Tstamp = CInt(cm.ExecuteScalar())
      End Using

      If bNewTrans Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch exSql As SqlClient.SqlException
      ' The two duplicate-key error numbers are reported as a repeated NOME; any other SQL error
      ' gets the generic save message.
      If exSql.Number = SQL_CHAVE_DUPLICADA Or exSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
        ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabESPECIALIDADESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmEspecialidadesColNOME"))), exSql)
      Else
        ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabESPECIALIDADESSingular")), exSql)
      End If
      If bNewTrans AndAlso Trans IsNot Nothing Then
        ' A SqlTransaction whose Connection is Nothing has already ended, for example after the
        ' server rolled it back under XACT_ABORT; calling Rollback on it would throw.
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      ' Throwing from inside Catch still runs Finally, so the connection is released and the
      ' fields of a new object are reset first.
      Throw ex
    Catch ex1 As Exception
      ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabESPECIALIDADESSingular")), ex1)
      If bNewTrans AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw ex
    Finally
      ' After a failed insert, the code and stamp are reset so obj still counts as new and a retry
      ' inserts again instead of updating a row that was rolled back.
      If bNovoRegistro AndAlso ex IsNot Nothing Then obj._CodEspecialidade = Nothing : obj._Tstamp = Nothing
      If bNewTrans Then
        DBControl.ReleaseDBConnection(cn)
      End If
    End Try
    ' Reached with an error only through the Exit Try paths, where ex was set without being
    ' thrown.
    If Not ex Is Nothing Then Throw ex
  End Sub


  ''' <summary>
  ''' Deletes obj's row from ESPECIALIDADES and then from the mirror table, inside one transaction.
  ''' obj must have a code, since .Value on Nothing throws and is reported as a removal error. obj's
  ''' fields are left unchanged.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOEspecialidade, Optional ByVal Trans As Object = Nothing)
    Dim cn As SqlClient.SqlConnection = Nothing
    Dim strSQL As StringBuilder
    Dim ex As ApplicationException = Nothing
    Dim bNewTrans As Boolean = (Trans Is Nothing)

    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex1 As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESPECIALIDADESSingular")), ex1)
      End Try
    Else
      cn = Trans.Connection
    End If

    Try
      If bNewTrans Then Trans = cn.BeginTransaction()


      Using cm As New SqlClient.SqlCommand
        cm.Connection = cn
        cm.Transaction = Trans
        With cm
          ' Se o link server estiver habilitado.
          If DBControl.UtilizarLinkServer Then
            cm.CommandText = "SET XACT_ABORT ON"
            cm.ExecuteNonQuery()
          End If

          strSQL = New StringBuilder
          strSQL.Append("DELETE FROM ESPECIALIDADES ")
          strSQL.Append("WHERE	COD_ESPECIALIDADE = @COD_ESPECIALIDADE ")
          .Parameters.AddWithValue("@COD_ESPECIALIDADE", obj._CodEspecialidade.Value)
          .CommandText = strSQL.ToString
          ' The affected-row count is not checked, so deleting a code that no longer exists
          ' completes without error.
          .ExecuteNonQuery()

          strSQL = New StringBuilder
          If DBControl.UtilizarLinkServer Then
            ' {1} is the mirror table and {0} the code, so code 7 gives "DELETE FROM
            ' SAPH_Historico.HIST.dbo.ESPECIALIDADES WHERE COD_ESPECIALIDADE = 7" when UserDW is
            ' "HIST".
            strSQL.Append(String.Format("DELETE FROM {1} WHERE COD_ESPECIALIDADE = {0} ", obj._CodEspecialidade.Value, String.Format("SAPH_Historico.{0}.dbo.ESPECIALIDADES", DBControl.UserDW)))
          Else
            strSQL.Append(String.Format("DELETE FROM {1} WHERE COD_ESPECIALIDADE = {0} ", obj._CodEspecialidade.Value, String.Format("{0}.dbo.ESPECIALIDADES", DBControl.UserDW)))
          End If
          .CommandText = strSQL.ToString
          .ExecuteNonQuery()
        End With
      End Using

      If bNewTrans Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch SqlEx As SqlClient.SqlException
      'Caso ocorra erro de foreign key (existe registros dependentes) retorna ApplicationException
      If SqlEx.Number = SQL_POSSUI_DEPENDENCIAS Then
        ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabESPECIALIDADESSingular")), SqlEx)
      Else
        ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabESPECIALIDADESSingular")), SqlEx)
      End If
      If bNewTrans AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch ex1 As Exception
      ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabESPECIALIDADESSingular")), ex1)
      If bNewTrans AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    End Try

    ' The connection is released before ex is thrown, and only when this method opened it.
    If bNewTrans Then
      DBControl.ReleaseDBConnection(cn)
    End If

    If Not ex Is Nothing Then Throw ex
  End Sub

  Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOEspecialidade)
    With oCmd
      If Not obj._CodEspecialidade Is Nothing Then
        .Parameters.AddWithValue("@COD_ESPECIALIDADE", obj._CodEspecialidade.Value)
      End If
      If obj._Nome <> String.Empty Then
        .Parameters.AddWithValue("@NOME", obj._Nome)
      Else
        .Parameters.Add("@NOME", SqlDbType.VarChar)
        .Parameters("@NOME").Value = System.DBNull.Value
      End If
    End With
  End Sub

End Class
