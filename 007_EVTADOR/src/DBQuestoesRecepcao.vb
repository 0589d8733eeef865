' Reads QUESTOES_RECEPCAO rows into BOQuestoesRecepcao objects, into item lists and into a
' DataTable. It also keeps a shared code-to-object cache for turning a code into its NOME. Each
' reader runs on the transaction's connection when Trans is given; otherwise it opens its own
' connection and releases it at the end. The object loaders build their SQL from SqlSelect and map
' rows with CarregaDR, and the filtered readers add WHERE/AND clauses through MontaFiltros. Query
' failures are wrapped in ApplicationException, held until any owned connection is released, then
' thrown; connection failures are thrown at once.
Imports TeldeRex

Partial Public Class DBQuestoesRecepcao


  Friend BOQuestoesRecepcao 
  ''' <summary>
  ''' Shared code-to-object map that Valor2Texto fills on first use; Nothing means not loaded yet.
  ''' Once it is set, lookups read only this dictionary and never query the table again.
  ''' </summary>
  Public Shared Cache As Dictionary(Of Integer, BOQuestoesRecepcao)=Nothing

  ''' <summary>
  ''' Returns the NOME for a code. The first call loads every row CarregaArray returns into Cache,
  ''' keyed by code, then calls itself once, and that call takes the Else branch. A code absent from
  ''' Cache makes Dictionary.Item throw KeyNotFoundException. A NOME stored as DBNull comes back as
  ''' String.Empty through CarregaDR.
  ''' </summary>
  Public Shared Function Valor2Texto(Cod_QuestoesRecepcao As Integer) As String
    If (Cache Is  Nothing) Then
      ' A new filter, no row limit (0) and no transaction, so CarregaArray opens and releases its
      ' own connection.
      Dim Cods() As BOQuestoesRecepcao = CarregaArray(New FiltroQuestoesRecepcao(), 0, Nothing)
      Dim oCache As New Dictionary(Of Integer, BOQuestoesRecepcao)
      ' On an empty result UBound is -1, so the loop is skipped and Cache becomes an empty
      ' dictionary.
      For i As Integer = LBound(Cods) To UBound(Cods)
        Dim Obj As BOQuestoesRecepcao = Cods(i)
        ' Dictionary.Add throws ArgumentException on a repeated code, and .Value throws
        ' InvalidOperationException for a row whose code came back null. Either way Cache stays
        ' Nothing, so the next call tries the full load again.
        oCache.Add(Obj.CodQuestaoRecepcao.Value, Obj)
      Next
      Cache = oCache
      Return Valor2Texto(Cod_QuestoesRecepcao)
    Else
      Return Cache.Item(Cod_QuestoesRecepcao).Nome
    End If
  End Function

