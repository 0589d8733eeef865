' Reads and writes DECISOES_CONDUTAS rows, each linking a COD_CONDUTA to a COD_DECISAO under the
' key COD_DC, and fills list controls from them. Single-row loads and CarregaArray share the
' column list from SqlSelect and the field mapping in CarregaDR, while the list and array loaders
' add optional conditions through MontaFiltros against the alias P. Salva and Remove write one
' row, and the SalvaLista methods compare the stored links with the ids in a caller's list to
' decide which rows to insert and which to delete. Every method that takes an optional Trans runs
' on that transaction's connection and leaves opening, committing and releasing to the caller.
' Without Trans, the method obtains a connection from DBControl, begins and ends its own
' transaction when it writes, and releases the connection before rethrowing any wrapped error.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports TeldeRex

Public Class DBDecisaoConduta

  Friend BODecisaoConduta As Object

  ''' <summary>
  ''' Loads the row whose COD_DC equals CodDc into obj and returns True, or returns False and leaves
  ''' obj unchanged when no row matches. obj.CurrentDB picks the database only when no Trans is
  ''' passed. Any failure is stored in er so that the connection is released before the
  ''' ApplicationException is thrown.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BODecisaoConduta, ByVal CodDc As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
    Dim Cn As SqlConnection = Nothing, sql As StringBuilder, er As ApplicationException = Nothing, Dr As SqlDataReader = Nothing, bOK As Boolean = False
    If Trans Is Nothing Then
      Try
        Cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      End Try
    Else
      ' A caller's transaction supplies the connection, so this call neither opens nor releases
      ' it.
      Cn = Trans.Connection
    End If
    Try
      sql = New StringBuilder
      sql.Append(SqlSelect())
      sql.Append("WHERE  COD_DC = @COD_DC ")
      Using Cmd As New SqlCommand(sql.ToString(), Cn)
        Cmd.Parameters.AddWithValue("@COD_DC", CodDc)
        ' A command on a connection with an open transaction has to be enlisted in that
        ' transaction or it fails, so the caller's Trans is attached here.
        If Trans Is Nothing = False Then Cmd.Transaction = Trans
        Dr = Cmd.ExecuteReader()
        If Dr.Read Then
          bOK = True
          CarregaDR(Dr, obj)
        End If
        Dr.Close()
      End Using
    Catch exc As Exception
      ' The reader is closed on failure so that the connection can be released or reused by the
      ' caller.
      DBControl.FechaDataReader(Dr)
      er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
    End Try
    ' Releases only a connection this method obtained; the connection of an external transaction
    ' stays open.
    If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cn)
    If er Is Nothing = False Then Throw er
    Return bOK
  End Function

  ''' <summary>
  ''' Looks up a row by the pair COD_CONDUTA and COD_DECISAO and loads it into obj, returning True
  ''' when a row is found. Both arguments must have values, because reading .Value on an empty
  ''' Nullable throws inside the Try and is reported as a load error.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BODecisaoConduta, ByVal CodConduta As System.Nullable(Of Integer), ByVal CodDecisao As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing)
    Dim Cn As SqlConnection = Nothing, sql As StringBuilder, Cmd As SqlCommand, er As ApplicationException = Nothing, Dr As SqlDataReader = Nothing, bOK As Boolean = False
    If Trans Is Nothing Then
      Try
        Cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      End Try
    Else
      Cn = Trans.Connection
    End If
    Try
      Cmd = New SqlCommand
      Try
        sql = New StringBuilder
        sql.Append(SqlSelect())
        sql.Append("WHERE  COD_CONDUTA = @COD_CONDUTA ")
        Cmd.Parameters.AddWithValue("@COD_CONDUTA", CodConduta.Value)
        sql.Append("AND  COD_DECISAO = @COD_DECISAO ")
        Cmd.Parameters.AddWithValue("@COD_DECISAO", CodDecisao.Value)
        Cmd.CommandText = sql.ToString()
        Cmd.Connection = Cn
        If Trans Is Nothing = False Then Cmd.Transaction = Trans
        Dr = Cmd.ExecuteReader()
        If Dr.Read Then
          bOK = True
          CarregaDR(Dr, obj)
        End If
        Dr.Close()
        Dr = Nothing
      Finally
        If Cmd Is Nothing = False Then Cmd.Dispose()
      End Try
    Catch exc As Exception
      DBControl.FechaDataReader(Dr)
      er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
    End Try
    If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cn)
    If er Is Nothing = False Then Throw er
    Return bOK
  End Function
  
  ''' <summary>
  ''' Fills oList with one item per link, where the text is "conduta - decisão" and the value is
  ''' COD_DC, leaving out every COD_DC that is already in oExceptionList. oList and oList.Items are
  ''' late-bound, so any control with a compatible Items collection can be passed. When nMaxReg is
  ''' zero or negative, no TOP clause is added.
  ''' </summary>
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroDecisaoConduta, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
    Dim Cn As SqlConnection = Nothing, sql As StringBuilder, Cmd As SqlCommand, Itm As SyleNia.ListItem, er As ApplicationException = Nothing, Dr As SqlDataReader = Nothing, bWhere As Boolean = False, exc As Exception
    If Trans Is Nothing Then
      Try
        Cn = DBControl.GetDBConnection(UseDB)
      Catch exc
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      End Try
    Else
      Cn = Trans.Connection
    End If
    Try
      Cmd = New SqlCommand
      Try
        sql = New StringBuilder
        sql.Append("SELECT	")
        If nMaxReg > 0 Then
          sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
        End If
        ' VARCHAR(11) holds any Int value including its sign, so conduta 12 and decisão 4 give the
        ' text "12 - 4".
        sql.Append("COD_DC, CAST(COD_CONDUTA AS VARCHAR(11)) + ' - ' + CAST(COD_DECISAO AS VARCHAR(11)) ")
        sql.Append("FROM	DECISOES_CONDUTAS AS P ")
        ' MontaFiltros sets bWhere when it adds a WHERE, which tells the exclusion block below
        ' whether to start with WHERE or AND.
        MontaFiltros(Filtro, sql, Cmd, bWhere)
        If oExceptionList Is Nothing = False AndAlso oExceptionList.Items.Count > 0 Then
          ' In this single-line If, both statements before Else run when no WHERE has been written
          ' yet. Otherwise only AND is appended.
          If bWhere = False Then sql.Append(" WHERE ") : bWhere = True Else sql.Append(" AND ")
          sql.Append(" COD_DC NOT IN ( ")
          Dim sbListIN As New StringBuilder
          For Each itmCheck As SyleNia.ListItem In oExceptionList.Items
            If sbListIN.Length > 0 Then sbListIN.Append(",")
            ' Each excluded value is converted with CInt and written with the invariant culture,
            ' so the IN list holds plain integers. For example, items with values 3 and 7 produce
            ' "COD_DC NOT IN ( 3,7 )".
            sbListIN.Append(CInt(itmCheck.Value).ToString(System.Globalization.CultureInfo.InvariantCulture))
          Next
          sql.Append(sbListIN.ToString)
          sql.Append(" ) ")
        End If
        ' Sorts on the second column, the composed text, so the order is textual: "10 - 1" comes
        ' before "2 - 1".
        sql.Append("ORDER BY 2 ")
        Cmd.CommandText = sql.ToString()
        Cmd.Connection = Cn
        If Trans Is Nothing = False Then Cmd.Transaction = Trans
        Dr = Cmd.ExecuteReader()
        ' The list is cleared only after the query has run, so a failure in building or executing
        ' it leaves the previous items in place.
        oList.Items.Clear()
        While Dr.Read()
          oList.Items.Add(New SyleNia.ListItem(Convert.ToString(Dr(1)), Dr(0)))
        End While
        Dr.Close()
        Dr = Nothing
      Finally
        If Cmd Is Nothing = False Then Cmd.Dispose()
      End Try
    Catch exc
      DBControl.FechaDataReader(Dr)
      er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabDECISOES_CONDUTASPlural")), exc)
    End Try
    If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cn)
    If er Is Nothing = False Then Throw er
  End Sub
  
  ''' <summary>
  ''' Fills oList with decisões taken from DECISOES. When Dentro is True it lists those linked to
  ''' CodConduta through DECISOES_CONDUTAS, and when it is False it lists those with no link to it.
  ''' Both selected columns are COD_DECISAO, so each item's text and value are the same id.
  ''' </summary>
  Public Shared Sub CarregaListaFKCodConduta(ByVal oList As Object, ByVal CodConduta As System.Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroDecisaoConduta , Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
    Dim Cn As SqlConnection = Nothing, sql As StringBuilder, Cmd As SqlCommand, Itm As SyleNia.ListItem, er As ApplicationException = Nothing, Dr As SqlDataReader = Nothing, bWhere As Boolean = False, exc As Exception
    If Trans Is Nothing Then
      Try
        Cn = DBControl.GetDBConnection(UseDB)
      Catch exc
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      End Try
    Else
      Cn = Trans.Connection
    End If
    Try
      Cmd = New SqlCommand
      Try
        sql = New StringBuilder
        sql.Append("SELECT	")
        If nMaxReg > 0 Then
          sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
        End If
        sql.Append("P.COD_DECISAO, P.COD_DECISAO ")
        sql.Append("FROM	DECISOES P ")
        If Dentro Then
          sql.Append(" INNER JOIN DECISOES_CONDUTAS F    ON P.COD_DECISAO = F.COD_DECISAO ")
        Else
          ' In the "not linked" case, the subquery's condition opens the WHERE, and bWhere is set
          ' so that filter conditions added after it join with AND.
          sql.Append(" WHERE   P.COD_DECISAO NOT IN ( ")
          sql.Append("     SELECT  COD_DECISAO ")
          sql.Append("     FROM    DECISOES_CONDUTAS ")
          sql.Append("     WHERE   COD_CONDUTA = @CodConduta ")
          sql.Append(" ) ")
          Cmd.Parameters.AddWithValue("@CodConduta", CodConduta)
          bWhere = True
        End If
        MontaFiltros(Filtro, sql, Cmd, bWhere)
        ' In the joined case, the conduta condition comes after any filters, so only the first
        ' condition written gets the WHERE keyword.
        If Dentro Then
          If bWhere = False Then sql.Append(" WHERE ") : bWhere = True Else sql.Append(" AND ")
          sql.Append("	F.COD_CONDUTA = @CodConduta ")
          Cmd.Parameters.AddWithValue("@CodConduta", CodConduta)
        End If
        sql.Append("ORDER BY 2 ")
        Cmd.CommandText = sql.ToString()
        Cmd.Connection = Cn
        If Trans Is Nothing = False Then Cmd.Transaction = Trans
        Dr = Cmd.ExecuteReader()
        oList.Items.Clear()
        While Dr.Read()
          oList.Items.Add(New SyleNia.ListItem(Dr(1), Dr(0)))
        End While
        Dr.Close()
        Dr = Nothing
      Finally
        If Cmd Is Nothing = False Then Cmd.Dispose()
      End Try
    Catch exc
      DBControl.FechaDataReader(Dr)
      er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabDECISOES_CONDUTASPlural")), exc)
    End Try
    If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cn)
    If er Is Nothing = False Then Throw er
  End Sub
  ''' <summary>
  ''' Fills oList with condutas from CONDUTAS, using NOME as the text and COD_CONDUTA as the value.
  ''' Dentro chooses between condutas linked to CodDecisao and condutas not linked to it. Because
  ''' the query orders by the second column, the list is sorted by NOME.
  ''' </summary>
  Public Shared Sub CarregaListaFKCodDecisao(ByVal oList As Object, ByVal CodDecisao As System.Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroDecisaoConduta , Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
    Dim Cn As SqlConnection = Nothing, sql As StringBuilder, Cmd As SqlCommand, Itm As SyleNia.ListItem, er As ApplicationException = Nothing, Dr As SqlDataReader = Nothing, bWhere As Boolean = False, exc As Exception
    If Trans Is Nothing Then
      Try
        Cn = DBControl.GetDBConnection(UseDB)
      Catch exc
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      End Try
    Else
      Cn = Trans.Connection
    End If
    Try
      Cmd = New SqlCommand
      Try
        sql = New StringBuilder
        sql.Append("SELECT	")
        If nMaxReg > 0 Then
          sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
        End If
        sql.Append("P.COD_CONDUTA, P.NOME ")
        sql.Append("FROM	CONDUTAS P ")
        If Dentro Then
          sql.Append(" INNER JOIN DECISOES_CONDUTAS F    ON P.COD_CONDUTA = F.COD_CONDUTA ")
        Else
          sql.Append(" WHERE   P.COD_CONDUTA NOT IN ( ")
          sql.Append("     SELECT  COD_CONDUTA ")
          sql.Append("     FROM    DECISOES_CONDUTAS ")
          sql.Append("     WHERE   COD_DECISAO = @CodDecisao ")
          sql.Append(" ) ")
          Cmd.Parameters.AddWithValue("@CodDecisao", CodDecisao)
          bWhere = True
        End If
        MontaFiltros(Filtro, sql, Cmd, bWhere)
        If Dentro Then
          If bWhere = False Then sql.Append(" WHERE ") : bWhere = True Else sql.Append(" AND ")
          sql.Append("	F.COD_DECISAO = @CodDecisao ")
          Cmd.Parameters.AddWithValue("@CodDecisao", CodDecisao)
        End If
        sql.Append("ORDER BY 2 ")
        Cmd.CommandText = sql.ToString()
        Cmd.Connection = Cn
        If Trans Is Nothing = False Then Cmd.Transaction = Trans
        Dr = Cmd.ExecuteReader()
        oList.Items.Clear()
        While Dr.Read()
          oList.Items.Add(New SyleNia.ListItem(Dr(1), Dr(0)))
        End While
        Dr.Close()
        Dr = Nothing
      Finally
        If Cmd Is Nothing = False Then Cmd.Dispose()
      End Try
    Catch exc
      DBControl.FechaDataReader(Dr)
      er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabDECISOES_CONDUTASPlural")), exc)
    End Try
    If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cn)
    If er Is Nothing = False Then Throw er
  End Sub
  
  ''' <summary>
  ''' Returns every DECISOES_CONDUTAS row that matches Filtro as a BODecisaoConduta array, which is
  ''' empty when nothing matches. nMaxReg greater than zero caps the number of rows.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroDecisaoConduta, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao ) As BODecisaoConduta()
    Dim Cn As SqlConnection = Nothing, sql As StringBuilder, Cmd As SqlCommand, Item As BODecisaoConduta, er As ApplicationException = Nothing, Dr As SqlDataReader = Nothing, bWhere As Boolean = False, exc As Exception, aListaTemp As New ArrayList
    If Trans Is Nothing Then
      Try
        Cn = DBControl.GetDBConnection(UseDB)
      Catch exc
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), exc)
      End Try
    Else
      Cn = Trans.Connection
    End If
    Try
      Cmd = New SqlCommand
      Try
        sql = New StringBuilder
        sql.Append(SqlSelect())
        If nMaxReg > 0 Then
          ' Replace affects every occurrence of "SELECT", and the text from SqlSelect contains
          ' exactly one, so this turns it into "SELECT TOP n".
          sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If
        ' Appending P after "FROM DECISOES_CONDUTAS " makes P the table alias that the conditions
        ' from MontaFiltros refer to.
        sql.Append(" P ")
        MontaFiltros(Filtro, sql, Cmd, bWhere)
        Cmd.CommandText = sql.ToString()
        Cmd.Connection = Cn
        If Trans Is Nothing = False Then Cmd.Transaction = Trans
        Dr = Cmd.ExecuteReader()
        While Dr.Read
          Item = New BODecisaoConduta
          CarregaDR(Dr, Item)
          aListaTemp.Add(Item)
        End While
        Dr.Close()
        Dr = Nothing
      Finally
        If Cmd Is Nothing = False Then Cmd.Dispose()
      End Try
    Catch exc
      DBControl.FechaDataReader(Dr)
      er = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), exc)
    End Try
    If Trans Is Nothing Then DBControl.ReleaseDBConnection(Cn)
    If er Is Nothing = False Then Throw er
    Return aListaTemp.ToArray(GetType(BODecisaoConduta))
  End Function
  
  ''' <summary>
  ''' Makes the decisões linked to CodConduta match the item values in oList, always inside its own
  ''' transaction on eDatabases.Producao. Both id lists are sorted and then walked together, so
  ''' links found only in the database are removed and ids found only in oList are inserted. For
  ''' example, database [2,5,8] and list [5,6]: 2 is removed, 5 is kept, 6 is inserted, and the
  ''' remaining 8 is removed by the tail loop.
  ''' </summary>
  Public Shared Sub SalvaListaCodConduta(ByVal oList As Object, ByVal CodConduta As System.Nullable(Of Integer))
    Dim Cn As SqlConnection = Nothing, er As ApplicationException = Nothing, _List As New ListBox, Trans As SqlTransaction = Nothing, aIDListaBD(), aIDListaUI() As Integer, aLista As ArrayList, Item As SyleNia.ListItem
    Dim nBD, nUI As Integer, bAchei As Boolean, objPrincipal As BODecisaoConduta
    nBD = 0 : nUI = 0 : bAchei = False
    Try
      Cn = DBControl.GetDBConnection(eDatabases.Producao)
    Catch exc As Exception
      Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
    End Try
    Try
      Trans = Cn.BeginTransaction
      ' Dentro True returns the decisões currently linked to CodConduta, read inside the same
      ' transaction as the writes that follow.
      CarregaListaFKCodConduta(_List, CodConduta, True, Nothing, 0, Trans)
      'Carrega os IDs da listBox lida do BD
      aLista = New ArrayList
      For Each Item In _List.Items
        aLista.Add(CInt(Item.Value))
      Next
      aLista.Sort()
      aIDListaBD = aLista.ToArray(GetType(Integer))
      'Carrega os IDs do ListBox fornecido pelo usuário
      aLista = New ArrayList
      For Each Item In oList.Items
        aLista.Add(CInt(Item.Value))
      Next
      aLista.Sort()
      aIDListaUI = aLista.ToArray(GetType(Integer))
      'Verifica Inserts e Deletes necessários
      While nUI < aIDListaUI.Length
        bAchei = False
        ' nBD only moves forward. It stops at a database id larger than the current list id, which
        ' leaves that id for the next list value. A match also advances nBD, so each database id
        ' is consumed once. A value repeated in oList finds no unconsumed match, so it is inserted
        ' again.
        While Not bAchei And nBD < aIDListaBD.Length
          If aIDListaUI(nUI) < aIDListaBD(nBD) Then
            Exit While
          ElseIf aIDListaUI(nUI) = aIDListaBD(nBD) Then
            bAchei = True
          Else
            ' A database id smaller than the current list id cannot appear later in the sorted
            ' list, so its link row is loaded and removed.
            objPrincipal = New BODecisaoConduta
            If objPrincipal.CarregaAK1(CodConduta, aIDListaBD(nBD), Trans, eDatabases.Producao) Then objPrincipal.Remove(Trans)
          End If
          nBD = nBD + 1
        End While
        ' No equal database id was found, so a new link is created. Salva takes the insert path
        ' because the new object has no COD_DC.
        If bAchei = False Then
          objPrincipal = New BODecisaoConduta
          objPrincipal.CodConduta = CodConduta
          objPrincipal.CodDecisao = aIDListaUI(nUI)
          objPrincipal.Salva(Trans)
        End If
        nUI = nUI + 1
      End While
      ' Database ids left past the last UI id are removed here, whatever the lengths of the two
      ' lists.
      If nBD < aIDListaBD.Length Then
        While nBD < aIDListaBD.Length
          objPrincipal = New BODecisaoConduta
          If objPrincipal.CarregaAK1(CodConduta, aIDListaBD(nBD), Trans, eDatabases.Producao) Then objPrincipal.Remove(Trans)
          nBD = nBD + 1
        End While
      End If
      'Finaliza transação
      Trans.Commit()
    Catch exc As Exception
      er = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabDECISOES_CONDUTASPlural")), exc)
      ' Trans.Connection becomes Nothing once a transaction has completed, so this check rolls
      ' back only a transaction that is still open.
      If Trans Is Nothing = False AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
    Finally
      ' The connection is released in Finally, so this happens on both success and failure, before
      ' er is thrown.
      DBControl.ReleaseDBConnection(Cn)
    End Try
    If er Is Nothing = False Then Throw er
  End Sub
  ''' <summary>
  ''' Runs the same sorted comparison for the condutas linked to CodDecisao, reading the current
  ''' links with CarregaListaFKCodDecisao and always inside its own transaction on
  ''' eDatabases.Producao.
  ''' </summary>
  Public Shared Sub SalvaListaCodDecisao_backup(ByVal oList As Object, ByVal CodDecisao As System.Nullable(Of Integer))
    Dim Cn As SqlConnection = Nothing, er As ApplicationException = Nothing, _List As New ListBox, Trans As SqlTransaction = Nothing, aIDListaBD(), aIDListaUI() As Integer, aLista As ArrayList, Item As SyleNia.ListItem
    Dim nBD, nUI As Integer, bAchei As Boolean, objPrincipal As BODecisaoConduta
    nBD = 0 : nUI = 0 : bAchei = False
    Try
      Cn = DBControl.GetDBConnection(eDatabases.Producao)
    Catch exc As Exception
      Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
    End Try
    Try
      Trans = Cn.BeginTransaction
      CarregaListaFKCodDecisao(_List, CodDecisao, True, Nothing, 0, Trans)
      'Carrega os IDs da listBox lida do BD
      aLista = New ArrayList
      For Each Item In _List.Items
        aLista.Add(CInt(Item.Value))
      Next
      aLista.Sort()
      aIDListaBD = aLista.ToArray(GetType(Integer))
      'Carrega os IDs do ListBox fornecido pelo usuário
      aLista = New ArrayList
      For Each Item In oList.Items
        aLista.Add(CInt(Item.Value))
      Next
      aLista.Sort()
      aIDListaUI = aLista.ToArray(GetType(Integer))
      'Verifica Inserts e Deletes necessários
      While nUI < aIDListaUI.Length
        bAchei = False
        While Not bAchei And nBD < aIDListaBD.Length
          If aIDListaUI(nUI) < aIDListaBD(nBD) Then
            Exit While
          ElseIf aIDListaUI(nUI) = aIDListaBD(nBD) Then
            bAchei = True
          Else
            objPrincipal = New BODecisaoConduta
            If objPrincipal.CarregaAK1(aIDListaBD(nBD), CodDecisao, Trans, eDatabases.Producao) Then objPrincipal.Remove(Trans)
          End If
          nBD = nBD + 1
        End While
        If bAchei = False Then
          objPrincipal = New BODecisaoConduta
          objPrincipal.CodDecisao = CodDecisao
          objPrincipal.CodConduta = aIDListaUI(nUI)
          objPrincipal.Salva(Trans)
        End If
        nUI = nUI + 1
      End While
      If aIDListaUI.Length < aIDListaBD.Length Then
        While nBD < aIDListaBD.Length
          objPrincipal = New BODecisaoConduta
          If objPrincipal.CarregaAK1(aIDListaBD(nBD), CodDecisao, Trans, eDatabases.Producao) Then objPrincipal.Remove(Trans)
          nBD = nBD + 1
        End While
      End If
      'Finaliza transação
      Trans.Commit()
    Catch exc As Exception
      er = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabDECISOES_CONDUTASPlural")), exc)
      If Trans Is Nothing = False AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
    Finally
      DBControl.ReleaseDBConnection(Cn)
    End Try
    If er Is Nothing = False Then Throw er
  End Sub
  ''' <summary>
  ''' Makes the condutas linked to CodDecisao match the item values in oList, using the same sorted
  ''' comparison. When Trans is given, every read and write joins it, and committing, rolling back
  ''' and releasing the connection are left to the caller.
  ''' </summary>
  Public Shared Sub SalvaListaCodDecisao(ByVal oList As Object, ByVal CodDecisao As System.Nullable(Of Integer), Optional Trans As Object = Nothing)
    Dim Cn As SqlConnection = Nothing, er As ApplicationException = Nothing, _List As New ListBox, bTransExterna As Boolean, aIDListaBD(), aIDListaUI() As Integer, aLista As ArrayList, Item As SyleNia.ListItem
    Dim nBD, nUI As Integer, bAchei As Boolean, objPrincipal As BODecisaoConduta
    nBD = 0 : nUI = 0 : bAchei = False
    If Trans Is Nothing Then
      bTransExterna = False
      Try
        Cn = DBControl.GetDBConnection(eDatabases.Producao)
      Catch exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      End Try
    Else
      bTransExterna = True
      Cn = Trans.Connection
    End If
    Try
      If Not bTransExterna Then Trans = Cn.BeginTransaction
      ' The current links are read through the same transaction, which may be the caller's, so
      ' they include changes the caller has not yet committed.
      CarregaListaFKCodDecisao(_List, CodDecisao, True, Nothing, 0, Trans)
      'Carrega os IDs da listBox lida do BD
      aLista = New ArrayList
      For Each Item In _List.Items
        aLista.Add(CInt(Item.Value))
      Next
      aLista.Sort()
      aIDListaBD = aLista.ToArray(GetType(Integer))
      'Carrega os IDs do ListBox fornecido pelo usuário
      aLista = New ArrayList
      For Each Item In oList.Items
        aLista.Add(CInt(Item.Value))
      Next
      aLista.Sort()
      aIDListaUI = aLista.ToArray(GetType(Integer))
      'Verifica Inserts e Deletes necessários
      While nUI < aIDListaUI.Length
        bAchei = False
        While Not bAchei And nBD < aIDListaBD.Length
          If aIDListaUI(nUI) < aIDListaBD(nBD) Then
            Exit While
          ElseIf aIDListaUI(nUI) = aIDListaBD(nBD) Then
            bAchei = True
          Else
            objPrincipal = New BODecisaoConduta
            If objPrincipal.CarregaAK1(aIDListaBD(nBD), CodDecisao, Trans, eDatabases.Producao) Then objPrincipal.Remove(Trans)
          End If
          nBD = nBD + 1
        End While
        If bAchei = False Then
          objPrincipal = New BODecisaoConduta
          objPrincipal.CodDecisao = CodDecisao
          objPrincipal.CodConduta = aIDListaUI(nUI)
          objPrincipal.Salva(Trans)
        End If
        nUI = nUI + 1
      End While
      If nBD < aIDListaBD.Length Then
        While nBD < aIDListaBD.Length
          objPrincipal = New BODecisaoConduta
          If objPrincipal.CarregaAK1(aIDListaBD(nBD), CodDecisao, Trans, eDatabases.Producao) Then objPrincipal.Remove(Trans)
          nBD = nBD + 1
        End While
      End If
      'Finaliza transação
      If Not bTransExterna Then Trans.Commit() : Trans.Dispose() : Trans = Nothing
    Catch exc As SqlException
      ' Duplicate-key errors get a message that names the COD_CONDUTA and COD_DECISAO columns as a
      ' pair that cannot repeat. Any other SqlException is reported as a save error.
      If exc.Number = SQL_CHAVE_DUPLICADA Or exc.Number = SQL_CHAVE_INDICE_DUPLICADA Then
        er = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabDECISOES_CONDUTASSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmDecisoesCondutasColCOD_CONDUTA"), ML.Valor("frmDecisoesCondutasColCOD_DECISAO"))), exc)
      Else
        er = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      End If
      ' An external transaction is left for the caller to roll back. The wrapped error is thrown
      ' immediately, and Finally still runs before it leaves the method.
      If Not bTransExterna AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
      Throw er
    Catch exc As Exception
      er = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabDECISOES_CONDUTASPlural")), exc)
      If Not bTransExterna AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
      Throw er
    Finally
      If Not bTransExterna Then DBControl.ReleaseDBConnection(Cn)
    End Try
    If er Is Nothing = False Then Throw er
  End Sub
  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroDecisaoConduta, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
    If Filtro Is Nothing = False Then
      If Filtro.CodConduta.HasValue Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append("	P.COD_CONDUTA = @CodConduta ")
        oCmd.Parameters.AddWithValue("@CodConduta", Filtro.CodConduta.Value)
      End If
      If Filtro.CodCondutaI.HasValue Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append("	P.COD_CONDUTA >= @CodCondutaI ")
        oCmd.Parameters.AddWithValue("@CodCondutaI", Filtro.CodCondutaI.Value)
      End If
      If Filtro.CodCondutaF.HasValue Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append("	P.COD_CONDUTA <= @CodCondutaF ")
        oCmd.Parameters.AddWithValue("@CodCondutaF", Filtro.CodCondutaF.Value)
      End If
      If Filtro.CodDc.HasValue Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append("	P.COD_DC = @CodDc ")
        oCmd.Parameters.AddWithValue("@CodDc", Filtro.CodDc.Value)
      End If
      If Filtro.CodDcI.HasValue Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append("	P.COD_DC >= @CodDcI ")
        oCmd.Parameters.AddWithValue("@CodDcI", Filtro.CodDcI.Value)
      End If
      If Filtro.CodDcF.HasValue Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append("	P.COD_DC <= @CodDcF ")
        oCmd.Parameters.AddWithValue("@CodDcF", Filtro.CodDcF.Value)
      End If
      If Filtro.CodDecisao.HasValue Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append("	P.COD_DECISAO = @CodDecisao ")
        oCmd.Parameters.AddWithValue("@CodDecisao", Filtro.CodDecisao.Value)
      End If
      If Filtro.CodDecisaoI.HasValue Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append("	P.COD_DECISAO >= @CodDecisaoI ")
        oCmd.Parameters.AddWithValue("@CodDecisaoI", Filtro.CodDecisaoI.Value)
      End If
      If Filtro.CodDecisaoF.HasValue Then
        If bWhere = False Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
        sb.Append("	P.COD_DECISAO <= @CodDecisaoF ")
        oCmd.Parameters.AddWithValue("@CodDecisaoF", Filtro.CodDecisaoF.Value)
      End If
    End If
  End Sub
  ''' <summary>
  ''' Ends with the FROM clause and a trailing space, so callers can append a WHERE clause or an
  ''' alias directly. CarregaDR reads these three columns by name.
  ''' </summary>
  Protected Shared Function SqlSelect() As String
    Dim sb As New StringBuilder
    sb.Append("SELECT	COD_CONDUTA ")
    sb.Append("	,COD_DC ")
    sb.Append("	,COD_DECISAO ")
    sb.Append("FROM	DECISOES_CONDUTAS ")
    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Columns are read by name, so column order does not matter. A DBNull becomes an empty Nullable
  ''' instead of raising a cast error.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BODecisaoConduta)
    If oDR("COD_CONDUTA") Is DBNull.Value = False Then obj._CodConduta = oDR("COD_CONDUTA") Else obj._CodConduta = Nothing
    If oDR("COD_DC") Is DBNull.Value = False Then obj._CodDc = oDR("COD_DC") Else obj._CodDc = Nothing
    If oDR("COD_DECISAO") Is DBNull.Value = False Then obj._CodDecisao = oDR("COD_DECISAO") Else obj._CodDecisao = Nothing
  End Sub

  ''' <summary>
  ''' Inserts the row when obj._CodDc is Nothing and otherwise updates the row with that COD_DC.
  ''' After an insert, the new key is stored in _CodDc so that a later Salva updates instead of
  ''' inserting again. Without Trans, the write runs in its own transaction on the connection chosen
  ''' by obj.CurrentDB.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BODecisaoConduta, Optional ByVal Trans As Object = Nothing)
    Dim Cn As SqlConnection = Nothing, sql As StringBuilder, er As ApplicationException = Nothing, bTransExterna As Boolean, bInsert As Boolean
    If Trans Is Nothing Then
      bTransExterna = False
      Try
        Cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      End Try
    Else
      bTransExterna = True
      Cn = Trans.Connection
    End If
    Try
      If bTransExterna = False Then Trans = Cn.BeginTransaction
      Using Cmd As New SqlCommand
        With Cmd
          .Connection = Cn
          .Transaction = Trans
          sql = New StringBuilder
          If obj._CodDc Is Nothing Then
            bInsert = True
            sql.Append("INSERT INTO DECISOES_CONDUTAS( ")
            sql.Append("	COD_CONDUTA ")
            sql.Append("	,COD_DECISAO ")
            sql.Append(") VALUES ( ")
            sql.Append("	@COD_CONDUTA ")
            sql.Append("	,@COD_DECISAO ")
            sql.Append(") ")
          Else
            sql.Append("UPDATE DECISOES_CONDUTAS SET ")
            sql.Append("	COD_CONDUTA = @COD_CONDUTA ")
            sql.Append("	,COD_DECISAO = @COD_DECISAO ")
            sql.Append("WHERE	COD_DC = @COD_DC ")
            .Parameters.AddWithValue("@COD_DC", obj._CodDc.Value)
          End If
          If obj._CodConduta.HasValue Then
            .Parameters.AddWithValue("@COD_CONDUTA", obj._CodConduta.Value)
          Else
            ' A missing value is sent as DBNull through a parameter explicitly typed Int, so the
            ' SQL type is set even though there is no value.
            .Parameters.Add("@COD_CONDUTA", SqlDbType.Int)
            .Parameters.Item("@COD_CONDUTA").Value = DBNull.Value
          End If
          If obj._CodDecisao.HasValue Then
            .Parameters.AddWithValue("@COD_DECISAO", obj._CodDecisao.Value)
          Else
            .Parameters.Add("@COD_DECISAO", SqlDbType.Int)
            .Parameters.Item("@COD_DECISAO").Value = DBNull.Value
          End If
          .CommandText = sql.ToString()
          ' Zero affected rows means the UPDATE found no row with that COD_DC. The error is
          ' stored, a transaction begun here is rolled back, and Exit Try skips both the identity
          ' read and the commit. er is then thrown after Finally releases the connection.
          If .ExecuteNonQuery() = 0 Then
            er = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabDECISOES_CONDUTASSingular")))
            If bTransExterna = False Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            Exit Try
          End If
        End With
        If bInsert Then
          Cmd.Parameters.Clear()
          ' Runs on the same connection and transaction as the INSERT, so @@IDENTITY returns the
          ' identity value that was just generated in this session.
          Cmd.CommandText = "SELECT @@IDENTITY"
          obj._CodDc = CInt(Cmd.ExecuteScalar())
        End If
      End Using
      If bTransExterna = False Then Trans.Commit() : Trans.Dispose() : Trans = Nothing
    Catch exc As SqlException
      ' Duplicate-key error numbers are turned into an "already registered" message for the
      ' COD_CONDUTA and COD_DECISAO pair.
      If exc.Number = SQL_CHAVE_DUPLICADA Or exc.Number = SQL_CHAVE_INDICE_DUPLICADA Then
        er = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabDECISOES_CONDUTASSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmDecisoesCondutasColCOD_CONDUTA"), ML.Valor("frmDecisoesCondutasColCOD_DECISAO"))), exc)
      Else
        er = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      End If
      If bTransExterna = False AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
      Throw er
    Catch exc As Exception
      er = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      If bTransExterna = False AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
      Throw er
    Finally
      If bTransExterna = False Then DBControl.ReleaseDBConnection(Cn)
    End Try
    If er Is Nothing = False Then Throw er
  End Sub


  ''' <summary>
  ''' Deletes the row whose COD_DC equals obj._CodDc. If _CodDc is Nothing, reading .Value throws
  ''' and the error is reported as a removal error. The affected row count is not checked, so
  ''' removing a row that no longer exists completes without error.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BODecisaoConduta, Optional ByVal Trans As Object = Nothing)
    Dim Cn As SqlConnection = Nothing, sql As StringBuilder, er As ApplicationException = Nothing, bTransExterna As Boolean
    If Trans Is Nothing Then
      bTransExterna = False
      Try
        Cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      End Try
    Else
      bTransExterna = True
      Cn = Trans.Connection
    End If
    Try
      If bTransExterna = False Then Trans = Cn.BeginTransaction
      Using Cmd As New SqlCommand
        With Cmd
          .Connection = Cn
          .Transaction = Trans
          sql = New StringBuilder
          sql.Append("DELETE FROM DECISOES_CONDUTAS ")
          sql.Append("WHERE	COD_DC = @COD_DC ")
          .Parameters.AddWithValue("@COD_DC", obj._CodDc.Value)
          .CommandText = sql.ToString()
          .ExecuteNonQuery()
        End With
      End Using
      If bTransExterna = False Then Trans.Commit() : Trans.Dispose() : Trans = Nothing
    Catch exc As SqlException
      ' The error number SQL_POSSUI_DEPENDENCIAS gets a dependency message. Any other SqlException
      ' is reported as a removal error.
      If exc.Number = SQL_POSSUI_DEPENDENCIAS Then
        er = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      Else
        er = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      End If
      If bTransExterna = False AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
    Catch exc As Exception
      er = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabDECISOES_CONDUTASSingular")), exc)
      If bTransExterna = False AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
    End Try
    ' Unlike Salva, the errors are held in er until here, so a connection obtained by this call is
    ' released before the exception leaves the method.
    If bTransExterna = False Then DBControl.ReleaseDBConnection(Cn)
    If er Is Nothing = False Then Throw er
  End Sub


End Class
