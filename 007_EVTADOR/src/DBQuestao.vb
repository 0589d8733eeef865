' Reads and writes QUESTOES rows for BOQuestao objects. Loads go by key, by group and name, or by
' a FiltroQuestao whose set fields MontaFiltros turns into WHERE predicates on the alias P.
' SqlSelect gives the shared column list, and CarregaDR copies a row into the object, with NULL
' becoming Nothing or an empty string. Salva inserts or updates under a TSTAMP check and repeats
' the write on a QUESTOES copy in another database; Remove deletes from both; each runs in one
' transaction. Without a caller transaction each method opens and releases its own connection;
' with one, it uses that transaction's connection and leaves its lifetime to the caller.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

''' <summary>
''' Every method is Shared and keeps no state between calls. Each follows one pattern: get a
''' connection, run the SQL inside Try, store any error in oExc, release the connection if it was
''' opened here, then throw the stored error. Storing instead of throwing inside Catch is what lets
''' the release run first.
''' </summary>
Public Class DBQuestao

  Friend BOQuestao As Object

#Region " Carrega "

  ''' <summary>
  ''' Returns True and fills obj when a row with CodQuestao exists. When no row matches, it returns
  ''' False and leaves obj exactly as it was. obj.CurrentDB picks the database only when no
  ''' transaction is passed. A failure raised after CarregaDR has started can leave obj partly
  ''' overwritten.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOQuestao, ByVal CodQuestao As Integer, _
                                Optional ByVal Trans As Object = Nothing) As Boolean
    Dim cn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim CarregouRegistro As Boolean = False

    ' The method owns the connection only when Trans is Nothing, and it releases only a connection
    ' it opened itself.
    If (Trans Is Nothing) Then
      ' A failure to connect is thrown at once, because nothing has been acquired yet that would
      ' need releasing.
      Try
        cn = GetDBConnection(obj.CurrentDB)
      Catch Exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOESSingular")), Exc)
      End Try
    Else
      ' Trans is typed Object, so Trans.Connection is resolved at run time. Callers must pass a
      ' SqlTransaction, which the CType below also requires.
      cn = Trans.Connection
    End If

    Try
      'Prepara SQL
      sql = New StringBuilder
      sql.Append(SqlSelect())
      sql.Append("WHERE  COD_QUESTAO = @COD_QUESTAO ")

      Using cmd As New SqlCommand(sql.ToString, cn)
        cmd.Parameters.AddWithValue("@COD_QUESTAO", CodQuestao)
        ' SqlClient rejects a command whose connection has a pending transaction unless that
        ' transaction is set on the command, so it is set whenever one was passed.
        If (Trans IsNot Nothing) Then
          cmd.Transaction = CType(Trans, SqlTransaction)
        End If
        ' Only the first row read is used; any further rows are ignored.
        dr = cmd.ExecuteReader()
        If (dr.Read()) Then
          CarregouRegistro = True
          'Carrega Objeto de negócio com valores encontrados
          CarregaDR(dr, obj)
        End If
        dr.Close()
      End Using
    Catch Exc As Exception
      ' The reader may still be open when the error occurs. It is passed to FechaDataReader before
      ' the connection is released further down.
      FechaDataReader(dr)
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOESSingular")), Exc)
    End Try

    ' This runs whether or not an error was stored, so the connection returns to
    ' ReleaseDBConnection before the error is thrown.
    If (Trans Is Nothing) Then
      ReleaseDBConnection(cn)
    End If

    If (oExc IsNot Nothing) Then
      Throw oExc
    End If

    Return CarregouRegistro
  End Function

  ''' <summary>
  ''' Loads by the pair COD_QUESTAO_GRUPO and NOME. That is the same pair Salva names when a unique
  ''' key is violated. NOME is compared with = and not LIKE. Like Carrega, it fills obj only when a
  ''' row is found and returns whether one was.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BOQuestao, ByVal CodQuestaoGrupo As System.Nullable(Of Integer), _
                                ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
    Dim cn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim CarregouRegistro As Boolean = False

    If (Trans Is Nothing) Then
      Try
        cn = GetDBConnection(obj.CurrentDB)
      Catch Exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOESSingular")), Exc)
      End Try
    Else
      cn = Trans.Connection
    End If

    Try
      Using cmd As New SqlCommand()
        'Prepara SQL
        sql = New StringBuilder
        sql.Append(SqlSelect())
        sql.Append("WHERE  COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
        ' CodQuestaoGrupo must have a value. Otherwise .Value throws InvalidOperationException
        ' here, inside the Try, and it reaches the caller wrapped as a load error.
        cmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO", CodQuestaoGrupo.Value)
        sql.Append("AND  NOME = @NOME ")
        cmd.Parameters.AddWithValue("@NOME", Nome)

        cmd.CommandText = sql.ToString
        cmd.Connection = cn
        If (Trans IsNot Nothing) Then
          cmd.Transaction = CType(Trans, SqlTransaction)
        End If

        dr = cmd.ExecuteReader()
        If (dr.Read()) Then
          CarregouRegistro = True
          'Carrega Objeto de negócio com valores encontrados
          CarregaDR(dr, obj)
        End If
        dr.Close()
        dr = Nothing
      End Using
    Catch Exc As Exception
      FechaDataReader(dr)
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOESSingular")), Exc)
    End Try

    If (Trans Is Nothing) Then
      ReleaseDBConnection(cn)
    End If

    If (oExc IsNot Nothing) Then
      Throw oExc
    End If

    Return CarregouRegistro
  End Function

  ''' <summary>
  ''' Fills oList with one ListItem per question. The item text is NOME and the item value is
  ''' COD_QUESTAO. Rows matching Filtro are returned, minus every code in oExceptionList, sorted by
  ''' name, and capped at nMaxReg when nMaxReg is above zero. oList and oExceptionList are
  ''' late-bound, and each needs an Items collection.
  ''' </summary>
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                           ByVal Filtro As FiltroQuestao, _
                                           ByVal oExceptionList As Object, _
                                           Optional ByVal nMaxReg As Integer = 0, _
                                           Optional ByVal Trans As Object = Nothing, _
                                           Optional ByVal UseDB As eDatabases = eDatabases.Producao)
    Dim cn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim Filtrado As Boolean = False

    If (Trans Is Nothing) Then
      Try
        cn = GetDBConnection(UseDB)
      Catch Exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOESSingular")), Exc)
      End Try
    Else
      cn = Trans.Connection
    End If

    Try
      Using cmd As New SqlCommand()
        'Prepara SQL
        sql = New StringBuilder
        ' The column list is written by hand and not taken from SqlSelect. Its positions matter:
        ' dr(0) is the code and dr(1) is the name, and ORDER BY 2 sorts on NOME.
        sql.Append("SELECT	")

        ' Example: nMaxReg = 25 yields "SELECT TOP 25 COD_QUESTAO, NOME, ...". A value of 0 or
        ' less adds no TOP, so every matching row is returned.
        If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)

        sql.Append("COD_QUESTAO, NOME, COD_QUESTAO_GRUPO ")
        ' The alias P is required because every predicate MontaFiltros writes is qualified with P.
        sql.Append("FROM	QUESTOES AS P ")
        ' MontaFiltros sets Filtrado to True if it wrote a WHERE. The exception clause below then
        ' knows whether to open with WHERE or to join with AND.
        MontaFiltros(Filtro, sql, cmd, Filtrado)

        ' Each excluded code becomes its own parameter. Example: three items give "COD_QUESTAO NOT
        ' IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )". The counter keeps the names distinct from one
        ' another and from the filter parameters. An empty or missing list adds no clause.
        If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
          If (Not Filtrado) Then
            sql.Append(" WHERE ")
            Filtrado = True
          Else
            sql.Append(" AND ")
          End If
          sql.Append(" COD_QUESTAO NOT IN ( ")
          Dim sb As New System.Text.StringBuilder
          Dim nExcecao As Integer = 0
          For Each item As SyleNia.ListItem In oExceptionList.Items
            If sb.Length > 0 Then sb.Append(",")
            sb.Append("@EXCECAO" & nExcecao.ToString)
            cmd.Parameters.AddWithValue("@EXCECAO" & nExcecao.ToString, item.Value)
            nExcecao += 1
          Next
          sql.Append(sb.ToString)
          sql.Append(" ) ")
        End If
        sql.Append("ORDER BY 2 ")

        cmd.CommandText = sql.ToString
        cmd.Connection = cn
        If (Trans IsNot Nothing) Then
          cmd.Transaction = CType(Trans, SqlTransaction)
        End If
        dr = cmd.ExecuteReader()
        Dim sDesc As String = String.Empty
        ' The list is cleared only after ExecuteReader succeeds. A failed query therefore leaves
        ' the previous items in oList.
        oList.Items.Clear()
        While dr.Read()
          sDesc = dr(1).ToString
          ' Filtro is read on every row, so it must not be Nothing here, even though MontaFiltros
          ' accepts Nothing. When no group was filtered, the text is prefixed with the group name.
          ' Example: group "Saúde" and question "Peso" give "Saúde/Peso". This costs one extra
          ' BOQuestaoGrupo load per row.
          If Not Filtro.CodQuestaoGrupo.HasValue Then
            Dim oGrupoQuestao As New BOQuestaoGrupo
            oGrupoQuestao.Carrega(Integer.Parse(dr.Item("COD_QUESTAO_GRUPO").ToString), Nothing)
            sDesc = String.Format("{0}/{1}", oGrupoQuestao.Nome, dr(1))
          End If
          oList.Items.Add(New SyleNia.ListItem(sDesc, dr(0)))
        End While
        dr.Close()
        dr = Nothing
      End Using
    Catch Exc As Exception
      FechaDataReader(dr)
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabQUESTOESSingular")), Exc)
    End Try

    If (Trans Is Nothing) Then
      ReleaseDBConnection(cn)
    End If

    If (oExc IsNot Nothing) Then
      Throw oExc
    End If
  End Sub

  ''' <summary>
  ''' Returns one new BOQuestao per matching row, in the order the server returns them. If nothing
  ''' matches, it returns an empty array and not Nothing.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroQuestao, _
                                        Optional ByVal nMaxReg As Integer = 0, _
                                        Optional ByVal Trans As Object = Nothing, _
                                        Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOQuestao()
    Dim cn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim Filtrado As Boolean = False
    Dim alTemp As New ArrayList
    Dim oTemp As BOQuestao

    If (Trans Is Nothing) Then
      Try
        cn = GetDBConnection(UseDB)
      Catch Exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOESSingular")), Exc)
      End Try
    Else
      cn = Trans.Connection
    End If

    Try
      Using cmd As New SqlCommand()
        'Prepara SQL
        sql = New StringBuilder
        sql.Append(SqlSelect())
        If (nMaxReg > 0) Then
          ' Replace runs before the filters are appended. Its only target is the single SELECT in
          ' SqlSelect. Example: nMaxReg = 10 turns "SELECT\tATIVO" into "SELECT TOP 10\tATIVO".
          sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If
        MontaFiltros(Filtro, sql, cmd, Filtrado)

        cmd.CommandText = sql.ToString
        cmd.Connection = cn
        If (Trans IsNot Nothing) Then
          cmd.Transaction = CType(Trans, SqlTransaction)
        End If
        dr = cmd.ExecuteReader()
        While dr.Read()
          oTemp = New BOQuestao
          ' Each object records the database it came from. Later calls that read obj.CurrentDB,
          ' such as Carrega, then go to that same database.
          oTemp.CurrentDB = UseDB
          CarregaDR(dr, oTemp)
          alTemp.Add(oTemp)
        End While
        dr.Close()
        dr = Nothing
      End Using
    Catch Exc As Exception
      FechaDataReader(dr)
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabQUESTOESSingular")), Exc)
    End Try

    If (Trans Is Nothing) Then
      ReleaseDBConnection(cn)
    End If

    If (oExc IsNot Nothing) Then
      Throw oExc
    End If

    Return CType(alTemp.ToArray(GetType(BOQuestao)), BOQuestao())
  End Function

  ''' <summary>
  ''' Returns the same columns and filter as CarregaArray, as an untyped DataTable. The table holds
  ''' the raw column values, NULLs included, and TSTAMP is already cast to INT. No reader is used,
  ''' so the error path has none to close.
  ''' </summary>
  Public Shared Function CarregaDT(ByVal Filtro As FiltroQuestao, _
                            Optional ByVal nMaxReg As Integer = 0, _
                            Optional ByVal Trans As Object = Nothing, _
                            Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
    Dim cn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim dtRet As New DataTable
    Dim Filtrado As Boolean = False

    If (Trans Is Nothing) Then
      Try
        cn = GetDBConnection(UseDB)
      Catch Exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOESSingular")), Exc)
      End Try
    Else
      cn = Trans.Connection
    End If

    Try
      Using cmd As New SqlCommand()
        'Prepara SQL
        sql = New StringBuilder
        sql.Append(SqlSelect())
        If (nMaxReg > 0) Then
          sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If
        MontaFiltros(Filtro, sql, cmd, Filtrado)

        cmd.CommandText = sql.ToString
        cmd.Connection = cn
        If (Trans IsNot Nothing) Then
          cmd.Transaction = CType(Trans, SqlTransaction)
        End If

        Dim oDA As New SqlDataAdapter(cmd)
        ' Fill appends rows to dtRet. If it fails partway through, the exception is still thrown
        ' and the partly filled table is not returned.
        oDA.Fill(dtRet)
        oDA.Dispose()
      End Using
    Catch Exc As Exception
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOESSingular")), Exc)
    End Try

    If (Trans Is Nothing) Then
      ReleaseDBConnection(cn)
    End If

    If (oExc IsNot Nothing) Then
      Throw oExc
    End If

    Return dtRet
  End Function

  ''' <summary>
  ''' Appends one predicate per filter field that is set, and one matching parameter. Fields that
  ''' are Nothing or empty add nothing, and a Nothing Filtro adds nothing at all. bWhere is ByRef:
  ''' it comes in as whether a WHERE already exists and goes out updated for the caller.
  ''' </summary>
  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroQuestao, _
                                    ByRef sb As System.Text.StringBuilder, _
                                    ByRef oCmd As SqlCommand, _
                                    ByRef bWhere As Boolean)

    If Filtro IsNot Nothing Then
      If (Filtro.Ativo.HasValue) Then
        ' This WHERE-or-AND step repeats for every field. Example: only Ativo = True and
        ' CodQuestaoGrupo = 5 set yields " WHERE P.ATIVO = @Ativo AND P.COD_QUESTAO_GRUPO =
        ' @CodQuestaoGrupo ".
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.ATIVO = @Ativo ")
        oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
      End If

      If (Filtro.CodQuestao.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_QUESTAO = @CodQuestao ")
        oCmd.Parameters.AddWithValue("@CodQuestao", Filtro.CodQuestao.Value)
      End If

      If (Filtro.CodQuestaoI.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_QUESTAO >= @CodQuestaoI ")
        oCmd.Parameters.AddWithValue("@CodQuestaoI", Filtro.CodQuestaoI.Value)
      End If

      If (Filtro.CodQuestaoF.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_QUESTAO <= @CodQuestaoF ")
        oCmd.Parameters.AddWithValue("@CodQuestaoF", Filtro.CodQuestaoF.Value)
      End If

      If (Filtro.CodQuestaoGrupo.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_QUESTAO_GRUPO = @CodQuestaoGrupo ")
        oCmd.Parameters.AddWithValue("@CodQuestaoGrupo", Filtro.CodQuestaoGrupo.Value)
      End If

      If (Filtro.CodQuestaoGrupoI.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_QUESTAO_GRUPO >= @CodQuestaoGrupoI ")
        oCmd.Parameters.AddWithValue("@CodQuestaoGrupoI", Filtro.CodQuestaoGrupoI.Value)
      End If

      If (Filtro.CodQuestaoGrupoF.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.COD_QUESTAO_GRUPO <= @CodQuestaoGrupoF ")
        oCmd.Parameters.AddWithValue("@CodQuestaoGrupoF", Filtro.CodQuestaoGrupoF.Value)
      End If

      If (Filtro.ExibirLabel.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.EXIBIR_LABEL = @ExibirLabel ")
        oCmd.Parameters.AddWithValue("@ExibirLabel", Filtro.ExibirLabel.Value)
      End If

      If (Filtro.ImprimeBoletim.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.IMPRIME_BOLETIM = @ImprimeBoletim ")
        oCmd.Parameters.AddWithValue("@ImprimeBoletim", Filtro.ImprimeBoletim.Value)
      End If

      If (Filtro.MaiorValor.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.MAIOR_VALOR = @MaiorValor ")
        oCmd.Parameters.AddWithValue("@MaiorValor", Filtro.MaiorValor.Value)
      End If

      If (Filtro.MaiorValorI.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.MAIOR_VALOR >= @MaiorValorI ")
        oCmd.Parameters.AddWithValue("@MaiorValorI", Filtro.MaiorValorI.Value)
      End If

      If (Filtro.MaiorValorF.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.MAIOR_VALOR <= @MaiorValorF ")
        oCmd.Parameters.AddWithValue("@MaiorValorF", Filtro.MaiorValorF.Value)
      End If

      If (Filtro.MenorValor.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.MENOR_VALOR = @MenorValor ")
        oCmd.Parameters.AddWithValue("@MenorValor", Filtro.MenorValor.Value)
      End If

      If (Filtro.MenorValorI.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.MENOR_VALOR >= @MenorValorI ")
        oCmd.Parameters.AddWithValue("@MenorValorI", Filtro.MenorValorI.Value)
      End If

      If (Filtro.MenorValorF.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.MENOR_VALOR <= @MenorValorF ")
        oCmd.Parameters.AddWithValue("@MenorValorF", Filtro.MenorValorF.Value)
      End If

      ' In Visual Basic, a Nothing string compares equal to String.Empty, so a Nothing Nome is
      ' skipped like an empty one.
      If (Filtro.Nome <> String.Empty) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        ' The value is passed to LIKE as given, so the caller must add any % or _ wildcards.
        ' "Peso" alone matches only the exact name.
        sb.Append("	P.NOME LIKE @Nome ")
        oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
      End If

      If (Filtro.Obrigatorio.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.OBRIGATORIO = @Obrigatorio ")
        oCmd.Parameters.AddWithValue("@Obrigatorio", Filtro.Obrigatorio.Value)
      End If

      If (Filtro.Ordem.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.ORDEM = @Ordem ")
        oCmd.Parameters.AddWithValue("@Ordem", Filtro.Ordem.Value)
      End If

      If (Filtro.OrdemI.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.ORDEM >= @OrdemI ")
        oCmd.Parameters.AddWithValue("@OrdemI", Filtro.OrdemI.Value)
      End If

      If (Filtro.OrdemF.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.ORDEM <= @OrdemF ")
        oCmd.Parameters.AddWithValue("@OrdemF", Filtro.OrdemF.Value)
      End If

      If (Filtro.Tipo.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.TIPO = @Tipo ")
        oCmd.Parameters.AddWithValue("@Tipo", Filtro.Tipo.Value)
      End If

      If (Filtro.TipoI.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.TIPO >= @TipoI ")
        oCmd.Parameters.AddWithValue("@TipoI", Filtro.TipoI.Value)
      End If

      If (Filtro.TipoF.HasValue) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.TIPO <= @TipoF ")
        oCmd.Parameters.AddWithValue("@TipoF", Filtro.TipoF.Value)
      End If

      ' ValoresAceitos follows the same LIKE rule as Nome: any wildcards must already be in the
      ' value.
      If (Filtro.ValoresAceitos <> String.Empty) Then
        If (Not bWhere) Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	P.VALORES_ACEITOS LIKE @ValoresAceitos ")
        oCmd.Parameters.AddWithValue("@ValoresAceitos", Filtro.ValoresAceitos)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Column list shared by Carrega, CarregaAK1, CarregaArray and CarregaDT. CarregaDR reads each
  ''' column by name, so each column CarregaDR reads must stay in this list. The text must start
  ''' with exactly one "SELECT" for the TOP replacement.
  ''' </summary>
  Protected Shared Function SqlSelect() As String
    Dim sql As New StringBuilder
    sql.Append("SELECT	ATIVO ")
    sql.Append("	,COD_QUESTAO ")
    sql.Append("	,COD_QUESTAO_GRUPO ")
    sql.Append("	,EXIBIR_LABEL ")
    sql.Append("	,IMPRIME_BOLETIM ")
    sql.Append("	,MAIOR_VALOR ")
    sql.Append("	,MENOR_VALOR ")
    sql.Append("	,NAO_OBRIGATORIO ")
    sql.Append("	,NAO_TITULO ")
    sql.Append("	,NOME ")
    sql.Append("	,OBRIGATORIO ")
    sql.Append("	,ORDEM ")
    sql.Append("	,SIM_OBRIGATORIO ")
    sql.Append("	,SIM_TITULO ")
    sql.Append("	,TIPO ")
    ' The row version is read as INT so it fits _Tstamp. Salva compares it in that form for its
    ' concurrency check, so this column must stay in the list and keep this alias.
    sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
    sql.Append("	,VALORES_ACEITOS ")
    ' QUESTOES is aliased P so that MontaFiltros predicates can be appended after it.
    sql.Append("FROM	QUESTOES P ")
    Return sql.ToString
  End Function

  ''' <summary>
  ''' Copies the current reader row into obj's fields. A NULL nullable column becomes Nothing, and a
  ''' NULL text column becomes String.Empty. ParametrosSqlCommand turns empty strings back into
  ''' NULL, so a NULL text column survives a load and save unchanged.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOQuestao)
    If oDR("ATIVO") IsNot DBNull.Value Then
      ' CType to a nullable type requires the database type to match exactly. For example, ATIVO
      ' must arrive as a bit and MAIOR_VALOR as a decimal; otherwise the cast throws and the
      ' caller wraps the error.
      obj._Ativo = CType(oDR("ATIVO"), Boolean?)
    Else
      obj._Ativo = Nothing
    End If
    If oDR("COD_QUESTAO") IsNot DBNull.Value Then
      obj._CodQuestao = CType(oDR("COD_QUESTAO"), Integer?)
    Else
      obj._CodQuestao = Nothing
    End If
    If oDR("COD_QUESTAO_GRUPO") IsNot DBNull.Value Then
      obj._CodQuestaoGrupo = CType(oDR("COD_QUESTAO_GRUPO"), Integer?)
    Else
      obj._CodQuestaoGrupo = Nothing
    End If
    If oDR("EXIBIR_LABEL") IsNot DBNull.Value Then
      obj._ExibirLabel = CType(oDR("EXIBIR_LABEL"), Boolean?)
    Else
      obj._ExibirLabel = Nothing
    End If
    If oDR("IMPRIME_BOLETIM") IsNot DBNull.Value Then
      obj._ImprimeBoletim = CType(oDR("IMPRIME_BOLETIM"), Boolean?)
    Else
      obj._ImprimeBoletim = Nothing
    End If
    If oDR("MAIOR_VALOR") IsNot DBNull.Value Then
      obj._MaiorValor = CType(oDR("MAIOR_VALOR"), Decimal?)
    Else
      obj._MaiorValor = Nothing
    End If
    If oDR("MENOR_VALOR") IsNot DBNull.Value Then
      obj._MenorValor = CType(oDR("MENOR_VALOR"), Decimal?)
    Else
      obj._MenorValor = Nothing
    End If
    If oDR("NAO_OBRIGATORIO") IsNot DBNull.Value Then
      obj._NaoObrigatorio = CType(oDR("NAO_OBRIGATORIO"), Boolean?)
    Else
      obj._NaoObrigatorio = Nothing
    End If
    If oDR("NAO_TITULO") IsNot DBNull.Value Then
      obj._NaoTitulo = CType(oDR("NAO_TITULO"), String)
    Else
      obj._NaoTitulo = String.Empty
    End If
    If oDR("NOME") IsNot DBNull.Value Then
      obj._Nome = CType(oDR("NOME"), String)
    Else
      obj._Nome = String.Empty
    End If
    If oDR("OBRIGATORIO") IsNot DBNull.Value Then
      obj._Obrigatorio = CType(oDR("OBRIGATORIO"), Boolean?)
    Else
      obj._Obrigatorio = Nothing
    End If
    If oDR("ORDEM") IsNot DBNull.Value Then
      obj._Ordem = CType(oDR("ORDEM"), Integer?)
    Else
      obj._Ordem = Nothing
    End If
    If oDR("SIM_OBRIGATORIO") IsNot DBNull.Value Then
      obj._SimObrigatorio = CType(oDR("SIM_OBRIGATORIO"), Boolean?)
    Else
      obj._SimObrigatorio = Nothing
    End If
    If oDR("SIM_TITULO") IsNot DBNull.Value Then
      obj._SimTitulo = CType(oDR("SIM_TITULO"), String)
    Else
      obj._SimTitulo = String.Empty
    End If
    If oDR("TIPO") IsNot DBNull.Value Then
      obj._Tipo = CType(oDR("TIPO"), Integer?)
    Else
      obj._Tipo = Nothing
    End If
    ' TSTAMP arrives as INT because of the cast in SqlSelect. The reference Salva compares against
    ' is stored here.
    If oDR("TSTAMP") IsNot DBNull.Value Then
      obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
    Else
      obj._Tstamp = Nothing
    End If
    If oDR("VALORES_ACEITOS") IsNot DBNull.Value Then
      obj._ValoresAceitos = CType(oDR("VALORES_ACEITOS"), String)
    Else
      obj._ValoresAceitos = String.Empty
    End If
  End Sub
#End Region

#Region " Salva "

  ''' <summary>
  ''' Inserts when obj._CodQuestao has no value, otherwise updates. The same row is then written to
  ''' the QUESTOES copy. On an insert this method also sets obj._CodQuestao, and on either path it
  ''' refreshes obj._Tstamp, but only when the connection's database name does not contain "DW". Any
  ''' failure is thrown as ApplicationException.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOQuestao, ByVal Optional Trans As Object = Nothing)
    Dim cn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim bExternalTrans As Boolean
    Dim Inserindo As Boolean

    If (Trans Is Nothing) Then
      ' bExternalTrans is True when the caller supplied Trans. In that case this method never begins,
      ' commits or rolls back a transaction, and never releases the connection; the caller owns
      ' all of that and must roll back after an exception.
      bExternalTrans = False
      Try
        cn = GetDBConnection(eDatabases.Producao)
      Catch Exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOESSingular")), Exc)
      End Try
    Else
      bExternalTrans = True
      cn = Trans.Connection
    End If

    Try
      If (Not bExternalTrans) Then
        ' Both the main write and the copy run in this one transaction, so a failure in either can
        ' undo both.
        Trans = cn.BeginTransaction
      End If

      Using cmd As New SqlCommand()
        'Prepara SQL
        cmd.Connection = cn
        cmd.Transaction = CType(Trans, SqlTransaction)

        ' XACT_ABORT ON makes a runtime error in any statement roll back the whole transaction. It
        ' is set only when the copy goes through the linked server and the connection is not
        ' itself a DW database.
        If UtilizarLinkServer AndAlso Not cn.Database.ToUpper.Contains("DW") Then
          cmd.CommandText = "SET XACT_ABORT ON"
          cmd.ExecuteNonQuery()
        End If


        sql = New StringBuilder
        With cmd
          ' The key decides the statement. A missing code means a new row, so COD_QUESTAO is left
          ' out of the INSERT and the database generates it.
          If (Not obj._CodQuestao.HasValue) Then
            Inserindo = True
            sql.Append("INSERT INTO QUESTOES( ")
            sql.Append("	ATIVO ")
            sql.Append("	,COD_QUESTAO_GRUPO ")
            sql.Append("	,EXIBIR_LABEL ")
            sql.Append("	,IMPRIME_BOLETIM ")
            sql.Append("	,MAIOR_VALOR ")
            sql.Append("	,MENOR_VALOR ")
            sql.Append("	,NAO_OBRIGATORIO ")
            sql.Append("	,NAO_TITULO ")
            sql.Append("	,NOME ")
            sql.Append("	,OBRIGATORIO ")
            sql.Append("	,ORDEM ")
            sql.Append("	,SIM_OBRIGATORIO ")
            sql.Append("	,SIM_TITULO ")
            sql.Append("	,TIPO ")
            sql.Append("	,VALORES_ACEITOS ")
            sql.Append(") VALUES ( ")
            sql.Append("	@ATIVO ")
            sql.Append("	,@COD_QUESTAO_GRUPO ")
            sql.Append("	,@EXIBIR_LABEL ")
            sql.Append("	,@IMPRIME_BOLETIM ")
            sql.Append("	,@MAIOR_VALOR ")
            sql.Append("	,@MENOR_VALOR ")
            sql.Append("	,@NAO_OBRIGATORIO ")
            sql.Append("	,@NAO_TITULO ")
            sql.Append("	,@NOME ")
            sql.Append("	,@OBRIGATORIO ")
            sql.Append("	,@ORDEM ")
            sql.Append("	,@SIM_OBRIGATORIO ")
            sql.Append("	,@SIM_TITULO ")
            sql.Append("	,@TIPO ")
            sql.Append("	,@VALORES_ACEITOS ")
            sql.Append(") ")

          Else
            sql.Append("UPDATE QUESTOES SET ")
            sql.Append("	ATIVO = @ATIVO ")
            sql.Append("	,COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
            sql.Append("	,EXIBIR_LABEL = @EXIBIR_LABEL ")
            sql.Append("	,IMPRIME_BOLETIM = @IMPRIME_BOLETIM ")
            sql.Append("	,MAIOR_VALOR = @MAIOR_VALOR ")
            sql.Append("	,MENOR_VALOR = @MENOR_VALOR ")
            sql.Append("	,NAO_OBRIGATORIO = @NAO_OBRIGATORIO ")
            sql.Append("	,NAO_TITULO = @NAO_TITULO ")
            sql.Append("	,NOME = @NOME ")
            sql.Append("	,OBRIGATORIO = @OBRIGATORIO ")
            sql.Append("	,ORDEM = @ORDEM ")
            sql.Append("	,SIM_OBRIGATORIO = @SIM_OBRIGATORIO ")
            sql.Append("	,SIM_TITULO = @SIM_TITULO ")
            sql.Append("	,TIPO = @TIPO ")
            sql.Append("	,VALORES_ACEITOS = @VALORES_ACEITOS ")
            sql.Append("WHERE	COD_QUESTAO = @COD_QUESTAO ")
            ' Optimistic concurrency check. The update matches only if the row still carries the
            ' TSTAMP read at load time. Example: this instance loaded TSTAMP 1200 and another
            ' session saved meanwhile. The row now holds a different value, so zero rows are
            ' affected.
            sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")

            ' AddWithValue is passed the nullable _Tstamp itself and not .Value, so this line does
            ' not fail when the object was never loaded.
            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

          End If

          ' Added after @TSTAMP. For an insert, @COD_QUESTAO is not added because the key has no
          ' value, and the INSERT text does not use it.
          ParametrosSqlCommand(cmd, obj)
          .CommandText = sql.ToString
          ' Zero affected rows means the row was deleted or changed since it was loaded. The error
          ' is stored rather than thrown so that Finally still releases the connection. The Throw
          ' after End Try then raises it.
          If (.ExecuteNonQuery() = 0) Then
            oExc = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabQUESTOESSingular")))

            If Not bExternalTrans Then
              Trans.Rollback()
              Trans.Dispose()
              Trans = Nothing
            End If

            ' Exit Try skips the copy and the commit. Finally still runs, and the stored oExc is
            ' thrown after End Try.
            Exit Try

          End If

        End With

        ' The copy, the key retrieval and the TSTAMP refresh all run only outside a DW database.
        ' Inside one, an insert leaves obj._CodQuestao empty.
        If Not cn.Database.ToUpper.Contains("DW") Then

          Dim sTabelaDW As String

          ' With the linked server, the copy is reached by a four-part name. Otherwise it uses
          ' database.dbo.QUESTOES on the same server.
          If UtilizarLinkServer Then
            sTabelaDW = String.Format("SAPH_Historico.{0}.dbo.QUESTOES", UserDW)
          Else
            sTabelaDW = String.Format("{0}.dbo.QUESTOES", UserDW)
          End If

          sql = New StringBuilder
          If Inserindo Then

            ' The parameters are cleared so that ParametrosSqlCommand can re-add them all. Adding
            ' a name that already exists would produce a duplicate parameter.
            cmd.Parameters.Clear()

            ' @@IDENTITY returns the last identity value produced in this session, which is the
            ' code just inserted. It is stored on obj so that the copy gets the same COD_QUESTAO.
            cmd.CommandText = "SELECT @@IDENTITY"
            obj._CodQuestao = CType(cmd.ExecuteScalar(), Integer)

            ' Unlike the main INSERT, the copy lists COD_QUESTAO explicitly, so the two tables
            ' share keys. @COD_QUESTAO is present because _CodQuestao now has a value.
            sql.Append(String.Format("INSERT INTO {0}(ATIVO, COD_QUESTAO, COD_QUESTAO_GRUPO, EXIBIR_LABEL, IMPRIME_BOLETIM, MAIOR_VALOR, MENOR_VALOR, NAO_OBRIGATORIO, NAO_TITULO, NOME, OBRIGATORIO, ORDEM, SIM_OBRIGATORIO, SIM_TITULO, TIPO, VALORES_ACEITOS ", sTabelaDW))
            sql.Append(") VALUES ( ")
            sql.Append("	@ATIVO ")
            sql.Append("	,@COD_QUESTAO ")
            sql.Append("	,@COD_QUESTAO_GRUPO ")
            sql.Append("	,@EXIBIR_LABEL ")
            sql.Append("	,@IMPRIME_BOLETIM ")
            sql.Append("	,@MAIOR_VALOR ")
            sql.Append("	,@MENOR_VALOR ")
            sql.Append("	,@NAO_OBRIGATORIO ")
            sql.Append("	,@NAO_TITULO ")
            sql.Append("	,@NOME ")
            sql.Append("	,@OBRIGATORIO ")
            sql.Append("	,@ORDEM ")
            sql.Append("	,@SIM_OBRIGATORIO ")
            sql.Append("	,@SIM_TITULO ")
            sql.Append("	,@TIPO ")
            sql.Append("	,@VALORES_ACEITOS ")
            sql.Append(") ")

          Else
            cmd.Parameters.Clear()

            ' The copy is updated by key only, without a TSTAMP check; the main table's check has
            ' already passed within this transaction.
            sql.Append(String.Format("UPDATE {0} SET ", sTabelaDW))
            sql.Append("	ATIVO = @ATIVO ")
            sql.Append("	,COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
            sql.Append("	,EXIBIR_LABEL = @EXIBIR_LABEL ")
            sql.Append("	,IMPRIME_BOLETIM = @IMPRIME_BOLETIM ")
            sql.Append("	,MAIOR_VALOR = @MAIOR_VALOR ")
            sql.Append("	,MENOR_VALOR = @MENOR_VALOR ")
            sql.Append("	,NAO_OBRIGATORIO = @NAO_OBRIGATORIO ")
            sql.Append("	,NAO_TITULO = @NAO_TITULO ")
            sql.Append("	,NOME = @NOME ")
            sql.Append("	,OBRIGATORIO = @OBRIGATORIO ")
            sql.Append("	,ORDEM = @ORDEM ")
            sql.Append("	,SIM_OBRIGATORIO = @SIM_OBRIGATORIO ")
            sql.Append("	,SIM_TITULO = @SIM_TITULO ")
            sql.Append("	,TIPO = @TIPO ")
            sql.Append("	,VALORES_ACEITOS = @VALORES_ACEITOS ")
            sql.Append("WHERE	COD_QUESTAO = @COD_QUESTAO ")

          End If

          ParametrosSqlCommand(cmd, obj)

          cmd.CommandText = sql.ToString

          ' Zero rows here means the copy has no row with this code. When the transaction is owned
          ' here, it is rolled back, so the main write is undone too.
          If (cmd.ExecuteNonQuery() = 0) Then
            oExc = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabQUESTOESSingular")))

            If Not bExternalTrans Then
              Trans.Rollback()
              Trans.Dispose()
              Trans = Nothing
            End If

            Exit Try
          End If

          ' The stored TSTAMP is read back, so a later Salva on this instance sends the current
          ' value.
          cmd.Parameters.Clear()
          cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM QUESTOES WHERE COD_QUESTAO = @COD_QUESTAO"
          cmd.Parameters.AddWithValue("@COD_QUESTAO", obj._CodQuestao.Value)
          obj._Tstamp = CInt(cmd.ExecuteScalar)

        End If

      End Using

      If (Not bExternalTrans) Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch SqlExc As SqlException
      ' Violating a duplicate-key constraint gives a message naming COD_QUESTAO_GRUPO and NOME,
      ' the pair CarregaAK1 looks up. Any other SQL error gives the generic save message.
      If SqlExc.Number = SQL_CHAVE_DUPLICADA Or SqlExc.Number = SQL_CHAVE_INDICE_DUPLICADA Then 'erro de chave duplicada, agora pode ocorrer dfora da base do modelo quando existir uma restrição UNIQUE.
        oExc = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabQUESTOESSingular"), String.Format("{0} {1}, {2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmQuestoesColCOD_QUESTAO_GRUPO"), ML.Valor("frmQuestoesColNOME"))), SqlExc)
      Else
        oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabQUESTOESSingular")), SqlExc)
      End If

      If (Not bExternalTrans) AndAlso Trans IsNot Nothing Then
        ' A SqlTransaction's Connection becomes Nothing once the transaction can no longer be
        ' used, for example after the server has rolled it back. Calling Rollback then would throw
        ' and hide the original error.
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If

      ' Throwing from a Catch still runs Finally, so the connection is released and the key reset
      ' happens first.
      Throw oExc
    Catch Exc As Exception
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabQUESTOESSingular")), Exc)
      If (Not bExternalTrans) AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw oExc
    Finally
      ' A failed insert may already have set the key. Example: @@IDENTITY gave 57, then the copy
      ' failed and everything was rolled back. Clearing _CodQuestao makes the next Salva insert
      ' again instead of updating a row 57 that does not exist.
      If Inserindo AndAlso oExc IsNot Nothing Then obj._CodQuestao = Nothing
      If (Not bExternalTrans) Then
        ReleaseDBConnection(cn)
      End If
    End Try

    ' Reached only through the Exit Try paths, because both Catch blocks throw on their own.
    If (oExc IsNot Nothing) Then
      Throw oExc
    End If
  End Sub

#End Region

#Region " Remove "

  ''' <summary>
  ''' Deletes the row with obj._CodQuestao from QUESTOES and then from the copy, in one transaction.
  ''' _CodQuestao must have a value. The affected row counts are not checked, so a code that matches
  ''' no row completes without error. obj itself is not changed.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOQuestao, Optional ByVal Trans As Object = Nothing)
    Dim cn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim bExternalTrans As Boolean

    If (Trans Is Nothing) Then
      bExternalTrans = False
      Try
        cn = GetDBConnection(eDatabases.Producao)
      Catch Exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOESSingular")), Exc)
      End Try
    Else
      bExternalTrans = True
      cn = Trans.Connection
    End If

    Try
      If (Not bExternalTrans) Then
        Trans = cn.BeginTransaction()
      End If
      Using cmd As New SqlCommand()
        cmd.Connection = cn
        cmd.Transaction = CType(Trans, SqlTransaction)

        With cmd

          ' Unlike Salva, this step and the copy delete below do not check whether the connection
          ' is a DW database.
          If UtilizarLinkServer Then
            cmd.CommandText = "SET XACT_ABORT ON"
            cmd.ExecuteNonQuery()
          End If

          sql = New StringBuilder
          sql.Append("DELETE FROM QUESTOES ")
          sql.Append("WHERE	COD_QUESTAO = @COD_QUESTAO ")
          ' Deleting from the main table first means a foreign-key error there stops the method
          ' before the copy is touched.
          .Parameters.AddWithValue("@COD_QUESTAO", obj._CodQuestao.Value)

          .CommandText = sql.ToString

          .ExecuteNonQuery()

          sql = New StringBuilder

          ' The integer key is formatted into the statement text; it is not passed as a parameter.
          ' The table name is chosen the same way as in Salva.
          If UtilizarLinkServer Then
            sql.Append(String.Format("DELETE FROM {1} WHERE COD_QUESTAO = {0} ", obj._CodQuestao.Value, String.Format("SAPH_Historico.{0}.dbo.QUESTOES", UserDW)))
          Else
            sql.Append(String.Format("DELETE FROM {1} WHERE COD_QUESTAO = {0} ", obj._CodQuestao.Value, String.Format("{0}.dbo.QUESTOES", UserDW)))
          End If

          .CommandText = sql.ToString

          .ExecuteNonQuery()
        End With
      End Using

      If (Not bExternalTrans) Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch SqlExc As SqlException
      ' A foreign-key conflict gives the "has dependents" message, and anything else the generic
      ' removal message. Here the error is stored instead of thrown, and it is raised after the
      ' connection is released.
      If SqlExc.Number = SQL_POSSUI_DEPENDENCIAS Then 'erro de violação de chave referente foreign key
        oExc = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabQUESTOESSingular")), SqlExc)
      Else
        oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOESSingular")), SqlExc)
      End If
      If (Not bExternalTrans) AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch Exc As Exception
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabQUESTOESSingular")), Exc)
      If (Not bExternalTrans) AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    End Try

    ' The connection is released only when this method opened it. A caller-supplied transaction
    ' keeps its connection open.
    If (Not bExternalTrans) Then
      ReleaseDBConnection(cn)
    End If

    If (oExc IsNot Nothing) Then
      Throw oExc
    End If
  End Sub
#End Region

#Region " ParametrosSqlCommand "

  ''' <summary>
  ''' Adds one parameter per column, shared by the main and copy statements in Salva. Nothing values
  ''' and empty strings become DBNull. Because every column is always written, a field left Nothing
  ''' on obj clears that column in the database.
  ''' </summary>
  Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOQuestao)
    With oCmd
      ' @COD_QUESTAO is added only when the key exists. The update and copy statements need it;
      ' the main insert must not supply it.
      If (obj._CodQuestao.HasValue) Then
        .Parameters.AddWithValue("@COD_QUESTAO", obj._CodQuestao.Value)

      End If
      If (obj._Ativo.HasValue) Then
        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)

      Else
        ' A NULL is added with an explicit SqlDbType, so the parameter still carries a type when
        ' its value is DBNull.
        .Parameters.Add("@ATIVO", SqlDbType.Bit)
        .Parameters("@ATIVO").Value = DBNull.Value
      End If
      If (obj._CodQuestaoGrupo.HasValue) Then
        .Parameters.AddWithValue("@COD_QUESTAO_GRUPO", obj._CodQuestaoGrupo.Value)

      Else
        .Parameters.Add("@COD_QUESTAO_GRUPO", SqlDbType.Int)
        .Parameters("@COD_QUESTAO_GRUPO").Value = DBNull.Value
      End If
      If (obj._ExibirLabel.HasValue) Then
        .Parameters.AddWithValue("@EXIBIR_LABEL", obj._ExibirLabel.Value)

      Else
        .Parameters.Add("@EXIBIR_LABEL", SqlDbType.Bit)
        .Parameters("@EXIBIR_LABEL").Value = DBNull.Value
      End If
      If (obj._ImprimeBoletim.HasValue) Then
        .Parameters.AddWithValue("@IMPRIME_BOLETIM", obj._ImprimeBoletim.Value)

      Else
        .Parameters.Add("@IMPRIME_BOLETIM", SqlDbType.Bit)
        .Parameters("@IMPRIME_BOLETIM").Value = DBNull.Value
      End If
      If (obj._MaiorValor.HasValue) Then
        .Parameters.AddWithValue("@MAIOR_VALOR", obj._MaiorValor.Value)

      Else
        .Parameters.Add("@MAIOR_VALOR", SqlDbType.Decimal)
        .Parameters("@MAIOR_VALOR").Value = DBNull.Value
      End If
      If (obj._MenorValor.HasValue) Then
        .Parameters.AddWithValue("@MENOR_VALOR", obj._MenorValor.Value)

      Else
        .Parameters.Add("@MENOR_VALOR", SqlDbType.Decimal)
        .Parameters("@MENOR_VALOR").Value = DBNull.Value
      End If
      If (obj._NaoObrigatorio.HasValue) Then
        .Parameters.AddWithValue("@NAO_OBRIGATORIO", obj._NaoObrigatorio.Value)

      Else
        .Parameters.Add("@NAO_OBRIGATORIO", SqlDbType.Bit)
        .Parameters("@NAO_OBRIGATORIO").Value = DBNull.Value
      End If
      ' A Nothing or empty string is written as NULL. CarregaDR reads NULL back as String.Empty.
      If (obj._NaoTitulo <> String.Empty) Then
        .Parameters.AddWithValue("@NAO_TITULO", obj._NaoTitulo)

      Else
        .Parameters.Add("@NAO_TITULO", SqlDbType.VarChar)
        .Parameters("@NAO_TITULO").Value = DBNull.Value
      End If
      If (obj._Nome <> String.Empty) Then
        .Parameters.AddWithValue("@NOME", obj._Nome)

      Else
        .Parameters.Add("@NOME", SqlDbType.VarChar)
        .Parameters("@NOME").Value = DBNull.Value
      End If
      If (obj._Obrigatorio.HasValue) Then
        .Parameters.AddWithValue("@OBRIGATORIO", obj._Obrigatorio.Value)

      Else
        .Parameters.Add("@OBRIGATORIO", SqlDbType.Bit)
        .Parameters("@OBRIGATORIO").Value = DBNull.Value
      End If
      If (obj._Ordem.HasValue) Then
        .Parameters.AddWithValue("@ORDEM", obj._Ordem.Value)

      Else
        .Parameters.Add("@ORDEM", SqlDbType.Int)
        .Parameters("@ORDEM").Value = DBNull.Value
      End If
      If (obj._SimObrigatorio.HasValue) Then
        .Parameters.AddWithValue("@SIM_OBRIGATORIO", obj._SimObrigatorio.Value)

      Else
        .Parameters.Add("@SIM_OBRIGATORIO", SqlDbType.Bit)
        .Parameters("@SIM_OBRIGATORIO").Value = DBNull.Value
      End If
      If (obj._SimTitulo <> String.Empty) Then
        .Parameters.AddWithValue("@SIM_TITULO", obj._SimTitulo)

      Else
        .Parameters.Add("@SIM_TITULO", SqlDbType.VarChar)
        .Parameters("@SIM_TITULO").Value = DBNull.Value
      End If
      If (obj._Tipo.HasValue) Then
        .Parameters.AddWithValue("@TIPO", obj._Tipo.Value)

      Else
        .Parameters.Add("@TIPO", SqlDbType.Int)
        .Parameters("@TIPO").Value = DBNull.Value
      End If
      If (obj._ValoresAceitos <> String.Empty) Then
        .Parameters.AddWithValue("@VALORES_ACEITOS", obj._ValoresAceitos)

      Else
        .Parameters.Add("@VALORES_ACEITOS", SqlDbType.VarChar)
        .Parameters("@VALORES_ACEITOS").Value = DBNull.Value
      End If
    End With
  End Sub
#End Region

  ''' <summary>
  ''' Returns True when another question in the same group already uses the given ORDEM.
  ''' Filtro.CodQuestaoGrupo and Filtro.Ordem must have values. Filtro.CodQuestao, when set, names
  ''' the question being edited, so that its own row does not count.
  ''' </summary>
  Public Shared Function CheckOrdem(ByVal Filtro As FiltroQuestao, _
                                Optional ByVal Trans As Object = Nothing) As Boolean
    Dim cn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim oExc As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim OK As Boolean = False

    If (Trans Is Nothing) Then
      Try
        cn = GetDBConnection(eDatabases.Producao)
      Catch Exc As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabQUESTOESSingular")), Exc)
      End Try
    Else
      cn = Trans.Connection
    End If

    Try
      'Prepara SQL
      sql = New StringBuilder
      sql.Append("SELECT COD_QUESTAO ")
      sql.Append("FROM QUESTOES ")
      sql.Append("WHERE COD_QUESTAO_GRUPO = @COD_QUESTAO_GRUPO ")
      sql.Append(" AND ORDEM = @ORDEM ")

      Using cmd As New SqlCommand(sql.ToString, cn)
        cmd.Parameters.AddWithValue("@COD_QUESTAO_GRUPO", Filtro.CodQuestaoGrupo.Value)
        cmd.Parameters.AddWithValue("@ORDEM", Filtro.Ordem.Value)
        If (Trans IsNot Nothing) Then
          cmd.Transaction = CType(Trans, SqlTransaction)
        End If
        dr = cmd.ExecuteReader()
        ' Only the first row read is compared. Example: group 3, order 2, and the row found has
        ' COD_QUESTAO 15. With no CodQuestao the result is True. With CodQuestao 20 it is True.
        ' With CodQuestao 15 it is False.
        If (dr.Read()) Then
          OK = True
          If Filtro.CodQuestao.HasValue Then
            Dim CodQuestaoRead As Integer = Integer.Parse(dr("COD_QUESTAO").ToString)
            OK = CodQuestaoRead <> Filtro.CodQuestao.Value
          End If

        End If
        dr.Close()
      End Using
    Catch Exc As Exception
      FechaDataReader(dr)
      oExc = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabQUESTOESSingular")), Exc)
    End Try

    If (Trans Is Nothing) Then
      ReleaseDBConnection(cn)
    End If

    If (oExc IsNot Nothing) Then
      Throw oExc
    End If

    ' With no matching row, OK keeps its initial False, meaning the order is free.
    Return OK
  End Function

End Class