#Region " CarregaArray "

  ''' <summary>
  ''' Returns every row matching Filtro as BOQuestoesRecepcao objects ordered by ORDEM, capped at
  ''' nMaxReg rows when nMaxReg is positive. Without Trans it opens a production connection and
  ''' releases it afterwards; with Trans it runs on that transaction's connection and leaves it
  ''' open. No matching rows gives an empty array, not Nothing.
  ''' </summary>
  Public Shared Function CarregaArray(Filtro As FiltroQuestoesRecepcao, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOQuestoesRecepcao()
    Dim oConn As SqlClient.SqlConnection = Nothing
    Dim sqlSELECT As Text.StringBuilder
    Dim appException As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim arList As New ArrayList()
    Dim obj As BOQuestoesRecepcao

    If Trans Is Nothing Then
      Try
        oConn = GetDBConnection(eDatabases.Producao)
      Catch Excpt As Exception
        Throw New ApplicationException("TurnoHorario: Erro durante a conexão com o banco de dados. ", Excpt)
      End Try
    Else
      ' Trans is late bound: it must expose Connection and must be a SqlTransaction, since it is
      ' cast to one before the command runs.
      oConn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If
    Try
      Using oCmd As New SqlClient.SqlCommand
        sqlSELECT = New Text.StringBuilder
        sqlSELECT.Append(DBQuestoesRecepcao.SqlSelect())
        ' Every "SELECT" in the builder is rewritten, and at this point the builder holds only
        ' SqlSelect's text, which has one. For example, nMaxReg 10 gives "SELECT TOP 10" followed
        ' by the column list.
        If nMaxReg > 0 Then sqlSELECT.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        ' Appends the filter clauses and binds their parameters on oCmd; bWhere starts False, so
        ' the first clause opens with WHERE.
        MontaFiltros(Filtro, sqlSELECT, oCmd, bWhere)
        ' Appended after the filters, since ORDER BY must follow the WHERE clause.
        sqlSELECT.Append(" ORDER BY P.ORDEM ")
        oCmd.CommandText = sqlSELECT.ToString
        oCmd.Connection = oConn
        If Not (Trans Is Nothing) Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
        dr = oCmd.ExecuteReader()
        ' Each row becomes a new object, filled by CarregaDR and collected in an untyped
        ' ArrayList.
        While dr.Read()
          obj = New BOQuestoesRecepcao
          CarregaDR(dr, obj)
          arList.Add(obj)
        End While
        dr.Close()
        ' Cleared once closed, so the catch block gets Nothing instead of a reader that is already
        ' closed.
        dr = Nothing
      End Using
    Catch Excpt As Exception
      FechaDataReader(dr)
      ' Held rather than thrown, so an owned connection is released first.
      appException = New ApplicationException("Erro durante a carga do array de TurnoHorario. ", Excpt)
    End Try

    ' Only a connection this method opened is released; a caller's transaction connection stays
    ' open for its owner.
    If Trans Is Nothing Then ReleaseDBConnection(oConn)

    If Not (appException Is Nothing) Then
      Throw appException
    Else
      ' ToArray(Type) builds an array of that element type, and CType converts it to the typed
      ' return array.
      Return CType(arList.ToArray(GetType(BOQuestoesRecepcao)), BOQuestoesRecepcao())
    End If
  End Function

#End Region

#Region " Carrega "

  ''' <summary>
  ''' Loads the row whose COD_QUESTAO_RECEPCAO equals CodQuestoesRecepcao into obj and returns True.
  ''' When no row matches it returns False and leaves obj untouched. obj must already exist: its
  ''' CurrentDB picks the database when no Trans is given, and CarregaDR writes into it.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOQuestoesRecepcao, CodQuestoesRecepcao As Integer, Optional Trans As Object = Nothing) As Boolean
    Dim oConn As SqlClient.SqlConnection = Nothing
    Dim sqlSELECT As Text.StringBuilder
    Dim appException As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bExiste As Boolean = False

    If Trans Is Nothing Then
      Try
        oConn = GetDBConnection(obj.CurrentDB)
      Catch Excpt As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), Excpt)
      End Try
    Else
      oConn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If
    Try
      sqlSELECT = New Text.StringBuilder
      sqlSELECT.Append(DBQuestoesRecepcao.SqlSelect())
      '	Chave da tabela QUESTOES_RECEPCAO
      sqlSELECT.Append("WHERE  COD_QUESTAO_RECEPCAO = @COD_QUESTAO_RECEPCAO ")

      Using oCmd As New SqlClient.SqlCommand(sqlSELECT.ToString, oConn)
        '	Chave da tabela QUESTOES_RECEPCAO
        oCmd.Parameters.AddWithValue("@COD_QUESTAO_RECEPCAO", CodQuestoesRecepcao)

        If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

        dr = oCmd.ExecuteReader()

        If dr.Read() Then
          bExiste = True
          CarregaDR(dr, obj)
        End If
        dr.Close()
      End Using

    Catch Excpt As Exception
      FechaDataReader(dr)
      appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), Excpt)
    End Try

    If Trans Is Nothing Then ReleaseDBConnection(oConn)

    If Not (appException Is Nothing) Then
      Throw appException
    Else
      Return bExiste
    End If
  End Function

