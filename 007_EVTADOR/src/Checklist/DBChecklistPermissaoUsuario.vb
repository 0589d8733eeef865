' Reads, lists, saves and deletes rows of the CHECKLIST_PERMISSOES_USUARIOS table for
' BOChecklistPermissaoUsuario objects, working directly on that object's underscore fields. Every
' public method follows one pattern. When Trans is Nothing it takes its own connection from
' DBControl and hands it back with ReleaseDBConnection. Otherwise it runs on Trans.Connection
' inside the caller's transaction and leaves both open. Query text is built from SqlSelect plus
' the WHERE clauses that MontaFiltros adds, and CarregaDR copies each row into an object. A
' failure is wrapped in an ApplicationException whose message is built from TeldeRex.ML.Valor
' texts, and it is thrown only after an owned connection has been released.
Imports System.Text
Imports System.Data.SqlClient

Namespace Checklist
  ''' <summary>
  ''' Every member is Shared and the class keeps no state, so each call works only on the connection
  ''' or transaction it opens or is given.
  ''' </summary>
  Public Class DBChecklistPermissaoUsuario

#Region " Carregamento "

    ''' <summary>
    ''' Loads one record by its key into obj. Returns False and leaves obj unchanged when no row
    ''' matches. A query error is held in oEx until the connection is released, then thrown.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOChecklistPermissaoUsuario, ByVal CodChecklistPermissaoUsuario As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
      ' Connection is owned by this method only when Trans is Nothing, and only then is it
      ' released at the end.
      Dim Connection As SqlClient.SqlConnection = Nothing
      Dim sbSQL As StringBuilder
      Dim oEx As ApplicationException = Nothing
      Dim dr As SQLClient.SqlDataReader = Nothing
      Dim bExist As Boolean = False

      ' Trans is typed Object, so Trans.Connection is resolved by late binding; the caller must
      ' pass a SqlTransaction, which the DirectCast below also requires.
      If Trans Is Nothing Then
        Try
          Connection = DBControl.GetDBConnection(eDatabases.CHK)
        Catch oExcept As Exception
          Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), oExcept)
        End Try
      Else
        Connection = Trans.Connection
      End If

      Try
        sbSQL = New StringBuilder()
        ' SqlSelect ends with the FROM clause and the alias P, so the WHERE text can be appended
        ' straight after it.
        sbSQL.Append(SqlSelect())
        sbSQL.Append("WHERE  COD_CHECKLIST_PERMISSAO_USUARIO = @COD_CHECKLIST_PERMISSAO_USUARIO ")
        Using oCmd As New SqlClient.SqlCommand(sbSQL.ToString, Connection)
          oCmd.Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO_USUARIO", CodChecklistPermissaoUsuario)
          ' A command run on a connection that has an open local transaction must be given that
          ' transaction, or ADO.NET refuses to execute it.
          If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, System.Data.SqlClient.SqlTransaction)
          dr = oCmd.ExecuteReader()
          ' Only the first row is read; because the key is matched, at most one row is expected.
          If dr.Read() Then
            bExist = True
            CarregaDR(dr, obj)
          End If
          dr.Close()
        End Using
      Catch oExcept As Exception
        ' Closes the reader when the failure came after ExecuteReader, so the connection is no
        ' longer busy when it is released below.
        DBControl.FechaDataReader(dr)
        oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), oExcept)
      End Try

      If Trans Is Nothing Then
        DBControl.ReleaseDBConnection(Connection)
      End If

      If Not oEx Is Nothing Then
        Throw oEx
      End If

      Return bExist

    End Function

    ''' <summary>
    ''' Finds the record for one exact combination of user, permission, Integrante, city and region,
    ''' filling obj and reporting whether a row was found. The function declares no return type, so
    ''' the Boolean bExist is returned as Object. Connection, error and release handling are the
    ''' same as in Carrega.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOChecklistPermissaoUsuario,
                                      ByVal CodUsuario As Integer,
                                      ByVal CodChecklistPermissao As Integer,
                                      ByVal Integrante As Boolean?,
                                      ByVal CodCidade As Integer?,
                                      ByVal CodRegiao As Integer?,
                                      Optional ByVal Trans As Object = Nothing)
      Dim Connection As SqlClient.SqlConnection = Nothing
      Dim sbSQL As StringBuilder
      Dim oEx As ApplicationException = Nothing
      Dim dr As SQLClient.SqlDataReader = Nothing
      Dim bExist As Boolean = False

      If Trans Is Nothing Then
        Try
          Connection = DBControl.GetDBConnection(eDatabases.CHK)
        Catch oExcept As Exception
          Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), oExcept)
        End Try
      Else
        Connection = Trans.Connection
      End If

      Try
        Using oCmd As New SqlClient.SqlCommand
          sbSQL = New StringBuilder()
          sbSQL.Append(SqlSelect())
          sbSQL.Append("WHERE  COD_USUARIO = @CodUsuario ")
          oCmd.Parameters.AddWithValue("@CodUsuario", CodUsuario)
          sbSQL.Append("AND  COD_CHECKLIST_PERMISSAO = @CodChecklistPermissao ")
          oCmd.Parameters.AddWithValue("@CodChecklistPermissao", CodChecklistPermissao)
          ' A missing value must match a NULL column, and "= NULL" never matches in SQL, so IS
          ' NULL is written instead. For example, Integrante = Nothing with CodRegiao = 4 produces
          ' "INTEGRANTE IS NULL" and "COD_REGIAO = @CodRegiao".
          If Integrante.HasValue Then
            sbSQL.Append("AND  INTEGRANTE = @Integrante ")
            oCmd.Parameters.AddWithValue("@Integrante", Integrante)
          Else
            sbSQL.Append("AND INTEGRANTE IS NULL ")
          End If
          If CodRegiao.HasValue Then
            sbSQL.Append("AND  COD_REGIAO = @CodRegiao ")
            oCmd.Parameters.AddWithValue("@CodRegiao", CodRegiao)
          Else
            sbSQL.Append("AND COD_REGIAO IS NULL ")
          End If
          If CodCidade.HasValue Then
            sbSQL.Append("AND  COD_CIDADE = @CodCidade ")
            oCmd.Parameters.AddWithValue("@CodCidade", CodCidade)
          Else
            sbSQL.Append("AND COD_CIDADE IS NULL ")
          End If
          ' CommandText is assigned only after every optional clause and parameter has been added,
          ' because the clauses depend on which values are present.
          oCmd.CommandText = sbSQL.ToString
          oCmd.Connection = Connection
          If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, System.Data.SqlClient.SqlTransaction)
          dr = oCmd.ExecuteReader()
          ' If more than one row matches, only the first one returned fills obj.
          If dr.Read() Then
            bExist = True
            CarregaDR(dr, obj)
          End If
          dr.Close()
          dr = Nothing
        End Using
      Catch oExcept As Exception
        DBControl.FechaDataReader(dr)
        oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), oExcept)
      End Try

      If Trans Is Nothing Then
        DBControl.ReleaseDBConnection(Connection)
      End If

      If Not oEx Is Nothing Then
        Throw oEx
      End If

      Return bExist
    End Function

