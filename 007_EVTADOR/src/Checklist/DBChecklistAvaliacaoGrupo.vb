' Reads and writes rows of the CHECKLIST_AVALIACOES_GRUPOS table and maps them onto
' BOChecklistAvaliacaoGrupo objects. Each row links an evaluation code to a group code and carries
' a seal flag, a seal text and a row stamp. Every public method works the same way: it uses the
' connection of a transaction the caller passes, or else takes a new one from DBControl. It then
' runs its command, wraps any error in an ApplicationException, releases only a connection it took
' itself, and throws. SqlSelect supplies the shared column list, CarregaDR maps columns to fields,
' and MontaFiltros appends the optional conditions; Salva and Remove open and commit their own
' transaction when none is passed.
Imports SyleNia
Imports TeldeRex
Imports System.Data.SqlClient
Imports System.Text

Namespace Checklist
Public Class DBChecklistAvaliacaoGrupo

  ''' <summary>
  ''' Loads the row whose primary key equals CodChecklistAvaliacaoGrupo by overwriting the fields of
  ''' the caller's obj, and returns True. When no row matches, obj is left as it was and False is
  ''' returned.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOChecklistAvaliacaoGrupo, _
                                 ByVal CodChecklistAvaliacaoGrupo As Integer, _
      Optional ByVal Trans As Object = Nothing) As Boolean

    Dim oConn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bAchou As Boolean = False

    '//Recebe conexão por parâmetro ou cria uma nova
    If Trans Is Nothing Then
      Try
        oConn = DBControl.GetDBConnection(eDatabases.CHK)
      Catch ex As Exception
        ' Nothing has been acquired yet, so the error is thrown at once instead of being deferred
        ' like the query errors below.
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), ex)
      End Try
    Else
      ' The connection belongs to the caller's transaction, so this method never releases it (see
      ' the Trans Is Nothing check further down).
      oConn = Trans.Connection
    End If

    Try

      sql = New StringBuilder
      sql.Append(SqlSelect())
      ' SqlSelect ends with the table alias and a trailing space, so WHERE can be appended
      ' directly.
      sql.Append("WHERE  COD_CHECKLIST_AVALIACAO_GRUPO = @COD_CHECKLIST_AVALIACAO_GRUPO ")
      Using oCmd As SqlCommand = New SqlCommand(sql.ToString, oConn)
        oCmd.Parameters.AddWithValue("@COD_CHECKLIST_AVALIACAO_GRUPO", CodChecklistAvaliacaoGrupo)

        ' A command on a connection with a pending transaction must be enlisted in it, otherwise
        ' SqlClient refuses to execute it.
        If Trans IsNot Nothing Then oCmd.Transaction = Trans

        oDR = oCmd.ExecuteReader
        ' Only the first row is read; the filter is on the primary key, so at most one row can
        ' match.
        If (oDR.Read) Then
          bAchou = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()

      End Using

    Catch ex As Exception
      ' The error is kept in oExc rather than thrown here, so the connection release below still
      ' runs before it is rethrown with the original as inner exception.
      DBControl.FechaDataReader(oDR)

      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), ex)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(oConn)
    End If

    If Not oExc Is Nothing Then
      Throw oExc
    End If

    Return bAchou

  End Function

  ''' <summary>
  ''' Looks up the row by the evaluation and group pair instead of the primary key, filling obj and
  ''' returning True when found, with the same connection and error handling as Carrega.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BOChecklistAvaliacaoGrupo, _
                                    ByVal CodChecklistAvaliacao As Integer, _
                                    ByVal CodChecklistGrupo As Integer, _
      Optional ByVal Trans As Object = Nothing)

    Dim oConn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bAchou As Boolean = False

    '//Recebe conexão por parâmetro ou cria uma nova
    If Trans Is Nothing Then
      Try
        oConn = DBControl.GetDBConnection(eDatabases.CHK)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), ex)
      End Try
    Else
      oConn = Trans.Connection
    End If

    Try

      Using oCmd As New SqlCommand
        '# Código Gerado AKI 1.3 [COD_CHECKLIST_GRUPO][COD_CHECKLIST_AVALIACAO]
        sql = New StringBuilder
        sql.Append(SqlSelect())
        ' Each parameter is added right next to its clause, so the text and the parameter list
        ' stay in step.
        sql.Append("WHERE  COD_CHECKLIST_GRUPO = @CodChecklistGrupo ")
        oCmd.Parameters.AddWithValue("@CodChecklistGrupo", CodChecklistGrupo)
        sql.Append("AND  COD_CHECKLIST_AVALIACAO = @CodChecklistAvaliacao ")
        oCmd.Parameters.AddWithValue("@CodChecklistAvaliacao", CodChecklistAvaliacao)

        oCmd.CommandText = sql.ToString
        oCmd.Connection = oConn
        If Trans IsNot Nothing Then oCmd.Transaction = Trans

        oDR = oCmd.ExecuteReader
        If (oDR.Read) Then
          bAchou = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
        ' Clearing oDR after closing keeps the catch block from being handed a reader that is
        ' already closed.
        oDR = Nothing
      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(oDR)

      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), ex)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(oConn)
    End If

    If Not oExc Is Nothing Then
      Throw oExc
    End If

    Return bAchou

  End Function
  ''' <summary>
  ''' Fills the late-bound oList with one ListItem per matching row, labelled "group - evaluation"
  ''' and valued with the primary key, ordered by group then evaluation. Rows whose key appears
  ''' among oExceptionList's item values are left out, and nMaxReg above zero caps the count.
  ''' Example: a row with group 7, evaluation 12 and key 40 becomes the item "7 - 12" with value 40.
  ''' </summary>
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                    ByVal Filtro As FiltroChecklistAvaliacaoGrupo, _
                                    ByVal oExceptionList As Object, _
                                    Optional ByVal nMaxReg As Integer = 0, _
                                    Optional ByVal Trans As Object = Nothing)

    Dim oConn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bWhere As Boolean = False

    '//Recebe conexão por parâmetro ou cria uma nova
    If Trans Is Nothing Then
      Try
        oConn = DBControl.GetDBConnection(eDatabases.CHK)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), ex)
      End Try
    Else
      oConn = Trans.Connection
    End If

    Try
      Using oCmd As New SqlCommand
        '# Código Gerado AKI 1.3 [COD_CHECKLIST_GRUPO][COD_CHECKLIST_AVALIACAO]
        sql = New StringBuilder
        sql.Append("SELECT" + vbTab)
        ' Example: nMaxReg = 5 gives "SELECT<tab>TOP 5 COD_CHECKLIST_AVALIACAO_GRUPO, ..."; zero
        ' or negative adds no limit.
        If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
        sql.Append("COD_CHECKLIST_AVALIACAO_GRUPO, CAST(COD_CHECKLIST_GRUPO AS VARCHAR(10)) + ' - ' + CAST(COD_CHECKLIST_AVALIACAO AS VARCHAR(10)) ")
        sql.Append("FROM" + vbTab + "CHECKLIST_AVALIACOES_GRUPOS AS P ")

        ' MontaFiltros returns bWhere as True when it wrote WHERE, which tells the exclusion
        ' clause below whether to open with WHERE or AND.
        MontaFiltros(Filtro, sql, oCmd, bWhere)

        ' A missing or empty exception list adds no clause, since SQL Server rejects NOT IN with
        ' an empty value list.
        If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
          If Not bWhere Then
            sql.Append(" WHERE ")
            bWhere = True
          Else
            sql.Append(" AND ")
          End If
          sql.Append(" COD_CHECKLIST_AVALIACAO_GRUPO NOT IN ( ")
          Dim sExc As New StringBuilder
          Dim nExc As Integer = 0
          ' Each excluded value gets its own numbered parameter; three items produce "NOT IN (
          ' @EXC0,@EXC1,@EXC2 )" with one parameter per value.
          For Each item As ListItem In oExceptionList.Items
            If sExc.Length > 0 Then sExc.Append(",")
            sExc.Append("@EXC" & nExc.ToString)
            oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString, item.Value)
            nExc += 1
          Next
          sql.Append(sExc.ToString)
          sql.Append(" ) ")
        End If

        sql.Append("ORDER BY COD_CHECKLIST_GRUPO, COD_CHECKLIST_AVALIACAO ")

        oCmd.CommandText = sql.ToString
        oCmd.Connection = oConn
        If Trans IsNot Nothing Then oCmd.Transaction = Trans

        oDR = oCmd.ExecuteReader
        ' The list is cleared only after the query has run, so an error while building or
        ' executing leaves the previous items in place, while an error in the read loop leaves a
        ' partial list.
        oList.Items.Clear()
        While (oDR.Read)
          ' Column 1 is the concatenated label and column 0 the key, matching the ListItem
          ' text-then-value order.
          oList.Items.Add(New ListItem(oDR(1), oDR(0)))
        End While
        oDR.Close()
        oDR = Nothing
      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(oDR)

      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), ex)
    End Try
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(oConn)
    End If

    If Not oExc Is Nothing Then
      Throw oExc
    End If
  End Sub

  ''' <summary>
  ''' Returns every row that matches Filtro as a new BOChecklistAvaliacaoGrupo, in the order the
  ''' reader yields them; with no match the array is empty rather than Nothing.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistAvaliacaoGrupo,
                                      Optional ByVal nMaxReg As Integer = 0,
                                      Optional ByVal Trans As Object = Nothing) As BOChecklistAvaliacaoGrupo()

    Dim oConn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim array As New ArrayList
    Dim obj As BOChecklistAvaliacaoGrupo

    '//Recebe conexão por parâmetro ou cria uma nova
    If Trans Is Nothing Then
      Try
        oConn = DBControl.GetDBConnection(eDatabases.CHK)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), ex)
      End Try
    Else
      oConn = Trans.Connection
    End If

    Try
      Using oCmd As New SqlCommand

        sql = New StringBuilder
        sql.Append(SqlSelect())

        ' Replace rewrites every "SELECT" in the text; SqlSelect contains it once, at the start,
        ' so nMaxReg = 10 yields "SELECT TOP 10<tab>COD_CHECKLIST_AVALIACAO ...". A column name
        ' containing SELECT would also be rewritten.
        If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

        ' No ORDER BY is appended here, so when TOP applies, which rows are kept is up to the
        ' server.
        MontaFiltros(Filtro, sql, oCmd, bWhere)

        oCmd.CommandText = sql.ToString
        oCmd.Connection = oConn
        If Trans IsNot Nothing Then oCmd.Transaction = Trans

        oDR = oCmd.ExecuteReader
        While (oDR.Read)
          obj = New BOChecklistAvaliacaoGrupo
          CarregaDR(oDR, obj)
          array.Add(obj)
        End While
        oDR.Close()
        oDR = Nothing
      End Using
    Catch ex As Exception
      DBControl.FechaDataReader(oDR)
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), ex)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(oConn)
    End If

    If Not oExc Is Nothing Then
      Throw oExc
    End If

    ' ToArray with the element type builds a BOChecklistAvaliacaoGrupo array, which is what lets
    ' the CType to the typed array succeed.
    Return CType(array.ToArray(GetType(BOChecklistAvaliacaoGrupo)), BOChecklistAvaliacaoGrupo())

  End Function

  ''' <summary>
  ''' Appends one condition per filter field that is set, in a fixed order, joined with AND and
  ''' referring to the alias P, and adds the matching parameter to oCmd. A Nothing Filtro adds
  ''' nothing, and Lacre counts as unset when it is empty or whitespace. bWhere is read and updated
  ''' so that callers can keep appending conditions.
  ''' </summary>
  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistAvaliacaoGrupo, _
                                    ByRef sb As StringBuilder, _
                                    ByRef oCmd As SqlCommand, _
                                    ByRef bWhere As Boolean)

    If Not (Filtro Is Nothing) Then
      If Not Filtro.CodChecklistAvaliacao Is Nothing Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab + "P.COD_CHECKLIST_AVALIACAO = @CodChecklistAvaliacao ")
        oCmd.Parameters.AddWithValue("@CodChecklistAvaliacao", Filtro.CodChecklistAvaliacao.Value)
      End If
      If Not Filtro.CodChecklistGrupo Is Nothing Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab + "P.COD_CHECKLIST_GRUPO = @CodChecklistGrupo ")
        oCmd.Parameters.AddWithValue("@CodChecklistGrupo", Filtro.CodChecklistGrupo.Value)
      End If
      If Not Filtro.CodChecklistAvaliacaoGrupo Is Nothing Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab + "P.COD_CHECKLIST_AVALIACAO_GRUPO = @CodChecklistAvaliacaoGrupo ")
        oCmd.Parameters.AddWithValue("@CodChecklistAvaliacaoGrupo", Filtro.CodChecklistAvaliacaoGrupo.Value)
      End If
      If Not Filtro.Lacrado Is Nothing Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab + "P.LACRADO = @Lacrado ")
        oCmd.Parameters.AddWithValue("@Lacrado", Filtro.Lacrado.Value)
      End If
      If Not String.IsNullOrWhiteSpace(Filtro.Lacre) Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append(vbTab + "P.LACRE = @Lacre ")
        oCmd.Parameters.AddWithValue("@Lacre", Filtro.Lacre)
      End If
      If Not Filtro.Timestamp Is Nothing Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        ' The stamp value is written into the text instead of as a parameter. It is compared
        ' against the INT-cast column, as in SqlSelect; Timestamp 5000 adds " CAST(P.TSTAMP AS
        ' INT) > 5000 ".
        sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
      End If
    End If
  End Sub
  ''' <summary>
  ''' Builds the six-column SELECT used by Carrega, CarregaAK1 and CarregaArray, whose column names
  ''' CarregaDR reads. The table alias P is what MontaFiltros' conditions refer to. No WHERE is
  ''' included, so callers append it.
  ''' </summary>
  Protected Shared Function SqlSelect() As String

    Dim sql As New StringBuilder
    sql.Append("SELECT" + vbTab + "COD_CHECKLIST_AVALIACAO ")
    sql.Append(vbTab + ",COD_CHECKLIST_AVALIACAO_GRUPO ")
    sql.Append(vbTab + ",COD_CHECKLIST_GRUPO ")
    sql.Append(vbTab + ",LACRADO ")
    sql.Append(vbTab + ",LACRE ")
    ' The stamp is cast to INT under its own name, so CarregaDR and Salva's concurrency check both
    ' work with integers.
    sql.Append(vbTab + ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
    sql.Append("FROM" + vbTab + "CHECKLIST_AVALIACOES_GRUPOS P ")

    Return sql.ToString

  End Function

  ''' <summary>
  ''' Copies the current reader row into obj's fields, turning DBNull into Nothing, except LACRE,
  ''' which becomes String.Empty. Columns are read by name, so only a reader built from SqlSelect's
  ''' columns can be passed here.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOChecklistAvaliacaoGrupo)

    If oDR("COD_CHECKLIST_AVALIACAO") IsNot DBNull.Value Then obj._CodChecklistAvaliacao = oDR("COD_CHECKLIST_AVALIACAO") Else obj._CodChecklistAvaliacao = Nothing
    If oDR("COD_CHECKLIST_GRUPO") IsNot DBNull.Value Then obj._CodChecklistGrupo = oDR("COD_CHECKLIST_GRUPO") Else obj._CodChecklistGrupo = Nothing
    If oDR("COD_CHECKLIST_AVALIACAO_GRUPO") IsNot DBNull.Value Then obj._CodChecklistAvaliacaoGrupo = oDR("COD_CHECKLIST_AVALIACAO_GRUPO") Else obj._CodChecklistAvaliacaoGrupo = Nothing
    If oDR("LACRADO") IsNot DBNull.Value Then obj._Lacrado = oDR("LACRADO") Else obj._Lacrado = Nothing
    If oDR("LACRE") IsNot DBNull.Value Then obj._Lacre = oDR("LACRE") Else obj._Lacre = String.Empty
    If oDR("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = oDR("TSTAMP") Else obj._Tstamp = Nothing
  End Sub
  ''' <summary>
  ''' Inserts obj when it has no primary key, otherwise updates its row only if the stored stamp
  ''' still equals obj._Tstamp. On success obj holds the key (new for inserts) and the stamp now
  ''' stored.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOChecklistAvaliacaoGrupo, Optional ByVal Trans As Object = Nothing)
    Dim bInsert As Boolean
    Dim oConn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim bExternalTrans As Boolean
    '//Recebe conexão por parâmetro ou cria uma nova
    If Trans Is Nothing Then
      bExternalTrans = False
      Try
        oConn = DBControl.GetDBConnection(eDatabases.CHK)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), ex)
      End Try
    Else
      bExternalTrans = True
      oConn = Trans.Connection
    End If

    Try

      If Not bExternalTrans Then
        ' With its own transaction, the write and the rereads of key and stamp commit or roll back
        ' together.
        Trans = oConn.BeginTransaction()
      End If

      Using oCmd As New SqlCommand
        oCmd.Connection = oConn
        oCmd.Transaction = Trans

        sql = New StringBuilder

        ' The key alone chooses the statement: an object given a key that is not in the table gets
        ' an UPDATE that matches no rows, and so the changed-record error.
        If obj._CodChecklistAvaliacaoGrupo Is Nothing Then 'se nao tem a PK é insert
          bInsert = True
          sql.Append("INSERT INTO CHECKLIST_AVALIACOES_GRUPOS( ")
          sql.Append(vbTab + "COD_CHECKLIST_AVALIACAO ")
          sql.Append(vbTab + ",COD_CHECKLIST_GRUPO ")
          sql.Append(vbTab + ",LACRADO ")
          sql.Append(vbTab + ",LACRE ")
          sql.Append(") VALUES ( ")
          sql.Append(vbTab + "@COD_CHECKLIST_AVALIACAO ")
          sql.Append(vbTab + ",@COD_CHECKLIST_GRUPO ")
          sql.Append(vbTab + ",@LACRADO ")
          sql.Append(vbTab + ",@LACRE ")
          sql.Append(") ")
        Else
          '//Monta Update
          sql.Append("UPDATE CHECKLIST_AVALIACOES_GRUPOS SET ")
          sql.Append(vbTab + "COD_CHECKLIST_AVALIACAO = @COD_CHECKLIST_AVALIACAO ")
          sql.Append(vbTab + ",COD_CHECKLIST_GRUPO = @COD_CHECKLIST_GRUPO ")
          sql.Append(vbTab + ",LACRADO = @LACRADO ")
          sql.Append(vbTab + ",LACRE = @LACRE ")
          sql.Append("WHERE" + vbTab + "COD_CHECKLIST_AVALIACAO_GRUPO = @COD_CHECKLIST_AVALIACAO_GRUPO ")
          ' The row version travels as an INT, because SqlSelect casts TSTAMP to INT when loading.
          ' The column is cast to INT here too, so the update matches only when the row is unchanged since it
          ' was loaded.
          sql.Append("AND" + vbTab + "@TSTAMP = CAST([TSTAMP] AS INT) ")
          oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
        End If

        ' Adds the key parameter only when the key is set, which is the UPDATE case whose WHERE
        ' needs it; on insert the identity column supplies the key.
        ParametrosSqlCommand(oCmd, obj)

        oCmd.CommandText = sql.ToString()
        ' For an update, zero affected rows means the key is gone or the stamp differs from the
        ' one loaded.
        If oCmd.ExecuteNonQuery() = 0 Then 'Registro foi alterado por outro usuário.
          oExc = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")))
          ' bExternalTrans is True when the caller passed a transaction. Only when it is False does
          ' this method begin, commit or roll back, and release the connection.
          If Not bExternalTrans Then
            Trans.Rollback()
            Trans.Dispose()
            Trans = Nothing
          End If
          ' Exit Try skips the rereads and the commit but still runs Finally; the error held in
          ' oExc is thrown after it.
          Exit Try
        End If

        If bInsert Then
          oCmd.Parameters.Clear()
          ' Runs on the same connection and transaction as the insert, so it returns the identity
          ' value last generated in that session.
          oCmd.CommandText = "SELECT @@IDENTITY"
          obj._CodChecklistAvaliacaoGrupo = CInt(oCmd.ExecuteScalar())
        End If
        ' The stored TSTAMP is read back, so a later Salva on this instance sends the
        ' current value.
        oCmd.Parameters.Clear()
        oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_AVALIACOES_GRUPOS WHERE COD_CHECKLIST_AVALIACAO_GRUPO = @COD_CHECKLIST_AVALIACAO_GRUPO"
        oCmd.Parameters.AddWithValue("@COD_CHECKLIST_AVALIACAO_GRUPO", obj._CodChecklistAvaliacaoGrupo.Value)
        obj._Tstamp = CInt(oCmd.ExecuteScalar)
      End Using

      If Not bExternalTrans Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch db_ex As SqlException
      ' A duplicate-key error is reported as a repeated evaluation and group pair; other SQL
      ' errors get the generic write message.
      If db_ex.Number = SQL_CHAVE_DUPLICADA Or db_ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
        oExc = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular"), String.Format("{0} {1} e {2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("TabCHECKLIST_AVALIACAOSSingular"), ML.Valor("TabCHECKLIST_GRUPOSSingular"))), db_ex)
      Else
        oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), db_ex)
      End If
      If Not bExternalTrans AndAlso Trans IsNot Nothing Then
        ' SqlTransaction.Connection becomes Nothing once the transaction is no longer usable, and
        ' rolling back at that point would throw, hiding the real error.
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      ' Throwing from Catch still runs Finally first, so the connection is released and a failed
      ' insert's key and stamp are cleared before the caller sees the error.
      Throw oExc
    Catch ex As Exception
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), ex)
      If Not bExternalTrans AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw oExc
    Finally
      ' A failed insert does not keep the key and stamp read before the failure.
      If bInsert AndAlso oExc IsNot Nothing Then
        obj._CodChecklistAvaliacaoGrupo = Nothing
        obj._Tstamp = Nothing
      End If
      '//Encerra conexão criada
      If Not bExternalTrans Then
        DBControl.ReleaseDBConnection(oConn)
      End If
    End Try
    ' Reached with oExc set only on the Exit Try path.
    If Not oExc Is Nothing Then
      Throw oExc
    End If
  End Sub

  ''' <summary>
  ''' Deletes the row whose key is in obj. A key of Nothing makes .Value throw, which is wrapped as
  ''' a removal error. The affected count is not checked, so deleting a missing row completes
  ''' without error, and obj's fields are not changed.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOChecklistAvaliacaoGrupo, Optional ByVal Trans As Object = Nothing)
    Dim oConn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim bExternalTrans As Boolean
    '//Recebe conexão por parâmetro ou cria uma nova
    If Trans Is Nothing Then
      bExternalTrans = False
      Try
        oConn = DBControl.GetDBConnection(eDatabases.CHK)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), ex)
      End Try
    Else
      bExternalTrans = True
      oConn = Trans.Connection
    End If

    Try
      If Not bExternalTrans Then
        Trans = oConn.BeginTransaction()
      End If

      Using oCmd As New SqlCommand
        oCmd.Connection = oConn
        oCmd.Transaction = Trans

        With oCmd
          sql = New StringBuilder
          sql.Append("DELETE FROM CHECKLIST_AVALIACOES_GRUPOS ")
          sql.Append("WHERE" + vbTab + "COD_CHECKLIST_AVALIACAO_GRUPO = @COD_CHECKLIST_AVALIACAO_GRUPO ")
          .Parameters.AddWithValue("@COD_CHECKLIST_AVALIACAO_GRUPO", obj._CodChecklistAvaliacaoGrupo.Value)

          .CommandText = sql.ToString()
          .ExecuteNonQuery()
        End With
      End Using

      If Not bExternalTrans Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch db_ex As SqlException
      ' A dependency error gets its own message; every other SQL error gets the generic removal
      ' message.
      If db_ex.Number = SQL_POSSUI_DEPENDENCIAS Then 'foreign key violation
        oExc = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), db_ex)
      Else
        oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), db_ex)
      End If
      If Not bExternalTrans AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch ex As Exception
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")), ex)
      If Not bExternalTrans AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    End Try


    ' Errors here are stored and thrown only after this release, unlike Salva, which throws from
    ' its catch blocks and releases in Finally.
    If Not bExternalTrans Then
      DBControl.ReleaseDBConnection(oConn)
    End If

    If Not oExc Is Nothing Then
      Throw oExc
    End If

  End Sub
  ''' <summary>
  ''' Adds the key parameter when the key is set, and always adds the four data parameters so the
  ''' INSERT or UPDATE text finds every name. A field with no value is sent as an explicitly typed
  ''' NULL (Int, Bit, VarChar). A blank or whitespace Lacre is stored as NULL, and CarregaDR reads
  ''' it back as String.Empty, so "  " saved becomes "" when loaded.
  ''' </summary>
  Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOChecklistAvaliacaoGrupo)
    With oCmd
      If Not obj._CodChecklistAvaliacaoGrupo Is Nothing Then .Parameters.AddWithValue("@COD_CHECKLIST_AVALIACAO_GRUPO", obj._CodChecklistAvaliacaoGrupo.Value)
      If Not obj._CodChecklistAvaliacao Is Nothing Then .Parameters.AddWithValue("@COD_CHECKLIST_AVALIACAO", obj._CodChecklistAvaliacao) Else .Parameters.Add("@COD_CHECKLIST_AVALIACAO", SqlDbType.Int) : .Parameters("@COD_CHECKLIST_AVALIACAO").Value = DBNull.Value
      If Not obj._CodChecklistGrupo Is Nothing Then .Parameters.AddWithValue("@COD_CHECKLIST_GRUPO", obj._CodChecklistGrupo) Else .Parameters.Add("@COD_CHECKLIST_GRUPO", SqlDbType.Int) : .Parameters("@COD_CHECKLIST_GRUPO").Value = DBNull.Value
      If Not obj._Lacrado Is Nothing Then .Parameters.AddWithValue("@LACRADO", obj._Lacrado.Value) Else .Parameters.Add("@LACRADO", SqlDbType.Bit) : .Parameters("@LACRADO").Value = DBNull.Value
      If Not String.IsNullOrWhiteSpace(obj._Lacre) Then .Parameters.AddWithValue("@LACRE", obj._Lacre) Else .Parameters.Add("@LACRE", SqlDbType.VarChar) : .Parameters("@LACRE").Value = DBNull.Value
    End With
  End Sub
End Class
End Namespace
