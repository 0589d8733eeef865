' Loads, searches, saves and deletes rows of the ESCALAS_REGRAS table for BOEscalaRegra objects
' through SqlClient. SqlSelect supplies the shared column list with table alias P. Carrega and
' CarregaArray append a WHERE clause to it, either a fixed key or one that MontaFiltros builds
' from a FiltroEscalaRegra, and hand each row to CarregaDR, which copies the columns into the
' object's underscore fields. Salva chooses INSERT or UPDATE by whether the key is set, and Remove
' deletes by key. Every public method takes an optional transaction object: when one is given, its
' connection is used and left to the caller; when none is given, a connection is taken from
' DBControl and released before returning, and Salva and Remove run their own transaction.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

''' <summary>
''' Holds only Shared methods, and no call keeps state between calls: each one builds its own
''' StringBuilder, command and reader.
''' </summary>
Public Class DBEscalaRegra

    Friend BOEscalaRegra As Object

#Region "Carrega"

    ''' <summary>
    ''' Fills the caller's obj in place from the row whose COD_ESCALAS_REGRAS equals
    ''' CodEscalasRegras and returns True. When no row matches, it returns False and leaves obj's
    ''' fields as they were. Without Trans the database comes from obj.CurrentDB, so obj must
    ''' already exist before loading. Trans, when passed, must be a SqlTransaction; its connection
    ''' is used and is not released here.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOEscalaRegra, ByVal CodEscalasRegras As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim Connection As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ErrException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bFound As Boolean = False

        ' A failure to get a connection is thrown at once, because there is nothing yet to
        ' release.
        If Trans Is Nothing Then
            Try
                Connection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_REGRASSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so .Connection is resolved late-bound at run time and fails
            ' then if Trans is not a transaction.
            Connection = CType(Trans.Connection, SqlConnection)
        End If

        Try
            sql = New StringBuilder

            sql.Append(SqlSelect())

            ' SqlSelect ends with the alias and a trailing space, so the WHERE can be appended
            ' directly. The column is unqualified here, while MontaFiltros qualifies its columns
            ' with P.
            sql.Append("WHERE  COD_ESCALAS_REGRAS = @COD_ESCALAS_REGRAS ")

            Using oCmd As New SqlCommand(sql.ToString, Connection)
                oCmd.Parameters.AddWithValue("@COD_ESCALAS_REGRAS", CodEscalasRegras)

                ' SqlClient refuses to run a command on a connection with a pending transaction
                ' unless the command carries that transaction.
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()

                ' Only the first row is read, so a key matching several rows would silently load
                ' just one.
                If oDR.Read Then
                    bFound = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
            End Using
        Catch ex As Exception
            ' The reader may be open if ExecuteReader succeeded and a later step failed, so it is
            ' passed to DBControl.FechaDataReader. The error is kept and thrown only after the
            ' connection is released below.
            DBControl.FechaDataReader(oDR)
            ErrException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabESCALAS_REGRASSingular")), ex)
        End Try

        ' Only a connection obtained by this method is released; a caller's transaction connection
        ' stays open.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Connection)
        End If

        If Not ErrException Is Nothing Then
            Throw ErrException
        End If

        Return bFound
    End Function

    ''' <summary>
    ''' Returns one new BOEscalaRegra for each row matching Filtro, in the order the reader yields
    ''' them, since no ORDER BY is added. An empty result gives an empty array. An nMaxReg above
    ''' zero caps the count; zero or a negative value means no cap. Without Trans it always reads
    ''' from eDatabases.Producao, not from an object's CurrentDB.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaRegra, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaRegra()
        Dim Connection As SqlClient.SqlConnection = Nothing
        Dim Sql As System.Text.StringBuilder
        Dim ErrException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oArray As New ArrayList
        Dim o As BOEscalaRegra

        If Trans Is Nothing Then
            Try
                Connection = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("EscalaRegra: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Connection = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                Sql = New System.Text.StringBuilder

                Sql.Append(SqlSelect)

                ' Replace acts on every "SELECT" in the text, and SqlSelect holds it once, at the
                ' start. For example, nMaxReg = 50 turns "SELECT<tab>ACAO" into "SELECT TOP
                ' 50<tab>ACAO". The count is formatted into the text rather than passed as a
                ' parameter; being an Integer above zero, it contributes only digits.
                If nMaxReg > 0 Then
                    Sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' bWhere starts False because SqlSelect has no WHERE. MontaFiltros adds parameters
                ' to oCmd, so the command must exist before the text is finished, and CommandText
                ' is assigned only afterwards.
                MontaFiltros(Filtro, Sql, oCmd, bWhere)

                oCmd.CommandText = Sql.ToString
                oCmd.Connection = Connection
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()

                ' Each row gets a fresh object; reusing one would make every element of the array
                ' the same reference holding the last row.
                While oDR.Read
                    o = New BOEscalaRegra
                    CarregaDR(oDR, o)
                    oArray.Add(o)
                End While

                oDR.Close()
                ' Set to Nothing so the Catch below does not pass an already closed reader to
                ' FechaDataReader.
                oDR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            ErrException = New ApplicationException("Erro durante a carga do array de EscalaRegra. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Connection)
        End If

        If Not ErrException Is Nothing Then
            Throw ErrException
        End If

        ' ToArray with the element type yields a typed array, which CType casts to
        ' BOEscalaRegra(). An empty list becomes a zero-length array, never Nothing.
        Return CType(oArray.ToArray(GetType(BOEscalaRegra)), BOEscalaRegra())
    End Function
#End Region

#Region "Auxiliar"

    ''' <summary>
    ''' Appends one condition for each set member of Filtro, joined by AND, and adds a matching
    ''' parameter to oCmd. bWhere is ByRef: a caller whose SQL already has a WHERE can pass True and
    ''' get AND instead, and it comes back True once anything is added. A Nothing Filtro adds
    ''' nothing, so CarregaArray returns all rows up to nMaxReg. Every condition uses alias P, so
    ''' the FROM clause in SqlSelect must keep that alias.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEscalaRegra, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            ' In VB a Nothing string compares equal to String.Empty, so unset text and empty text
            ' both skip the filter. Text filters use LIKE with the value exactly as given, and no
            ' wildcards are added. "AB" matches only "AB", while "AB%" matches anything starting
            ' with AB.
            If Filtro.Acao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' For example, Acao = "X%" with Ativo = True produces " WHERE <tab>P.ACAO LIKE
                ' @Acao  AND <tab>P.ATIVO = @Ativo ". The surrounding spaces keep each keyword
                ' apart from the text before it.
                sb.Append(vbTab & "P.ACAO LIKE @Acao ")
                oCmd.Parameters.AddWithValue("@Acao", Filtro.Acao)
            End If

            ' Nullable filters apply only when HasValue, so False is a real filter value and is
            ' not treated as unset.
            If Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            If Filtro.Classe <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.CLASSE LIKE @Classe ")
                oCmd.Parameters.AddWithValue("@Classe", Filtro.Classe)
            End If

            If Filtro.CodEscalasRegras.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_ESCALAS_REGRAS = @CodEscalasRegras ")
                oCmd.Parameters.AddWithValue("@CodEscalasRegras", Filtro.CodEscalasRegras.Value)
            End If

            If Filtro.CodEscalasRegrasI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_ESCALAS_REGRAS >= @CodEscalasRegrasI ")
                oCmd.Parameters.AddWithValue("@CodEscalasRegrasI", Filtro.CodEscalasRegrasI.Value)
            End If

            If Filtro.CodEscalasRegrasF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_ESCALAS_REGRAS <= @CodEscalasRegrasF ")
                oCmd.Parameters.AddWithValue("@CodEscalasRegrasF", Filtro.CodEscalasRegrasF.Value)
            End If

            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If

            If Filtro.DescricaoAcao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DESCRICAO_ACAO LIKE @DescricaoAcao ")
                oCmd.Parameters.AddWithValue("@DescricaoAcao", Filtro.DescricaoAcao)
            End If

            If Filtro.InvertePeso.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.INVERTE_PESO = @InvertePeso ")
                oCmd.Parameters.AddWithValue("@InvertePeso", Filtro.InvertePeso.Value)
            End If

            If Filtro.Modulo <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.MODULO LIKE @Modulo ")
                oCmd.Parameters.AddWithValue("@Modulo", Filtro.Modulo)
            End If

            If Filtro.Operador <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.OPERADOR LIKE @Operador ")
                oCmd.Parameters.AddWithValue("@Operador", Filtro.Operador)
            End If

            If Filtro.Parametro <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.PARAMETRO LIKE @Parametro ")
                oCmd.Parameters.AddWithValue("@Parametro", Filtro.Parametro)
            End If

            If Filtro.Requerido.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.REQUERIDO = @Requerido ")
                oCmd.Parameters.AddWithValue("@Requerido", Filtro.Requerido.Value)
            End If

            If Filtro.TipoDeDados <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.TIPO_DE_DADOS LIKE @TipoDeDados ")
                oCmd.Parameters.AddWithValue("@TipoDeDados", Filtro.TipoDeDados)
            End If

            If Filtro.TipoDeRegra <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.TIPO_DE_REGRA LIKE @TipoDeRegra ")
                oCmd.Parameters.AddWithValue("@TipoDeRegra", Filtro.TipoDeRegra)
            End If

            If Filtro.TipoRelacionamento <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.TIPO_RELACIONAMENTO LIKE @TipoRelacionamento ")
                oCmd.Parameters.AddWithValue("@TipoRelacionamento", Filtro.TipoRelacionamento)
            End If

            ' Each condition uses its own parameter name, so any combination of filters fits in
            ' one command without name clashes.
            If Filtro.Unidadevalor <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.UNIDADEVALOR LIKE @Unidadevalor ")
                oCmd.Parameters.AddWithValue("@Unidadevalor", Filtro.Unidadevalor)
            End If


        End If
    End Sub

    ''' <summary>
    ''' Builds the shared SELECT list without a WHERE, with tabs separating the tokens. The column
    ''' names must match those CarregaDR reads by name, because a column missing from this list
    ''' makes CarregaDR fail on that row. The text ends with "ESCALAS_REGRAS P " and its trailing
    ''' space, so callers can append clauses directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim Sql As New System.Text.StringBuilder

        Sql.Append("SELECT" & vbTab & "ACAO ")
        Sql.Append(vbTab & ",ATIVO ")
        Sql.Append(vbTab & ",CLASSE ")
        Sql.Append(vbTab & ",COD_ESCALAS_REGRAS ")
        Sql.Append(vbTab & ",DESCRICAO ")
        Sql.Append(vbTab & ",DESCRICAO_ACAO ")
        Sql.Append(vbTab & ",INVERTE_PESO ")
        Sql.Append(vbTab & ",MODULO ")
        Sql.Append(vbTab & ",OPERADOR ")
        Sql.Append(vbTab & ",PARAMETRO ")
        Sql.Append(vbTab & ",REQUERIDO ")
        Sql.Append(vbTab & ",TIPO_DE_DADOS ")
        Sql.Append(vbTab & ",TIPO_DE_REGRA ")
        Sql.Append(vbTab & ",TIPO_RELACIONAMENTO ")
        Sql.Append(vbTab & ",UNIDADEVALOR ")
        Sql.Append("FROM" & vbTab & "ESCALAS_REGRAS P ")

        Return Sql.ToString
    End Function

    ''' <summary>
    ''' Copies the current row into obj's underscore fields by writing the fields directly. NULL
    ''' text columns become String.Empty. NULL ATIVO, COD_ESCALAS_REGRAS, INVERTE_PESO and REQUERIDO
    ''' become Nothing. Salva turns empty text back into NULL, so an empty string and NULL
    ''' round-trip to the same stored value. The reader returns Object values, which are converted
    ''' implicitly to each field's type.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOEscalaRegra)

        ' oDR.Item returns DBNull.Value for SQL NULL. Converting that to a String or Nullable
        ' field would fail, hence the check before each assignment.
        If oDR.Item("ACAO") IsNot System.DBNull.Value Then
            obj._Acao = oDR.Item("ACAO")
        Else
            obj._Acao = String.Empty
        End If

        If oDR.Item("ATIVO") IsNot System.DBNull.Value Then
            obj._Ativo = oDR.Item("ATIVO")
        Else
            obj._Ativo = Nothing
        End If

        If oDR.Item("CLASSE") IsNot System.DBNull.Value Then
            obj._Classe = oDR.Item("CLASSE")
        Else
            obj._Classe = String.Empty
        End If

        ' A NULL key leaves _CodEscalasRegras without a value, and Salva treats such an object as
        ' a new row to INSERT.
        If oDR.Item("COD_ESCALAS_REGRAS") IsNot System.DBNull.Value Then
            obj._CodEscalasRegras = oDR.Item("COD_ESCALAS_REGRAS")
        Else
            obj._CodEscalasRegras = Nothing
        End If

        If oDR.Item("DESCRICAO") IsNot System.DBNull.Value Then
            obj._Descricao = oDR.Item("DESCRICAO")
        Else
            obj._Descricao = String.Empty
        End If

        If oDR.Item("DESCRICAO_ACAO") IsNot System.DBNull.Value Then
            obj._DescricaoAcao = oDR.Item("DESCRICAO_ACAO")
        Else
            obj._DescricaoAcao = String.Empty
        End If

        If oDR.Item("INVERTE_PESO") IsNot System.DBNull.Value Then
            obj._InvertePeso = oDR.Item("INVERTE_PESO")
        Else
            obj._InvertePeso = Nothing
        End If

        If oDR.Item("MODULO") IsNot System.DBNull.Value Then
            obj._Modulo = oDR.Item("MODULO")
        Else
            obj._Modulo = String.Empty
        End If

        If oDR.Item("OPERADOR") IsNot System.DBNull.Value Then
            obj._Operador = oDR.Item("OPERADOR")
        Else
            obj._Operador = String.Empty
        End If

        If oDR.Item("PARAMETRO") IsNot System.DBNull.Value Then
            obj._Parametro = oDR.Item("PARAMETRO")
        Else
            obj._Parametro = String.Empty
        End If

        If oDR.Item("REQUERIDO") IsNot System.DBNull.Value Then
            obj._Requerido = oDR.Item("REQUERIDO")
        Else
            obj._Requerido = Nothing
        End If

        If oDR.Item("TIPO_DE_DADOS") IsNot System.DBNull.Value Then
            obj._TipoDeDados = oDR.Item("TIPO_DE_DADOS")
        Else
            obj._TipoDeDados = String.Empty
        End If

        If oDR.Item("TIPO_DE_REGRA") IsNot System.DBNull.Value Then
            obj._TipoDeRegra = oDR.Item("TIPO_DE_REGRA")
        Else
            obj._TipoDeRegra = String.Empty
        End If

        If oDR.Item("TIPO_RELACIONAMENTO") IsNot System.DBNull.Value Then
            obj._TipoRelacionamento = oDR.Item("TIPO_RELACIONAMENTO")
        Else
            obj._TipoRelacionamento = String.Empty
        End If

        If oDR.Item("UNIDADEVALOR") IsNot System.DBNull.Value Then
            obj._Unidadevalor = oDR.Item("UNIDADEVALOR")
        Else
            obj._Unidadevalor = String.Empty
        End If


    End Sub