#End Region ' Carregamento

#Region " CarregaLista "

    ''' <summary>
    ''' Fills oList with one ListItem per matching row, where the key is the value and a composed
    ''' text is shown. Rows whose keys are the values of oExceptionList's items are left out. Both
    ''' lists are late-bound objects that must expose Items. Filters come from MontaFiltros, and
    ''' nMaxReg &gt; 0 caps the count.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object,
                                            ByVal Filtro As FiltroChecklistPermissaoUsuario,
                                            ByVal oExceptionList As Object,
                                            Optional ByVal nMaxReg As Integer = 0,
                                            Optional ByVal Trans As Object = Nothing)

      Dim Connection As SqlClient.SqlConnection = Nothing
      Dim sbSQL As StringBuilder
      Dim oEx As ApplicationException = Nothing
      Dim dr As SQLClient.SqlDataReader = Nothing
      Dim bWhere As Boolean = False

      If Trans Is Nothing Then
        Try
          Connection = DBControl.GetDBConnection(eDatabases.CHK)
        Catch oExcept As Exception
          Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), oExcept)
        End Try
      Else
        Connection = Trans.Connection
      End If

      Try
        Using oCmd As New SqlClient.SqlCommand

          sbSQL = New StringBuilder()
          sbSQL.Append("SELECT	")
          ' With nMaxReg = 50 the text becomes "SELECT TOP 50 ..."; zero or a negative value means
          ' no limit.
          If nMaxReg > 0 Then sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
          ' The display column joins user, permission, region and Integrante with " - ", and
          ' ISNULL turns missing parts into empty text. For user 5, permission 3, no region and
          ' Integrante 1, the result is "5 - 3 -  - 1". COD_CIDADE is filtered on but is not part
          ' of this text.
          sbSQL.Append("COD_CHECKLIST_PERMISSAO_USUARIO, ISNULL(CAST(COD_USUARIO AS VARCHAR(11)), '') + ' - ' + CAST(COD_CHECKLIST_PERMISSAO AS VARCHAR(11)) + ' - ' + ISNULL(CAST(COD_REGIAO AS VARCHAR(11)), '') + ' - ' + ISNULL(CAST(INTEGRANTE AS VARCHAR(1)), '') ")
          sbSQL.Append("FROM	CHECKLIST_PERMISSOES_USUARIOS AS P ")
          MontaFiltros(Filtro, sbSQL, oCmd, bWhere)

          ' The exception clause is joined with WHERE or AND according to bWhere, which
          ' MontaFiltros has already set, so it combines correctly with any filters.
          If Not oExceptionList Is Nothing Then
            If oExceptionList.Items.Count > 0 Then
              If Not bWhere Then
                sbSQL.Append(" WHERE ")
                bWhere = True
              Else
                sbSQL.Append(" AND ")
              End If

              sbSQL.Append(" COD_CHECKLIST_PERMISSAO_USUARIO NOT IN ( ")
              Dim sExList As New StringBuilder
              Dim nEx As Integer = 0
              For Each oListItem As SyleNia.ListItem In oExceptionList.Items
                If sExList.Length > 0 Then
                  sExList.Append(",")
                End If
                ' Each exception value gets its own numbered parameter; three items give "NOT IN (
                ' @Excecao0,@Excecao1,@Excecao2 )".
                sExList.Append("@Excecao" & nEx.ToString)
                oCmd.Parameters.AddWithValue("@Excecao" & nEx.ToString, oListItem.Value)
                nEx += 1
              Next
              sbSQL.Append(sExList.ToString)
              sbSQL.Append(" ) ")
            End If
          End If

          ' Column 2 is the composed text, so rows sort as strings: "10 - 3 - ..." comes before "5
          ' - 3 - ...".
          sbSQL.Append("ORDER BY 2 ")
          oCmd.CommandText = sbSQL.ToString
          oCmd.Connection = Connection
          If Not Trans Is Nothing Then oCmd.Transaction = DirectCast(Trans, System.Data.SqlClient.SqlTransaction)
          dr = oCmd.ExecuteReader
          ' The list is cleared only once the query has opened. A failure in building or running
          ' the command leaves the previous items in place.
          oList.Items.Clear()
          Do While dr.Read
            ' The text comes from column 1 and the value is column 0, the record key.
            oList.Items.Add(New SyleNia.ListItem(Convert.ToString(dr(1)), dr(0)))
          Loop
          dr.Close()
          dr = Nothing
        End Using
      Catch oExcept As Exception
        DBControl.FechaDataReader(dr)
        oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaM"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), oExcept)
      End Try

      If Trans Is Nothing Then
        DBControl.ReleaseDBConnection(Connection)
      End If

      If Not oEx Is Nothing Then
        Throw oEx
      End If

    End Sub

    ''' <summary>
    ''' Returns every row that passes the filters as a new BOChecklistPermissaoUsuario, capped at
    ''' nMaxReg when that is greater than zero. When no row matches, it returns an empty array
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistPermissaoUsuario,
                                        Optional ByVal nMaxReg As Integer = 0,
                                        Optional ByVal Trans As Object = Nothing) As BOChecklistPermissaoUsuario()
      Dim Connection As SqlClient.SqlConnection = Nothing
      Dim sbSQL As StringBuilder
      Dim oEx As ApplicationException = Nothing
      Dim dr As SQLClient.SqlDataReader = Nothing
      Dim bWhere As Boolean = False
      Dim Alist As ArrayList = New ArrayList()
      Dim oObj As BOChecklistPermissaoUsuario
      If Trans Is Nothing Then
        Try
          Connection = DBControl.GetDBConnection(eDatabases.CHK)
        Catch oExcept As Exception
          Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), oExcept)
        End Try
      Else
        Connection = Trans.Connection
      End If
      Try
        Using oCmd As New SqlClient.SqlCommand
          sbSQL = New StringBuilder()
          sbSQL.Append(SqlSelect())
          If nMaxReg > 0 Then
            ' Replace runs before MontaFiltros, so only the single SELECT in SqlSelect's text is
            ' present: "SELECT\tCOD_..." becomes "SELECT TOP 20\tCOD_...". A TipoPermissao
            ' subquery added later is not touched.
            sbSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
          End If
          MontaFiltros(Filtro, sbSQL, oCmd, bWhere)
          oCmd.CommandText = sbSQL.ToString
          oCmd.Connection = Connection
          If Not Trans Is Nothing Then
            oCmd.Transaction = DirectCast(Trans, System.Data.SqlClient.SqlTransaction)
          End If
          dr = oCmd.ExecuteReader

          ' A fresh object is created for each row, so no two array elements share state.
          Do While dr.Read
            oObj = New BOChecklistPermissaoUsuario()
            CarregaDR(dr, oObj)
            Alist.Add(oObj)
          Loop

          dr.Close()
          dr = Nothing
        End Using

      Catch oExcept As Exception
        DBControl.FechaDataReader(dr)
        oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaArray"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), oExcept)
      End Try

      If Trans Is Nothing Then
        DBControl.ReleaseDBConnection(Connection)
      End If

      If Not oEx Is Nothing Then
        Throw oEx
      End If

      ' ToArray with the element type produces a typed array, which is what makes the DirectCast
      ' to BOChecklistPermissaoUsuario() valid.
      Return DirectCast(Alist.ToArray(GetType(BOChecklistPermissaoUsuario)), BOChecklistPermissaoUsuario())

    End Function