#End Region

#Region " CarregaAK1 "

  ''' <summary>
  ''' Works like Carrega but matches NOME exactly (=, not the LIKE that MontaFiltros uses) and
  ''' returns whether a row was found. There is no ORDER BY, so if several rows share the name, the
  ''' server decides which one fills obj.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BOQuestoesRecepcao, Nome As String, Optional Trans As Object = Nothing)
    Dim oConn As SqlClient.SqlConnection = Nothing
    Dim sqlSELECT As Text.StringBuilder
    Dim appException As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bExiste As Boolean = False

    If Trans Is Nothing Then
      Try
        oConn = GetDBConnection(obj.CurrentDB)
      Catch Excpt As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), Excpt)
      End Try
    Else
      oConn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If
    Try
      Using oCmd As New SqlClient.SqlCommand
        sqlSELECT = New Text.StringBuilder
        sqlSELECT.Append(DBQuestoesRecepcao.SqlSelect())
        '	Chave Candidata da tabela QUESTOES_RECEPCAO
        sqlSELECT.Append("WHERE  NOME = @NOME ")

        '	Chave Candidata da tabela QUESTOES_RECEPCAO
        oCmd.Parameters.AddWithValue("@NOME", Nome)
        oCmd.CommandText = sqlSELECT.ToString
        oCmd.Connection = oConn

        If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

        dr = oCmd.ExecuteReader()

        If dr.Read() Then
          bExiste = True
          CarregaDR(dr, obj)
        End If
        dr.Close()
        dr = Nothing
      End Using

    Catch Excpt As Exception
      FechaDataReader(dr)
      appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), Excpt)
    End Try

    If Trans Is Nothing Then ReleaseDBConnection(oConn)

    If Not (appException Is Nothing) Then
      Throw appException
    Else
      Return bExiste
    End If
  End Function
#End Region

