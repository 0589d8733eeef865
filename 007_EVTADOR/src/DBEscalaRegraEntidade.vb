' Maps rows of the ESCALAS_REGRAS_ENTIDADE table to BOEscalaRegraEntidade objects and back, using
' shared methods only. SqlSelect supplies the column list that CarregaDR reads by name. The two
' loaders add to that list either a key predicate or the WHERE clause that MontaFiltros builds
' from a filter object. Salva and Remove write inside a transaction: the caller's when one is
' passed, otherwise one they open and then commit or roll back themselves. A public method takes a
' connection from DBControl only when no transaction is given, and releases it before it returns
' or throws its wrapped ApplicationException.
Imports System
Imports System.Data
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex

Public Class DBEscalaRegraEntidade

  Friend BOEscalaRegraEntidade As Object

#Region "Funções Privadas de Apoio"

  ''' <summary>
  ''' Appends one predicate to sb for each filter field that is set, and binds a matching parameter
  ''' on oCmd. sb, oCmd and bWhere are passed ByRef, so a caller may already have written a WHERE
  ''' clause and pass bWhere as True. The predicates are then joined with AND instead of opening a
  ''' second WHERE.
  ''' </summary>
  Protected Shared Sub MontaFiltros _
    (ByVal Filtro As FiltroEscalaRegraEntidade, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)

    ' A Nothing filter adds no predicates and leaves bWhere unchanged. The query then returns
    ' every row, subject only to the TOP limit CarregaArray may add.
    If Not Filtro Is Nothing Then

      ' VB's <> treats Nothing as equal to String.Empty, so both skip this predicate. The value
      ' goes to LIKE unmodified, so the caller must put in any % or _ wildcards it wants.
      If Filtro.Argumento <> String.Empty Then
        ' The first predicate written emits WHERE and sets the flag; every later one emits AND.
        ' Repeating this block per field keeps each predicate independent of which others are
        ' present.
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	ARGUMENTO LIKE @Argumento ")
        oCmd.Parameters.AddWithValue("@Argumento", Filtro.Argumento)
      End If

      If Filtro.CodEscalasEntidade.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	COD_ESCALAS_ENTIDADE = @CodEscalasEntidade ")
        oCmd.Parameters.AddWithValue("@CodEscalasEntidade", Filtro.CodEscalasEntidade.Value)
      End If

      ' Exact and range fields combine with AND. For example, CodEscalasEntidadeI = 10 and
      ' CodEscalasEntidadeF = 20 give " WHERE COD_ESCALAS_ENTIDADE >= @CodEscalasEntidadeI AND
      ' COD_ESCALAS_ENTIDADE <= @CodEscalasEntidadeF". Both bounds are inclusive.
      If Filtro.CodEscalasEntidadeI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	COD_ESCALAS_ENTIDADE >= @CodEscalasEntidadeI ")
        oCmd.Parameters.AddWithValue("@CodEscalasEntidadeI", Filtro.CodEscalasEntidadeI.Value)
      End If

      If Filtro.CodEscalasEntidadeF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	COD_ESCALAS_ENTIDADE <= @CodEscalasEntidadeF ")
        oCmd.Parameters.AddWithValue("@CodEscalasEntidadeF", Filtro.CodEscalasEntidadeF.Value)
      End If

      If Filtro.CodEscalasRegras.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	COD_ESCALAS_REGRAS = @CodEscalasRegras ")
        oCmd.Parameters.AddWithValue("@CodEscalasRegras", Filtro.CodEscalasRegras.Value)
      End If

      If Filtro.CodEscalasRegrasI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	COD_ESCALAS_REGRAS >= @CodEscalasRegrasI ")
        oCmd.Parameters.AddWithValue("@CodEscalasRegrasI", Filtro.CodEscalasRegrasI.Value)
      End If

      If Filtro.CodEscalasRegrasF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	COD_ESCALAS_REGRAS <= @CodEscalasRegrasF ")
        oCmd.Parameters.AddWithValue("@CodEscalasRegrasF", Filtro.CodEscalasRegrasF.Value)
      End If

      If Filtro.CodFp.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	COD_FP = @CodFp ")
        oCmd.Parameters.AddWithValue("@CodFp", Filtro.CodFp.Value)
      End If

      If Filtro.CodFpI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	COD_FP >= @CodFpI ")
        oCmd.Parameters.AddWithValue("@CodFpI", Filtro.CodFpI.Value)
      End If

      If Filtro.CodFpF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	COD_FP <= @CodFpF ")
        oCmd.Parameters.AddWithValue("@CodFpF", Filtro.CodFpF.Value)
      End If

      If Filtro.CodPessoa.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	COD_PESSOA = @CodPessoa ")
        oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
      End If

      If Filtro.CodPessoaI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	COD_PESSOA >= @CodPessoaI ")
        oCmd.Parameters.AddWithValue("@CodPessoaI", Filtro.CodPessoaI.Value)
      End If

      If Filtro.CodPessoaF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	COD_PESSOA <= @CodPessoaF ")
        oCmd.Parameters.AddWithValue("@CodPessoaF", Filtro.CodPessoaF.Value)
      End If

      ' Same rule as Argumento: Nothing or empty is skipped, and the caller supplies any
      ' wildcards.
      If Filtro.Descricao <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	DESCRICAO LIKE @Descricao ")
        oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
      End If

      If Filtro.Peso.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	PESO = @Peso ")
        oCmd.Parameters.AddWithValue("@Peso", Filtro.Peso.Value)
      End If

      If Filtro.PesoI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	PESO >= @PesoI ")
        oCmd.Parameters.AddWithValue("@PesoI", Filtro.PesoI.Value)
      End If

      If Filtro.PesoF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	PESO <= @PesoF ")
        oCmd.Parameters.AddWithValue("@PesoF", Filtro.PesoF.Value)
      End If

      ' Sentido has only an exact-match filter, with no I/F range pair like the other non-text
      ' fields.
      If Filtro.Sentido.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	SENTIDO = @Sentido ")
        oCmd.Parameters.AddWithValue("@Sentido", Filtro.Sentido.Value)
      End If

      If Filtro.TipoParametro.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	TIPO_PARAMETRO = @TipoParametro ")
        oCmd.Parameters.AddWithValue("@TipoParametro", Filtro.TipoParametro.Value)
      End If

      If Filtro.TipoParametroI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	TIPO_PARAMETRO >= @TipoParametroI ")
        oCmd.Parameters.AddWithValue("@TipoParametroI", Filtro.TipoParametroI.Value)
      End If

      If Filtro.TipoParametroF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If
        sb.Append("	TIPO_PARAMETRO <= @TipoParametroF ")
        oCmd.Parameters.AddWithValue("@TipoParametroF", Filtro.TipoParametroF.Value)
      End If

    End If
  End Sub

  ''' <summary>
  ''' The column names here must match those CarregaDR reads by name. Adding a column means changing
  ''' both methods.
  ''' </summary>
  Protected Shared Function SqlSelect() As String
    Dim sb As New StringBuilder
    ' CarregaArray finds the word SELECT here by text replacement to insert TOP n. That word must
    ' stay in this string exactly once.
    sb.Append("SELECT	ARGUMENTO ")
    sb.Append("	,COD_ESCALAS_ENTIDADE ")
    sb.Append("	,COD_ESCALAS_REGRAS ")
    sb.Append("	,COD_FP ")
    sb.Append("	,COD_PESSOA ")
    sb.Append("	,DESCRICAO ")
    sb.Append("	,PESO ")
    sb.Append("	,SENTIDO ")
    sb.Append("	,TIPO_PARAMETRO ")
    ' The trailing space after the table name lets callers append WHERE directly without adding a
    ' separator.
    sb.Append("FROM	ESCALAS_REGRAS_ENTIDADE ")
    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Copies one reader row into obj's backing fields. DBNull becomes String.Empty for the text
  ''' columns and Nothing for the others. The reader must already be positioned on a row.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOEscalaRegraEntidade)
    ' A NULL text column loads as String.Empty. Salva writes an empty string back as NULL, so an
    ' empty value survives a save and reload unchanged.
    If oDR("ARGUMENTO") IsNot DBNull.Value Then obj._Argumento = oDR("ARGUMENTO") Else obj._Argumento = String.Empty
    If oDR("COD_ESCALAS_ENTIDADE") IsNot DBNull.Value Then obj._CodEscalasEntidade = oDR("COD_ESCALAS_ENTIDADE") Else obj._CodEscalasEntidade = Nothing
    If oDR("COD_ESCALAS_REGRAS") IsNot DBNull.Value Then obj._CodEscalasRegras = oDR("COD_ESCALAS_REGRAS") Else obj._CodEscalasRegras = Nothing
    If oDR("COD_FP") IsNot DBNull.Value Then obj._CodFp = oDR("COD_FP") Else obj._CodFp = Nothing
    If oDR("COD_PESSOA") IsNot DBNull.Value Then obj._CodPessoa = oDR("COD_PESSOA") Else obj._CodPessoa = Nothing
    If oDR("DESCRICAO") IsNot DBNull.Value Then obj._Descricao = oDR("DESCRICAO") Else obj._Descricao = String.Empty
    If oDR("PESO") IsNot DBNull.Value Then obj._Peso = oDR("PESO") Else obj._Peso = Nothing
    If oDR("SENTIDO") IsNot DBNull.Value Then obj._Sentido = oDR("SENTIDO") Else obj._Sentido = Nothing
    If oDR("TIPO_PARAMETRO") IsNot DBNull.Value Then obj._TipoParametro = oDR("TIPO_PARAMETRO") Else obj._TipoParametro = Nothing
  End Sub

#End Region

#Region "Métodos Públicos de Carga, Inclusão, Alteração, Remoção"

  ''' <summary>
  ''' Loads the row whose COD_ESCALAS_ENTIDADE equals the given key into obj. It returns True if a
  ''' row was found. When no row matches it returns False, and obj keeps whatever values it already
  ''' had.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOEscalaRegraEntidade, ByVal CodEscalasEntidade As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
    Dim oCon As SqlConnection = Nothing
    If Trans Is Nothing Then
      Try
        ' Without a transaction, the database comes from obj.CurrentDB, so obj must be non-Nothing
        ' even though it is only being filled.
        oCon = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_REGRAS_ENTIDADESingular")), ex)
      End Try
    Else
      ' Trans is typed Object, so Connection and the later Transaction assignment are resolved at
      ' run time. Passing anything without those members fails there.
      oCon = Trans.Connection
    End If

    Dim sb As StringBuilder
    Dim oEx As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bRet As Boolean = False

    ' Errors are captured in oEx rather than thrown here. The connection can then be released at
    ' the end before the exception leaves the method.
    Try
      sb = New StringBuilder
      sb.Append(SqlSelect)
      sb.Append("WHERE  COD_ESCALAS_ENTIDADE = @COD_ESCALAS_ENTIDADE ")
      Using oCmd As New SqlCommand(sb.ToString, oCon)
        oCmd.Parameters.AddWithValue("@COD_ESCALAS_ENTIDADE", CodEscalasEntidade)
        If Not Trans Is Nothing Then oCmd.Transaction = Trans
        oDR = oCmd.ExecuteReader
        ' Only the first row read is loaded, and any further rows are ignored.
        If oDR.Read Then
          bRet = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
      End Using
    Catch ex As Exception
      ' The reader may be open when the failure happens, so it is closed here before the wrapped
      ' exception is built.
      DBControl.FechaDataReader(oDR)
      oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabESCALAS_REGRAS_ENTIDADESingular")), ex)
    End Try

    ' The connection is released only when this method obtained it. With a transaction, the
    ' connection belongs to the caller.
    If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)

    If oEx Is Nothing Then
      Return bRet
    Else
      Throw oEx
    End If
  End Function

  ''' <summary>
  ''' Returns every row matching Filtro as an array. nMaxReg of zero or less means no limit.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaRegraEntidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaRegraEntidade()
    Dim oCon As SqlConnection = Nothing
    If Trans Is Nothing Then
      Try
        ' With no transaction, this method always connects to eDatabases.Producao, because no
        ' object exists yet to supply a CurrentDB.
        oCon = DBControl.GetDBConnection(eDatabases.Producao)
      Catch ex As Exception
        Throw New ApplicationException("EscalaRegraEntidade: Erro durante a conexão com o banco de dados. ", ex)
      End Try
    Else
      oCon = Trans.Connection
    End If

    Dim sb As StringBuilder
    Dim oEx As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim aObjs As New ArrayList
    Dim obj As BOEscalaRegraEntidade
    Dim nInd As Integer

    Try
      Using oCmd As New SqlCommand

        sb = New StringBuilder
        sb.Append(SqlSelect)

        If nMaxReg > 0 Then
          ' For example, nMaxReg = 50 turns the statement into "SELECT TOP 50\tARGUMENTO ...". The
          ' statement has no ORDER BY, so which 50 rows come back is up to the database.
          sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If

        ' bWhere starts as False, so the first set filter field opens the WHERE clause.
        MontaFiltros(Filtro, sb, oCmd, bWhere)

        oCmd.CommandText = sb.ToString
        oCmd.Connection = oCon

        If Not Trans Is Nothing Then oCmd.Transaction = Trans

        oDR = oCmd.ExecuteReader

        ' Each row gets a fresh object, so the array never holds two references to the same
        ' instance.
        Do While oDR.Read
          obj = New BOEscalaRegraEntidade
          CarregaDR(oDR, obj)
          aObjs.Add(obj)
        Loop

        oDR.Close()
        oDR = Nothing

      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(oDR)
      oEx = New ApplicationException("Erro durante a carga do array de EscalaRegraEntidade. ", ex)
    End Try

    ' The connection is released before the child loading below runs, so CarregaFilhos works
    ' outside this connection and transaction.
    If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)

    If oEx Is Nothing Then
      ' The ArrayList items are typed Object, so CarregaFilhos is a late-bound call. This loop
      ' sits outside the Try, so its exceptions propagate without being wrapped.
      For nInd = 0 To aObjs.Count - 1
        aObjs.Item(nInd).CarregaFilhos()
      Next nInd

      ' When no row matches, this returns a zero-length array rather than Nothing.
      Return CType(aObjs.ToArray(GetType(BOEscalaRegraEntidade)), BOEscalaRegraEntidade())
    Else
      Throw oEx
    End If
  End Function

  ''' <summary>
  ''' Inserts when _CodEscalasEntidade is Nothing and updates otherwise. After an insert, obj holds
  ''' the new key. bExternalTrans is True when the caller's transaction is used.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOEscalaRegraEntidade, Optional ByVal Trans As Object = Nothing)
    Dim oCon As SqlConnection = Nothing
    ' This flag records who owns the transaction. Commit, rollback and connection release are done
    ' here only when it is False.
    Dim bExternalTrans As Boolean
    If Trans Is Nothing Then
      bExternalTrans = False
      Try
        oCon = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_REGRAS_ENTIDADESingular")), ex)
      End Try
    Else
      bExternalTrans = True
      oCon = Trans.Connection
    End If

    Dim sb As StringBuilder
    Dim oEx As ApplicationException = Nothing
    Dim bInsert As Boolean

    Try
      ' When no transaction is passed, Trans is reassigned to a new one on the local connection,
      ' so the INSERT or UPDATE and the identity read below share it.
      If bExternalTrans = False Then
        Trans = oCon.BeginTransaction
      End If

      Using oCmd As New SqlCommand
        oCmd.Connection = oCon
        oCmd.Transaction = Trans
        sb = New StringBuilder

        With oCmd
          ' A key of Nothing selects INSERT. The column list leaves out COD_ESCALAS_ENTIDADE
          ' because the database assigns it, and the value is read back after the insert.
          If obj._CodEscalasEntidade Is Nothing Then
            bInsert = True
            sb.Append("INSERT INTO ESCALAS_REGRAS_ENTIDADE( ")
            sb.Append("	ARGUMENTO ")
            sb.Append("	,COD_ESCALAS_REGRAS ")
            sb.Append("	,COD_FP ")
            sb.Append("	,COD_PESSOA ")
            sb.Append("	,DESCRICAO ")
            sb.Append("	,PESO ")
            sb.Append("	,SENTIDO ")
            sb.Append("	,TIPO_PARAMETRO ")
            sb.Append(") VALUES ( ")
            sb.Append("	@ARGUMENTO ")
            sb.Append("	,@COD_ESCALAS_REGRAS ")
            sb.Append("	,@COD_FP ")
            sb.Append("	,@COD_PESSOA ")
            sb.Append("	,@DESCRICAO ")
            sb.Append("	,@PESO ")
            sb.Append("	,@SENTIDO ")
            sb.Append("	,@TIPO_PARAMETRO ")
            sb.Append(") ")
          Else
            sb.Append("UPDATE ESCALAS_REGRAS_ENTIDADE SET ")
            sb.Append("	ARGUMENTO = @ARGUMENTO ")
            sb.Append("	,COD_ESCALAS_REGRAS = @COD_ESCALAS_REGRAS ")
            sb.Append("	,COD_FP = @COD_FP ")
            sb.Append("	,COD_PESSOA = @COD_PESSOA ")
            sb.Append("	,DESCRICAO = @DESCRICAO ")
            sb.Append("	,PESO = @PESO ")
            sb.Append("	,SENTIDO = @SENTIDO ")
            sb.Append("	,TIPO_PARAMETRO = @TIPO_PARAMETRO ")
            sb.Append("WHERE	COD_ESCALAS_ENTIDADE = @COD_ESCALAS_ENTIDADE ")
            ' The UPDATE matches on the existing key, so every column except the key is
            ' overwritten with obj's current values.
            .Parameters.AddWithValue("@COD_ESCALAS_ENTIDADE", obj._CodEscalasEntidade.Value)
          End If

          ' Empty text is stored as NULL. The parameter type is set explicitly because its value
          ' is DBNull, which carries no type of its own.
          If obj._Argumento <> String.Empty Then
            .Parameters.AddWithValue("@ARGUMENTO", obj._Argumento)
          Else
            .Parameters.Add("@ARGUMENTO", SqlDbType.VarChar)
            .Parameters("@ARGUMENTO").Value = DBNull.Value
          End If

          If Not obj._CodEscalasRegras Is Nothing Then
            .Parameters.AddWithValue("@COD_ESCALAS_REGRAS", obj._CodEscalasRegras.Value)
          Else
            .Parameters.Add("@COD_ESCALAS_REGRAS", SqlDbType.Int)
            .Parameters("@COD_ESCALAS_REGRAS").Value = DBNull.Value
          End If

          If Not obj._CodFp Is Nothing Then
            .Parameters.AddWithValue("@COD_FP", obj._CodFp.Value)
          Else
            .Parameters.Add("@COD_FP", SqlDbType.Int)
            .Parameters("@COD_FP").Value = DBNull.Value
          End If

          If Not obj._CodPessoa Is Nothing Then
            .Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa.Value)
          Else
            .Parameters.Add("@COD_PESSOA", SqlDbType.Int)
            .Parameters("@COD_PESSOA").Value = DBNull.Value
          End If

          If obj._Descricao <> String.Empty Then
            .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
          Else
            .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
            .Parameters("@DESCRICAO").Value = DBNull.Value
          End If

          If Not obj._Peso Is Nothing Then
            .Parameters.AddWithValue("@PESO", obj._Peso.Value)
          Else
            .Parameters.Add("@PESO", SqlDbType.Int)
            .Parameters("@PESO").Value = DBNull.Value
          End If

          If Not obj._Sentido Is Nothing Then
            .Parameters.AddWithValue("@SENTIDO", obj._Sentido.Value)
          Else
            ' NULL for SENTIDO is typed Bit, which matches the exact-match use of this field in
            ' the filter.
            .Parameters.Add("@SENTIDO", SqlDbType.Bit)
            .Parameters("@SENTIDO").Value = DBNull.Value
          End If

          If Not obj._TipoParametro Is Nothing Then
            .Parameters.AddWithValue("@TIPO_PARAMETRO", obj._TipoParametro.Value)
          Else
            .Parameters.Add("@TIPO_PARAMETRO", SqlDbType.Int)
            .Parameters("@TIPO_PARAMETRO").Value = DBNull.Value
          End If


          .CommandText = sb.ToString

          ' Zero affected rows means the UPDATE found no row with that key. The error is recorded,
          ' and the transaction is rolled back only when this method opened it.
          If .ExecuteNonQuery = 0 Then
            oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabESCALAS_REGRAS_ENTIDADESingular")))
            If Not bExternalTrans Then
              Trans.Rollback()
              Trans.Dispose()
              Trans = Nothing
            End If
            ' Exit Try skips the identity read and the commit. The Finally block still runs, and
            ' the recorded error is thrown at the end of the method.
            Exit Try
          End If

        End With

        If bInsert Then
          oCmd.Parameters.Clear()
          ' SELECT @@IDENTITY runs on the same connection and transaction straight after the
          ' INSERT. It returns the identity value last generated in that session, which becomes
          ' obj's new key.
          oCmd.CommandText = "SELECT @@IDENTITY"
          obj._CodEscalasEntidade = CType(oCmd.ExecuteScalar, Integer)
        End If
      End Using

      If Not bExternalTrans Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch ex As SqlException
      ' A duplicate-key SqlException is reported with the "already registered" message. Every
      ' other SqlException gets the generic save error.
      If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
        oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabESCALAS_REGRAS_ENTIDADESingular"), String.Empty), ex)
      Else
        oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_REGRAS_ENTIDADESingular")), ex)
      End If
      If Not bExternalTrans AndAlso Trans IsNot Nothing Then
        ' SqlTransaction.Connection becomes Nothing once the transaction has completed. Checking
        ' it avoids rolling back a transaction that is already finished, while the transaction is
        ' still disposed.
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      ' An exception thrown inside a Catch is not caught by the following Catch clause. It
      ' propagates after the Finally block runs.
      Throw oEx
    Catch ex As Exception
      oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_REGRAS_ENTIDADESingular")), ex)
      If Not bExternalTrans AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw oEx
    Finally
      ' After a failed insert, the key is reset to Nothing even if @@IDENTITY had already set it.
      ' A retry of Salva then inserts again instead of updating.
      If bInsert AndAlso oEx IsNot Nothing Then obj._CodEscalasEntidade = Nothing
      ' The connection is released in Finally, so it is handed back on success, on Exit Try and on
      ' every thrown error alike.
      If bExternalTrans = False Then DBControl.ReleaseDBConnection(oCon)
    End Try

    ' This line is reached with oEx set only on the zero-rows path, because the Catch clauses
    ' throw directly.
    If oEx IsNot Nothing Then Throw oEx
  End Sub

  ''' <summary>
  ''' Deletes the row keyed by obj._CodEscalasEntidade inside the caller's transaction or its own.
  ''' obj's fields are left as they were.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOEscalaRegraEntidade, Optional ByVal Trans As Object = Nothing)
    Dim oCon As SqlConnection = Nothing
    Dim bExternalTrans As Boolean
    If Trans Is Nothing Then
      bExternalTrans = False
      Try
        oCon = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_REGRAS_ENTIDADESingular")), ex)
      End Try
    Else
      bExternalTrans = True
      oCon = Trans.Connection
    End If

    Dim sb As StringBuilder
    Dim oEx As ApplicationException = Nothing

    Try
      If bExternalTrans = False Then
        Trans = oCon.BeginTransaction
      End If

      Using oCmd As New SqlCommand
        oCmd.Connection = oCon
        oCmd.Transaction = Trans

        With oCmd
          sb = New StringBuilder
          sb.Append("DELETE FROM ESCALAS_REGRAS_ENTIDADE ")
          sb.Append("WHERE	COD_ESCALAS_ENTIDADE = @COD_ESCALAS_ENTIDADE ")
          ' A key of Nothing makes .Value throw here. The generic Catch then rolls back its own
          ' transaction and reports a removal error.
          .Parameters.AddWithValue("@COD_ESCALAS_ENTIDADE", obj._CodEscalasEntidade.Value)
          .CommandText = sb.ToString
          ' The affected-row count is ignored, so deleting a row that no longer exists is not
          ' treated as an error, unlike in Salva.
          .ExecuteNonQuery()
        End With
      End Using

      If bExternalTrans = False Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch ex As SqlException
      ' A dependency SqlException, such as a row still referenced elsewhere, is reported with its
      ' own message. Other SQL errors get the generic removal message.
      If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
        oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabESCALAS_REGRAS_ENTIDADESingular")), ex)
      Else
        oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_REGRAS_ENTIDADESingular")), ex)
      End If
      If bExternalTrans = False AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch ex As Exception
      oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_REGRAS_ENTIDADESingular")), ex)
      If bExternalTrans = False AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    End Try

    ' Unlike Salva, this method has no Finally block. Release happens here after both Catch
    ' clauses have only recorded the error, and the error is thrown on the next line.
    If bExternalTrans = False Then DBControl.ReleaseDBConnection(oCon)

    If oEx IsNot Nothing Then Throw oEx
  End Sub

#End Region

End Class