#End Region

#Region " Rotinas de apoio "

    ''' <summary>
    ''' Adds one condition for each filter value that is set, and joins all of them with AND. bWhere
    ''' is passed ByRef so that the first condition writes WHERE and the rest write AND, and callers
    ''' can append more clauses afterwards. A Nothing Filtro, or one with no values set, adds
    ''' nothing and leaves bWhere as it was.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistPermissaoUsuario, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
      If Not Filtro Is Nothing Then
        ' Every value condition is passed as a parameter that the same call adds to oCmd, so the
        ' SQL text and the parameter collection must be built together.
        If (Filtro.CodUsuario.HasValue) Then
          If Not bWhere Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If
          sb.Append("	P.COD_USUARIO = @CodUsuario ")
          oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
        End If
        If (Filtro.CodChecklistPermissaoUsuario.HasValue) Then
          If Not bWhere Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If
          sb.Append("	P.COD_CHECKLIST_PERMISSAO_USUARIO = @CodChecklistPermissaoUsuario ")
          oCmd.Parameters.AddWithValue("@CodChecklistPermissaoUsuario", Filtro.CodChecklistPermissaoUsuario.Value)
        End If
        If (Filtro.CodChecklistPermissao.HasValue) Then
          If Not bWhere Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If
          sb.Append("	P.COD_CHECKLIST_PERMISSAO = @CodChecklistPermissao ")
          oCmd.Parameters.AddWithValue("@CodChecklistPermissao", Filtro.CodChecklistPermissao.Value)
        End If
        If (Filtro.CodCidade.HasValue) Then
          If Not bWhere Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If
          sb.Append("	P.COD_CIDADE = @CodCidade ")
          oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
        End If
        If (Filtro.CodRegiao.HasValue) Then
          If Not bWhere Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If
          sb.Append("	P.COD_REGIAO = @CodRegiao ")
          oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao.Value)
        End If
        If (Filtro.Integrante.HasValue) Then
          If Not bWhere Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If
          sb.Append("	P.INTEGRANTE = @Integrante ")
          oCmd.Parameters.AddWithValue("@Integrante", Filtro.Integrante.Value)
        End If
        ' Only True adds a condition: it selects rows with no Integrante, city or region. False
        ' and Nothing both leave the result unfiltered.
        If (Filtro.SemVinculo.GetValueOrDefault(False)) Then
          If Not bWhere Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If
          sb.Append("	( P.INTEGRANTE IS NULL AND P.COD_CIDADE IS NULL AND P.COD_REGIAO IS NULL ) ")
        End If
        If (Filtro.Timestamp.HasValue) Then
          If Not bWhere Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If
          ' Keeps rows whose stamp, in INT form, is greater than the given value. The value is
          ' written into the SQL text instead of being passed as a parameter.
          sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
        End If
        ' Limits the results to permissions of the given type whose CHECKLIST_PERMISSOES row has
        ' ATIVO = 1; a permission with ATIVO = 0 is excluded even when its type matches.
        If (Filtro.TipoPermissao.HasValue) Then
          If Not bWhere Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If
          sb.Append(" P.COD_CHECKLIST_PERMISSAO IN ( ")
          sb.Append(" SELECT COD_CHECKLIST_PERMISSAO ")
          sb.Append(" FROM CHECKLIST_PERMISSOES ")
          sb.Append(" WHERE TIPO_PERMISSAO = @TipoPermissao  ")
          sb.Append(" AND ATIVO = 1 ) ")
          oCmd.Parameters.AddWithValue("@TipoPermissao", Filtro.TipoPermissao.Value)
        End If
        ' True produces "P.COD_CIDADE IS\tNULL" and False produces "P.COD_CIDADE IS NOT\tNULL";
        ' Nothing adds no condition. CodRegiaoNulo below works the same way.
        If (Filtro.CodCidadeNulo.HasValue) Then
          If Not bWhere Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If
          sb.Append("	P.COD_CIDADE IS ")
          If Filtro.CodCidadeNulo = False Then
            sb.Append("NOT")
          End If
          sb.Append("	NULL ")
        End If
        If (Filtro.CodRegiaoNulo.HasValue) Then
          If Not bWhere Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If
          sb.Append("	P.COD_REGIAO IS ")
          If Filtro.CodRegiaoNulo = False Then
            sb.Append("NOT")
          End If
          sb.Append("	NULL ")
        End If
      End If
    End Sub

    ''' <summary>
    ''' Gives the base SELECT with the columns CarregaDR reads, under the table alias P that the
    ''' MontaFiltros conditions refer to.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
      Dim sbSql As New StringBuilder
      sbSql.Append("SELECT	COD_CHECKLIST_PERMISSAO_USUARIO ")
      sbSql.Append("	,COD_CHECKLIST_PERMISSAO ")
      sbSql.Append("	,COD_CIDADE ")
      sbSql.Append("	,COD_REGIAO ")
      sbSql.Append("	,COD_USUARIO ")
      sbSql.Append("	,INTEGRANTE ")
      ' The stamp is read in INT form so that CarregaDR can DirectCast it to Integer and Salva can
      ' compare it against the same INT form.
      sbSql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
      sbSql.Append("FROM	CHECKLIST_PERMISSOES_USUARIOS P ")
      Return sbSql.ToString()
    End Function

    ''' <summary>
    ''' Copies the current row into obj and maps DBNull to Nothing in each Nullable field.
    ''' DirectCast succeeds only when the boxed value is exactly Integer or Boolean, so each column
    ''' must come from SqlSelect's list with those types.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOChecklistPermissaoUsuario)
      If oDR("COD_CHECKLIST_PERMISSAO_USUARIO") IsNot DBNull.Value Then
        obj._CodChecklistPermissaoUsuario = DirectCast(oDR("COD_CHECKLIST_PERMISSAO_USUARIO"), Integer)
      Else
        obj._CodChecklistPermissaoUsuario = Nothing
      End If
      If oDR("COD_CHECKLIST_PERMISSAO") IsNot DBNull.Value Then
        obj._CodChecklistPermissao = DirectCast(oDR("COD_CHECKLIST_PERMISSAO"), Integer)
      Else
        obj._CodChecklistPermissao = Nothing
      End If
      If oDR("COD_CIDADE") IsNot DBNull.Value Then
        obj._CodCidade = DirectCast(oDR("COD_CIDADE"), Integer)
      Else
        obj._CodCidade = Nothing
      End If
      If oDR("COD_REGIAO") IsNot DBNull.Value Then
        obj._CodRegiao = DirectCast(oDR("COD_REGIAO"), Integer)
      Else
        obj._CodRegiao = Nothing
      End If
      If oDR("COD_USUARIO") IsNot DBNull.Value Then
        obj._CodUsuario = DirectCast(oDR("COD_USUARIO"), Integer)
      Else
        obj._CodUsuario = Nothing
      End If
      ' A SQL bit column arrives as a boxed Boolean, which is what lets this DirectCast work.
      If oDR("INTEGRANTE") IsNot DBNull.Value Then
        obj._Integrante = DirectCast(oDR("INTEGRANTE"), Boolean)
      Else
        obj._Integrante = Nothing
      End If
      If oDR("TSTAMP") IsNot DBNull.Value Then
        obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer)
      Else
        obj._Tstamp = Nothing
      End If
    End Sub