#Region " CarregaListaAK1Excecao "

  ''' <summary>
  ''' Fills oList with NOME as text and the code as value, sorted by NOME, leaving out the codes in
  ''' oExceptionList. Both lists are late bound and must expose an Items collection. Excluded items
  ''' are read as SyleNia.ListItem.
  ''' </summary>
  Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroQuestoesRecepcao, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
    Dim oConn As SqlClient.SqlConnection = Nothing
    Dim sqlSELECT As Text.StringBuilder
    Dim appException As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bWhere As Boolean = False


    If Trans Is Nothing Then
      Try
        oConn = GetDBConnection(eDatabases.Producao)
      Catch Excpt As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), Excpt)
      End Try
    Else
      oConn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If
    Try
      Using oCmd As New SqlClient.SqlCommand
        sqlSELECT = New Text.StringBuilder
        ' Columns are chosen so that ordinal 0 is the code and ordinal 1 is NOME, which the
        ' reading loop and ORDER BY 2 rely on. When nMaxReg is positive, TOP goes right after
        ' SELECT.
        sqlSELECT.Append("SELECT" & vbTab)
        If nMaxReg > 0 Then sqlSELECT.AppendFormat("TOP {0} ", nMaxReg.ToString)
        sqlSELECT.Append("COD_QUESTAO_RECEPCAO, NOME ")
        ' The alias P matches the P.-prefixed columns that MontaFiltros writes.
        sqlSELECT.Append("FROM" & vbTab & "QUESTOES_RECEPCAO AS P ")

        MontaFiltros(Filtro, sqlSELECT, oCmd, bWhere)

        '	Cria a cláusula IN para verificar as exceções
        If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
          If Not bWhere Then
            sqlSELECT.Append(" WHERE ")
            bWhere = True
          Else
            sqlSELECT.Append(" AND ")
          End If
          ' Each excluded item gets its own numbered parameter; three items give "NOT IN (
          ' @Excecao0,@Excecao1,@Excecao2 )". Each item's Value is bound as given.
          sqlSELECT.Append(" COD_QUESTAO_RECEPCAO NOT IN ( ")
          Dim sParam As New Text.StringBuilder
          Dim func As SyleNia.ListItem
          Dim nParam As Integer = 0
          For Each func In oExceptionList.Items
            If sParam.Length > 0 Then sParam.Append(",")
            sParam.Append("@Excecao" & nParam.ToString)
            oCmd.Parameters.AddWithValue("@Excecao" & nParam.ToString, func.Value)
            nParam += 1
          Next
          sqlSELECT.Append(sParam.ToString)
          sqlSELECT.Append(" ) ")
        End If

        ' Sorts by the second selected column, NOME.
        sqlSELECT.Append("ORDER BY 2 ")

        oCmd.CommandText = sqlSELECT.ToString
        oCmd.Connection = oConn


        If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

        dr = oCmd.ExecuteReader()

        ' Cleared only after the query has run, so a failure before this point leaves the list's
        ' previous items in place.
        oList.Items.Clear()
        While dr.Read()
          oList.Items.Add(New SyleNia.ListItem(CType(dr.Item(1), String), CType(dr.Item(0), String)))
        End While
        dr.Close()
        dr = Nothing
      End Using
    Catch Excpt As Exception
      FechaDataReader(dr)
      appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabQUESTOES_RECEPCAOPlural")), Excpt)
    End Try

    If Trans Is Nothing Then ReleaseDBConnection(oConn)

    If Not (appException Is Nothing) Then Throw appException

  End Sub
  ''' <summary>
  ''' Same as CarregaListaAK1Excecao, but it also selects ORDEM, sorts by it (ordinal 3) and passes
  ''' it to each ListItem as a nullable Integer third argument. SQL Server puts null ORDEM values
  ''' first in this ascending order.
  ''' </summary>
  Public Shared Sub CarregaListaAK1ExcecaoComOrdem(oList As Object, Filtro As FiltroQuestoesRecepcao, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
    Dim oConn As SqlClient.SqlConnection = Nothing
    Dim sqlSELECT As Text.StringBuilder
    Dim appException As ApplicationException = Nothing
    Dim dr As SqlClient.SqlDataReader = Nothing
    Dim bWhere As Boolean = False


    If Trans Is Nothing Then
      Try
        oConn = GetDBConnection(eDatabases.Producao)
      Catch Excpt As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), Excpt)
      End Try
    Else
      oConn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If
    Try
      Using oCmd As New SqlClient.SqlCommand
        sqlSELECT = New Text.StringBuilder
        sqlSELECT.Append("SELECT" & vbTab)
        If nMaxReg > 0 Then sqlSELECT.AppendFormat("TOP {0} ", nMaxReg.ToString)
        sqlSELECT.Append("COD_QUESTAO_RECEPCAO, NOME, ORDEM ")
        sqlSELECT.Append("FROM" & vbTab & "QUESTOES_RECEPCAO AS P ")

        MontaFiltros(Filtro, sqlSELECT, oCmd, bWhere)

        '	Cria a cláusula IN para verificar as exceções
        If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
          If Not bWhere Then
            sqlSELECT.Append(" WHERE ")
            bWhere = True
          Else
            sqlSELECT.Append(" AND ")
          End If
          sqlSELECT.Append(" COD_QUESTAO_RECEPCAO NOT IN ( ")
          Dim sParam As New Text.StringBuilder
          Dim func As SyleNia.ListItem
          Dim nParam As Integer = 0
          For Each func In oExceptionList.Items
            If sParam.Length > 0 Then sParam.Append(",")
            sParam.Append("@Excecao" & nParam.ToString)
            oCmd.Parameters.AddWithValue("@Excecao" & nParam.ToString, func.Value)
            nParam += 1
          Next
          sqlSELECT.Append(sParam.ToString)
          sqlSELECT.Append(" ) ")
        End If

        sqlSELECT.Append("ORDER BY 3 ")

        oCmd.CommandText = sqlSELECT.ToString
        oCmd.Connection = oConn


        If Not Trans Is Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

        dr = oCmd.ExecuteReader()

        oList.Items.Clear()
        While dr.Read()
          ' The IsDBNull check turns a null ORDEM into an empty Integer? instead of failing the
          ' cast.
          oList.Items.Add(New SyleNia.ListItem(CType(dr.Item(1), String), CType(dr.Item(0), String), If(dr.IsDBNull(2), CType(Nothing, Integer?), CType(dr.Item(2), Integer?))))
        End While
        dr.Close()
        dr = Nothing
      End Using
    Catch Excpt As Exception
      FechaDataReader(dr)
      appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabQUESTOES_RECEPCAOPlural")), Excpt)
    End Try

    If Trans Is Nothing Then ReleaseDBConnection(oConn)

    If Not (appException Is Nothing) Then Throw appException

  End Sub