#End Region

#Region "Salva"

    ''' <summary>
    ''' Writes obj to ESCALAS_REGRAS: an INSERT when _CodEscalasRegras has no value, otherwise an
    ''' UPDATE of the row with that key. After an INSERT the generated key is stored back into obj,
    ''' so a second Salva on the same object updates instead of inserting again. Without Trans, it
    ''' opens a connection and its own transaction, commits on success, rolls back on failure and
    ''' always releases the connection. With Trans, the commit, the rollback and the connection stay
    ''' with the caller.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEscalaRegra, Optional ByVal Trans As Object = Nothing)
        Dim Connection As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim ErrException As ApplicationException = Nothing

        Dim bNew As Boolean
        Dim bExternalTrans As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Connection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_REGRASSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            Connection = CType(Trans.Connection, SqlConnection)
        End If

        Try
            ' The internal transaction starts before any command, so the write and the identity
            ' read after it run as one unit.
            If Not bExternalTrans Then Trans = Connection.BeginTransaction()

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = Connection
                oCmd.Transaction = CType(Trans, SqlTransaction)
                sql = New StringBuilder

                With oCmd
                    ' The INSERT lists no COD_ESCALAS_REGRAS column; the database supplies that
                    ' value, which is read back after the insert.
                    If Not obj._CodEscalasRegras.HasValue Then
                        bNew = True
                        sql.Append("INSERT INTO ESCALAS_REGRAS( ")
                        sql.Append(vbTab & "ACAO ")
                        sql.Append(vbTab & ",ATIVO ")
                        sql.Append(vbTab & ",CLASSE ")
                        sql.Append(vbTab & ",DESCRICAO ")
                        sql.Append(vbTab & ",DESCRICAO_ACAO ")
                        sql.Append(vbTab & ",INVERTE_PESO ")
                        sql.Append(vbTab & ",MODULO ")
                        sql.Append(vbTab & ",OPERADOR ")
                        sql.Append(vbTab & ",PARAMETRO ")
                        sql.Append(vbTab & ",REQUERIDO ")
                        sql.Append(vbTab & ",TIPO_DE_DADOS ")
                        sql.Append(vbTab & ",TIPO_DE_REGRA ")
                        sql.Append(vbTab & ",TIPO_RELACIONAMENTO ")
                        sql.Append(vbTab & ",UNIDADEVALOR ")
                        sql.Append(") VALUES ( ")
                        sql.Append(vbTab & "@ACAO ")
                        sql.Append(vbTab & ",@ATIVO ")
                        sql.Append(vbTab & ",@CLASSE ")
                        sql.Append(vbTab & ",@DESCRICAO ")
                        sql.Append(vbTab & ",@DESCRICAO_ACAO ")
                        sql.Append(vbTab & ",@INVERTE_PESO ")
                        sql.Append(vbTab & ",@MODULO ")
                        sql.Append(vbTab & ",@OPERADOR ")
                        sql.Append(vbTab & ",@PARAMETRO ")
                        sql.Append(vbTab & ",@REQUERIDO ")
                        sql.Append(vbTab & ",@TIPO_DE_DADOS ")
                        sql.Append(vbTab & ",@TIPO_DE_REGRA ")
                        sql.Append(vbTab & ",@TIPO_RELACIONAMENTO ")
                        sql.Append(vbTab & ",@UNIDADEVALOR ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE ESCALAS_REGRAS SET ")
                        sql.Append(vbTab & "ACAO = @ACAO ")
                        sql.Append(vbTab & ",ATIVO = @ATIVO ")
                        sql.Append(vbTab & ",CLASSE = @CLASSE ")
                        sql.Append(vbTab & ",DESCRICAO = @DESCRICAO ")
                        sql.Append(vbTab & ",DESCRICAO_ACAO = @DESCRICAO_ACAO ")
                        sql.Append(vbTab & ",INVERTE_PESO = @INVERTE_PESO ")
                        sql.Append(vbTab & ",MODULO = @MODULO ")
                        sql.Append(vbTab & ",OPERADOR = @OPERADOR ")
                        sql.Append(vbTab & ",PARAMETRO = @PARAMETRO ")
                        sql.Append(vbTab & ",REQUERIDO = @REQUERIDO ")
                        sql.Append(vbTab & ",TIPO_DE_DADOS = @TIPO_DE_DADOS ")
                        sql.Append(vbTab & ",TIPO_DE_REGRA = @TIPO_DE_REGRA ")
                        sql.Append(vbTab & ",TIPO_RELACIONAMENTO = @TIPO_RELACIONAMENTO ")
                        sql.Append(vbTab & ",UNIDADEVALOR = @UNIDADEVALOR ")
                        sql.Append("WHERE" & vbTab & "COD_ESCALAS_REGRAS = @COD_ESCALAS_REGRAS ")

                        ' The key parameter is added only on the UPDATE branch, because the INSERT
                        ' text has no @COD_ESCALAS_REGRAS.
                        .Parameters.AddWithValue("@COD_ESCALAS_REGRAS", obj._CodEscalasRegras.Value)
                    End If

                    ' Empty text is stored as NULL rather than as an empty string. The NULL is
                    ' sent through a parameter given an explicit SqlDbType: VarChar for text, Bit
                    ' for the flags.
                    If obj._Acao <> String.Empty Then
                        .Parameters.AddWithValue("@ACAO", obj._Acao)
                    Else
                        .Parameters.Add("@ACAO", SqlDbType.VarChar)
                        .Parameters("@ACAO").Value = DBNull.Value
                    End If

                    ' A flag without a value is sent as a NULL Bit, so an UPDATE clears the column
                    ' rather than leaving it unchanged.
                    If obj._Ativo.HasValue Then
                        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
                    Else
                        .Parameters.Add("@ATIVO", SqlDbType.Bit)
                        .Parameters("@ATIVO").Value = DBNull.Value
                    End If

                    If obj._Classe <> String.Empty Then
                        .Parameters.AddWithValue("@CLASSE", obj._Classe)
                    Else
                        .Parameters.Add("@CLASSE", SqlDbType.VarChar)
                        .Parameters("@CLASSE").Value = DBNull.Value
                    End If

                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If

                    If obj._DescricaoAcao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO_ACAO", obj._DescricaoAcao)
                    Else
                        .Parameters.Add("@DESCRICAO_ACAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO_ACAO").Value = DBNull.Value
                    End If

                    If obj._InvertePeso.HasValue Then
                        .Parameters.AddWithValue("@INVERTE_PESO", obj._InvertePeso.Value)
                    Else
                        .Parameters.Add("@INVERTE_PESO", SqlDbType.Bit)
                        .Parameters("@INVERTE_PESO").Value = DBNull.Value
                    End If

                    If obj._Modulo <> String.Empty Then
                        .Parameters.AddWithValue("@MODULO", obj._Modulo)
                    Else
                        .Parameters.Add("@MODULO", SqlDbType.VarChar)
                        .Parameters("@MODULO").Value = DBNull.Value
                    End If

                    If obj._Operador <> String.Empty Then
                        .Parameters.AddWithValue("@OPERADOR", obj._Operador)
                    Else
                        .Parameters.Add("@OPERADOR", SqlDbType.VarChar)
                        .Parameters("@OPERADOR").Value = DBNull.Value
                    End If

                    If obj._Parametro <> String.Empty Then
                        .Parameters.AddWithValue("@PARAMETRO", obj._Parametro)
                    Else
                        .Parameters.Add("@PARAMETRO", SqlDbType.VarChar)
                        .Parameters("@PARAMETRO").Value = DBNull.Value
                    End If

                    If obj._Requerido.HasValue Then
                        .Parameters.AddWithValue("@REQUERIDO", obj._Requerido.Value)
                    Else
                        .Parameters.Add("@REQUERIDO", SqlDbType.Bit)
                        .Parameters("@REQUERIDO").Value = DBNull.Value
                    End If

                    If obj._TipoDeDados <> String.Empty Then
                        .Parameters.AddWithValue("@TIPO_DE_DADOS", obj._TipoDeDados)
                    Else
                        .Parameters.Add("@TIPO_DE_DADOS", SqlDbType.VarChar)
                        .Parameters("@TIPO_DE_DADOS").Value = DBNull.Value
                    End If

                    If obj._TipoDeRegra <> String.Empty Then
                        .Parameters.AddWithValue("@TIPO_DE_REGRA", obj._TipoDeRegra)
                    Else
                        .Parameters.Add("@TIPO_DE_REGRA", SqlDbType.VarChar)
                        .Parameters("@TIPO_DE_REGRA").Value = DBNull.Value
                    End If

                    If obj._TipoRelacionamento <> String.Empty Then
                        .Parameters.AddWithValue("@TIPO_RELACIONAMENTO", obj._TipoRelacionamento)
                    Else
                        .Parameters.Add("@TIPO_RELACIONAMENTO", SqlDbType.VarChar)
                        .Parameters("@TIPO_RELACIONAMENTO").Value = DBNull.Value
                    End If

                    If obj._Unidadevalor <> String.Empty Then
                        .Parameters.AddWithValue("@UNIDADEVALOR", obj._Unidadevalor)
                    Else
                        .Parameters.Add("@UNIDADEVALOR", SqlDbType.VarChar)
                        .Parameters("@UNIDADEVALOR").Value = DBNull.Value
                    End If


                    .CommandText = sql.ToString
                    ' Zero rows affected means the UPDATE found no row with that key. The internal
                    ' transaction is rolled back here, and Exit Try then skips the commit. It
                    ' leaves the Using, which disposes the command, and runs Finally, which
                    ' releases the connection. The held error is thrown after the Try. With an
                    ' external transaction nothing is rolled back, and the caller simply receives
                    ' the error.
                    If .ExecuteNonQuery = 0 Then
                        ErrException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabESCALAS_REGRASSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' @@IDENTITY is read on the same connection and transaction straight after the
                ' INSERT. The parameters are cleared first because the SELECT text uses none. CInt
                ' converts the numeric scalar. The key is set on obj before the commit, so it
                ' stays set even if the transaction is later rolled back.
                If bNew Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodEscalasRegras = CInt(oCmd.ExecuteScalar())
                End If
            End Using

            ' Reached only after a successful write. Trans is set to Nothing so that the Catch
            ' blocks below leave an already finished transaction alone.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' Duplicate-key errors get their own message, and other SQL errors get the general
            ' save message. In both cases the original exception is kept as InnerException.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ErrException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabESCALAS_REGRASSingular"), String.Empty), ex)
            Else
                ErrException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_REGRASSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' A SqlTransaction that has completed, or whose connection broke, reports
                ' Connection as Nothing. Rollback would then throw and hide the first error, so it
                ' is skipped.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ErrException
        Catch ex As Exception
            ErrException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabESCALAS_REGRASSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ErrException
        Finally
            ' Finally runs on success, on the Exit Try path and on both rethrow paths, so an
            ' internal connection is always released; an external one is left open.
            If Not bExternalTrans Then DBControl.ReleaseDBConnection(Connection)
        End Try

        ' Only the zero-rows path reaches this point with an error, because the Catch blocks throw
        ' directly.
        If Not ErrException Is Nothing Then
            Throw ErrException
        End If

    End Sub
#End Region

#Region "Remove"

    ''' <summary>
    ''' Deletes the row whose key is obj._CodEscalasRegras; obj itself is unchanged and keeps its
    ''' key. The key must have a value, otherwise .Value throws and the call fails with the removal
    ''' message. A key with no matching row is not an error, because the affected count is ignored.
    ''' Transaction handling follows Salva: its own transaction is committed or rolled back when
    ''' Trans is Nothing, and the caller's is left alone otherwise.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEscalaRegra, Optional ByVal Trans As Object = Nothing)
        Dim Connection As SqlClient.SqlConnection = Nothing
        Dim sql As System.Text.StringBuilder
        Dim ErrException As ApplicationException = Nothing

        Dim bExternalTrans As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Connection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabESCALAS_REGRASSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            Connection = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If Not bExternalTrans Then Trans = Connection.BeginTransaction()

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = Connection
                oCmd.Transaction = CType(Trans, SqlTransaction)

                With oCmd
                    sql = New StringBuilder
                    sql.Append("DELETE FROM ESCALAS_REGRAS ")
                    sql.Append("WHERE" & vbTab & "COD_ESCALAS_REGRAS = @COD_ESCALAS_REGRAS ")

                    .Parameters.AddWithValue("@COD_ESCALAS_REGRAS", obj._CodEscalasRegras.Value)

                    .CommandText = sql.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' SQL_POSSUI_DEPENDENCIAS selects its own message, so callers can tell that error
            ' apart from other failures. Every other SQL error gets the general removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ErrException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabESCALAS_REGRASSingular")), ex)
            Else
                ErrException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_REGRASSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            ErrException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabESCALAS_REGRASSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' The Catch blocks here store the error instead of throwing it, so every path after the
        ' connection was obtained reaches this release. The error is thrown only afterwards.
        If Not bExternalTrans Then DBControl.ReleaseDBConnection(Connection)

        If Not ErrException Is Nothing Then
            Throw ErrException
        End If
    End Sub

#End Region

End Class