#End Region ' Rotinas de apoio

#Region " Persistencia "

    ''' <summary>
    ''' Inserts obj when it has no key and otherwise updates it, then reloads its key and stamp from
    ''' the database. It runs in its own transaction unless Trans is given. An update succeeds only
    ''' when obj's stamp still matches the stored one. Any failure is rethrown as an
    ''' ApplicationException with a message from TeldeRex.ML.Valor texts.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOChecklistPermissaoUsuario,
                            Optional ByVal Trans As Object = Nothing)
      Dim bInsert As Boolean
      Dim bTransExterna As Boolean
      Dim Connection As SqlClient.SqlConnection = Nothing
      Dim sbSQL As StringBuilder
      Dim oEx As ApplicationException = Nothing

      If Trans Is Nothing Then
        bTransExterna = False
        Try
          Connection = DBControl.GetDBConnection(eDatabases.CHK)
        Catch oExcept As Exception
          Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), oExcept)
        End Try
      Else
        bTransExterna = True
        Connection = Trans.Connection
      End If

      Try

        ' When this method owns the connection it also owns the transaction, so the write and the
        ' read-back of the key and stamp are committed or rolled back together.
        If Not bTransExterna Then
          Trans = Connection.BeginTransaction
        End If
        Using oCmd As New SqlClient.SqlCommand
          oCmd.Connection = Connection
          oCmd.Transaction = DirectCast(Trans, System.Data.SqlClient.SqlTransaction)
          sbSQL = New StringBuilder()
          With oCmd
            ' A missing key means the object has never been saved, so it is inserted; otherwise
            ' the row with that key is updated.
            If Not obj._CodChecklistPermissaoUsuario.HasValue Then
              bInsert = True
              sbSQL.Append("INSERT INTO CHECKLIST_PERMISSOES_USUARIOS( ")
              sbSQL.Append("	COD_CHECKLIST_PERMISSAO ")
              sbSQL.Append("	,COD_CIDADE ")
              sbSQL.Append("	,COD_REGIAO ")
              sbSQL.Append("	,COD_USUARIO ")
              sbSQL.Append("	,INTEGRANTE ")
              sbSQL.Append(") VALUES ( ")
              sbSQL.Append("	@COD_CHECKLIST_PERMISSAO ")
              sbSQL.Append("	,@COD_CIDADE ")
              sbSQL.Append("	,@COD_REGIAO ")
              sbSQL.Append("	,@COD_USUARIO ")
              sbSQL.Append("	,@INTEGRANTE ")
              sbSQL.Append(") ")
            Else
              sbSQL.Append("UPDATE CHECKLIST_PERMISSOES_USUARIOS SET ")
              sbSQL.Append("	COD_CHECKLIST_PERMISSAO = @COD_CHECKLIST_PERMISSAO ")
              sbSQL.Append("	,COD_CIDADE = @COD_CIDADE ")
              sbSQL.Append("	,COD_REGIAO = @COD_REGIAO ")
              sbSQL.Append("	,COD_USUARIO = @COD_USUARIO ")
              sbSQL.Append("	,INTEGRANTE = @INTEGRANTE ")
              sbSQL.Append("WHERE	COD_CHECKLIST_PERMISSAO_USUARIO = @COD_CHECKLIST_PERMISSAO_USUARIO ")
              ' This is optimistic concurrency: the update matches only if the stored stamp still
              ' equals the one obj was loaded with. If obj was read with stamp 812 and the row has
              ' since been saved again, the stamp differs, zero rows are affected, and the save is
              ' reported as changed data.
              sbSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
              .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
            End If
            ParametrosSqlCommand(oCmd, obj)
            .CommandText = sbSQL.ToString
            ' Zero affected rows means the record was changed or deleted since it was read. An
            ' owned transaction is rolled back here, while a caller's transaction is left for the
            ' caller to handle.
            If .ExecuteNonQuery = 0 Then
              oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoM"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")))
              If Not bTransExterna Then
                Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
              End If
              ' Exit Try still runs Finally, so the connection is released before oEx is thrown at
              ' the end.
              Exit Try
            End If
          End With
          If bInsert Then
            oCmd.Parameters.Clear()
            ' @@IDENTITY runs on the same connection and transaction just after the INSERT, so it
            ' returns the key that insert generated.
            oCmd.CommandText = "SELECT @@IDENTITY"
            obj._CodChecklistPermissaoUsuario = CInt(oCmd.ExecuteScalar())
          End If
          ' The stored TSTAMP is read back in its INT form, so the next update of this
          ' object compares against the current value.
          oCmd.Parameters.Clear()
          oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLIST_PERMISSOES_USUARIOS WHERE COD_CHECKLIST_PERMISSAO_USUARIO = @COD_CHECKLIST_PERMISSAO_USUARIO"
          oCmd.Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO_USUARIO", obj._CodChecklistPermissaoUsuario.Value)
          obj._Tstamp = CInt(oCmd.ExecuteScalar())
        End Using
        If Not bTransExterna Then
          Trans.Commit()
          Trans.Dispose()
          Trans = Nothing
        End If
      Catch expSql As System.Data.SqlClient.SqlException
        ' Duplicate-key errors get a message naming the fields that must not repeat together:
        ' permission, user, city, region and Integrante. Every other SQL error gets a general save
        ' message.
        If expSql.Number = SQL_CHAVE_DUPLICADA Or expSql.Number = SQL_CHAVE_INDICE_DUPLICADA Then
          oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoM"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular"), String.Format("{0} {1},{2},{3},{4} e {5}.", TeldeRex.ML.Valor("WNaoPodeHaverRepeticaoEntre"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOESSingular"), TeldeRex.ML.Valor("TabUSUARIOSSingular"), TeldeRex.ML.Valor("TabCIDADESSingular"), TeldeRex.ML.Valor("TabREGIOESSingular"), TeldeRex.ML.Valor("frmChecklistPermissaoUsuariosColIntegrante"))), expSql)
        Else
          oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), expSql)
        End If
        If Not bTransExterna AndAlso Trans IsNot Nothing Then
          ' SqlTransaction.Connection becomes Nothing once the transaction has ended, so Rollback
          ' is attempted only while it is still active.
          If Trans.Connection IsNot Nothing Then Trans.Rollback()
          Trans.Dispose()
          Trans = Nothing
        End If
        ' Throwing from the Catch still runs Finally, so an owned connection is released and a
        ' failed insert's key is reset before the exception leaves.
        Throw oEx
      Catch exp As System.Exception
        oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), exp)
        If Not bTransExterna AndAlso Trans IsNot Nothing Then
          If Trans.Connection IsNot Nothing Then Trans.Rollback()
          Trans.Dispose()
          Trans = Nothing
        End If
        Throw oEx
      Finally
        ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
        If bInsert AndAlso oEx IsNot Nothing Then obj._CodChecklistPermissaoUsuario = Nothing : obj._Tstamp = Nothing
        ' The connection is released only when this method opened it; a caller's connection stays
        ' open for its transaction.
        If Not bTransExterna Then
          DBControl.ReleaseDBConnection(Connection)
        End If
      End Try

      If Not oEx Is Nothing Then
        Throw oEx
      End If

    End Sub

    ''' <summary>
    ''' Deletes the row with obj's key, in its own transaction unless Trans is given. obj keeps its
    ''' key and stamp afterwards, so a later Salva on it would try an UPDATE rather than an INSERT.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOChecklistPermissaoUsuario,
                             Optional ByVal Trans As Object = Nothing)
      Dim bTransExterna As Boolean
      Dim Connection As SqlClient.SqlConnection = Nothing
      Dim sbSQL As StringBuilder
      Dim oEx As ApplicationException = Nothing

      If Trans Is Nothing Then
        bTransExterna = False
        Try
          Connection = DBControl.GetDBConnection(eDatabases.CHK)
        Catch oExcept As Exception
          Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), oExcept)
        End Try
      Else
        bTransExterna = True
        Connection = Trans.Connection
      End If

      Try

        If Not bTransExterna Then
          Trans = Connection.BeginTransaction
        End If

        Using oCmd As New SqlClient.SqlCommand
          oCmd.Connection = Connection
          oCmd.Transaction = DirectCast(Trans, System.Data.SqlClient.SqlTransaction)
          With oCmd
            sbSQL = New StringBuilder()
            sbSQL.Append("DELETE FROM CHECKLIST_PERMISSOES_USUARIOS ")
            sbSQL.Append("WHERE	COD_CHECKLIST_PERMISSAO_USUARIO = @COD_CHECKLIST_PERMISSAO_USUARIO ")
            ' obj must already have a key: .Value on an empty Nullable throws, and that error is
            ' reported through the general removal message below.
            .Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO_USUARIO", obj._CodChecklistPermissaoUsuario.Value)
            .CommandText = sbSQL.ToString
            ' The number of affected rows is not checked, so deleting a row that no longer exists
            ' completes without an error.
            .ExecuteNonQuery()
          End With
        End Using

        If Not bTransExterna Then
          Trans.Commit()
          Trans.Dispose()
          Trans = Nothing
        End If
      Catch expSql As SqlClient.SqlException
        ' A dependency error means other rows still refer to this one, and it gets its own
        ' message.
        If expSql.Number = SQL_POSSUI_DEPENDENCIAS Then
          oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaM"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), expSql)
        Else
          oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), expSql)
        End If
        ' Errors are not rethrown here. The connection is released first, and oEx is thrown at the
        ' end.
        If Not bTransExterna AndAlso Trans IsNot Nothing Then
          If Trans.Connection IsNot Nothing Then Trans.Rollback()
          Trans.Dispose()
          Trans = Nothing
        End If
      Catch exp As Exception
        ' Failures other than SqlException, such as an object without a key, end here with their
        ' own removal message key.
        oEx = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSSingular")), exp)
        If Not bTransExterna AndAlso Trans IsNot Nothing Then
          If Trans.Connection IsNot Nothing Then Trans.Rollback()
          Trans.Dispose()
          Trans = Nothing
        End If
      End Try

      ' Release happens after both Catch blocks, so an owned connection is freed before oEx is
      ' thrown.
      If Not bTransExterna Then
        DBControl.ReleaseDBConnection(Connection)
      End If

      If Not oEx Is Nothing Then
        Throw oEx
      End If

    End Sub

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BOChecklistPermissaoUsuario)
      With oCmd
        If obj._CodChecklistPermissaoUsuario.HasValue Then
          .Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO_USUARIO", obj._CodChecklistPermissaoUsuario.Value)
        End If
        If obj._CodChecklistPermissao.HasValue Then
          .Parameters.AddWithValue("@COD_CHECKLIST_PERMISSAO", obj._CodChecklistPermissao)
        Else
          ' A missing value is sent as DBNull with an explicit SqlDbType (Int, or Bit for
          ' INTEGRANTE), so SQL Server gets a typed NULL for that column.
          .Parameters.Add("@COD_CHECKLIST_PERMISSAO", SqlDbType.Int)
          .Parameters("@COD_CHECKLIST_PERMISSAO").Value = DBNull.Value
        End If
        If obj._CodCidade.HasValue Then
          .Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade)
        Else
          .Parameters.Add("@COD_CIDADE", SqlDbType.Int)
          .Parameters("@COD_CIDADE").Value = DBNull.Value
        End If
        If obj._CodRegiao.HasValue Then
          .Parameters.AddWithValue("@COD_REGIAO", obj._CodRegiao)
        Else
          .Parameters.Add("@COD_REGIAO", SqlDbType.Int)
          .Parameters("@COD_REGIAO").Value = DBNull.Value
        End If
        If obj._CodUsuario.HasValue Then
          .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario)
        Else
          .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
          .Parameters("@COD_USUARIO").Value = DBNull.Value
        End If
        If obj._Integrante.HasValue Then
          .Parameters.AddWithValue("@INTEGRANTE", obj._Integrante.Value)
        Else
          .Parameters.Add("@INTEGRANTE", SqlDbType.Bit)
          .Parameters("@INTEGRANTE").Value = DBNull.Value
        End If
      End With
    End Sub

#End Region ' Persistencia

  End Class
End Namespace