#End Region

#Region " MontaFiltros "

  ''' <summary>
  ''' Appends one condition for each filter value that is set, prefixed by WHERE while bWhere is
  ''' False and by AND after that, and binds its parameter on oCmd. bWhere is ByRef so callers can
  ''' keep appending conditions, as the exception lists do. A Nothing Filtro adds nothing and leaves
  ''' bWhere as it was.
  ''' </summary>
  Protected Shared Sub MontaFiltros(Filtro As FiltroQuestoesRecepcao, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

    '-- Se há filtro, verifica se é necessário montar o sqlWHERE
    If (Not Filtro Is Nothing) Then

      '	Chave da tabela QUESTOES_RECEPCAO 
      If Filtro.CodQuestaoRecepcao.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_QUESTAO_RECEPCAO = @CodQuestaoRecepcao ")
        oCmd.Parameters.AddWithValue("@CodQuestaoRecepcao", Filtro.CodQuestaoRecepcao.Value)
      End If

      '	Chave Candidata da tabela QUESTOES_RECEPCAO 
      If (Filtro.Nome <> String.Empty) Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.NOME LIKE @Nome ")
        oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
      End If

      If Filtro.Ordem.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.ORDEM LIKE @Ordem ")
        oCmd.Parameters.AddWithValue("@Ordem", Filtro.Ordem)
      End If

      ' -- Filtro por posição binária
      If Filtro.MotivoChExibir.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        ' Each flag is one character at an odd position: @MotivoChExibir 0 checks position 1, and
        ' 3 checks position 7. A row passes when that character is not '0'. A position past the
        ' string's end yields '', which also passes, while a null MOTIVOS_CH_EXIBIR makes the
        ' comparison unknown and the row is left out.
        sb.Append(" substring( P.MOTIVOS_CH_EXIBIR , 1+2*@MotivoChExibir ,1) <> '0' ")
        oCmd.Parameters.AddWithValue("@MotivoChExibir", Filtro.MotivoChExibir)
      End If

      If Filtro.Timestamp.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        ' Compares against TSTAMP cast to INT, the same form SqlSelect returns, and keeps rows
        ' whose stamp is greater than the given value.
        sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
      End If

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

    End If
  End Sub
#End Region

#Region " SqlSelect "

  ''' <summary>
  ''' Builds the shared column list and FROM clause with alias P. Column names must match the names
  ''' CarregaDR reads, and the text ends with a space so callers can append WHERE, filters or ORDER
  ''' BY.
  ''' </summary>
  Protected Shared Function SqlSelect() As String
    Dim sql As New Text.StringBuilder

    sql.Append("SELECT" & vbTab & "P.COD_QUESTAO_RECEPCAO ")
    sql.Append(vbTab & ",P.NOME ")
    sql.Append(vbTab & ",P.ORDEM ")
    sql.Append(vbTab & ",P.ATIVO ")
    sql.Append(vbTab & ",P.MOTIVOS_CH_EXIBIR ")
    ' TSTAMP comes back as INT to fit the Integer? property. Salva compares it in that form for
    ' its concurrency check.
    sql.Append(vbTab & ",CAST(P.TSTAMP AS INT) AS [TSTAMP] ")
    sql.Append("FROM" & vbTab & "QUESTOES_RECEPCAO P ")

    SqlSelect = sql.ToString()
  End Function

#End Region

#Region " CarregaDR "

  ''' <summary>
  ''' Copies each column of the current row into obj's backing fields, reading them by name, so the
  ''' reader must carry every SqlSelect column. DBNull becomes Nothing for each field except NOME,
  ''' which becomes String.Empty.
  ''' </summary>
  Protected Shared Sub CarregaDR(oDR As SqlClient.SqlDataReader, ByRef obj As BOQuestoesRecepcao)

    If Not oDR.Item("ATIVO") Is DBNull.Value Then
      obj._Ativo = CType(oDR.Item("ATIVO"), Boolean?)
    Else
      obj._Ativo = Nothing
    End If

    If Not oDR.Item("COD_QUESTAO_RECEPCAO") Is DBNull.Value Then
      obj._CodQuestaoRecepcao = CType(oDR.Item("COD_QUESTAO_RECEPCAO"), Integer?)
    Else
      obj._CodQuestaoRecepcao = Nothing
    End If

    If Not oDR.Item("NOME") Is DBNull.Value Then
      obj._Nome = CType(oDR.Item("NOME"), String)
    Else
      obj._Nome = String.Empty
    End If

    If Not oDR.Item("ORDEM") Is DBNull.Value Then
      obj._Ordem = CType(oDR.Item("ORDEM"), Integer?)
    Else
      obj._Ordem = Nothing
    End If

    If Not oDR.Item("MOTIVOS_CH_EXIBIR") Is DBNull.Value Then
      obj._MotivosChExibir = CType(oDR.Item("MOTIVOS_CH_EXIBIR"), String)
    Else
      obj._MotivosChExibir = Nothing
    End If

    If Not oDR.Item("TSTAMP") Is DBNull.Value Then
      obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
    Else
      obj._Tstamp = Nothing
    End If

  End Sub

#End Region

#Region " CarregaDT "

  ''' <summary>
  ''' Runs the same query as CarregaArray but orders it by NOME and returns a DataTable with
  ''' SqlSelect's columns. The connection and transaction are handled the same way.
  ''' </summary>
  Public Shared Function CarregaDT(Filtro As FiltroQuestoesRecepcao, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As DataTable
    Dim oConn As SqlClient.SqlConnection = Nothing
    Dim sqlSELECT As Text.StringBuilder
    Dim appException As ApplicationException = Nothing
    Dim bWhere As Boolean = False
    Dim dt As New DataTable

    If Trans Is Nothing Then
      Try
        oConn = GetDBConnection(eDatabases.Producao)
      Catch Excpt As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOES_RECEPCAOSingular")), Excpt)
      End Try
    Else
      oConn = CType(Trans.Connection, SqlClient.SqlConnection)
    End If
    Try
      Using oCmd As New SqlClient.SqlCommand
        sqlSELECT = New Text.StringBuilder
        sqlSELECT.Append(DBQuestoesRecepcao.SqlSelect())
        If nMaxReg > 0 Then sqlSELECT.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        MontaFiltros(Filtro, sqlSELECT, oCmd, bWhere)
        sqlSELECT.Append(" ORDER BY P.NOME ")
        oCmd.CommandText = sqlSELECT.ToString
        oCmd.Connection = oConn
        If Not (Trans Is Nothing) Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

        dt = New DataTable()
        Dim adapter As New SqlClient.SqlDataAdapter(oCmd)
        ' Fill still creates the columns when no rows come back, so an empty result is a table
        ' with columns and no rows.
        adapter.Fill(dt)
        adapter.Dispose()
      End Using
    Catch Excpt As Exception
      appException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabACESSOSSingular")), Excpt)
    End Try

    If Trans Is Nothing Then ReleaseDBConnection(oConn)

    If Not (appException Is Nothing) Then
      Throw appException
    Else
      Return dt
    End If
  End Function

#End Region

End Class
