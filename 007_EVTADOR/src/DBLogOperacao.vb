' Reads and writes rows of the LOG_OPERACOES table in the DataWarehouse database on behalf of
' BOLogOperacao objects. Carrega, CarregaArray and CarregaDT all start from the column list built
' by SqlSelect. CarregaArray, CarregaDT and Pesquisa narrow it with the WHERE text that
' MontaFiltros builds from a FiltroLogOperacao, and Carrega and CarregaArray map rows back through
' CarregaDR. Salva inserts or updates and Remove deletes, each inside its own transaction unless
' the caller passes one. Each method takes an optional transaction: with it the caller's
' connection is used and left open, and without it a connection is taken from DBControl and
' released before any error reaches the caller.
Imports System.Text
Imports System.Data.SqlClient

Public Class DBLogOperacao

    Friend BOLogOperacao As Object

#Region "CARREGA OBJETO LOG OPERAÇAO"
    ''' <summary>
    ''' Fills the caller's obj with the row whose COD_LO equals CodLo and returns True, or returns
    ''' False and leaves obj untouched when no row matches. obj must already be an instance, because
    ''' CarregaDR writes straight into its fields.
    ''' </summary>
    Shared Function Carrega(ByRef obj As BOLogOperacao, ByVal CodLo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oCon As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim eRet As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bAchou As Boolean = False
        ' Trans is typed Object, so Trans.Connection and the later assignment to oCmd.Transaction
        ' are late-bound at run time. The object passed must expose a Connection usable as a
        ' SqlConnection, as a SqlTransaction does, and that connection stays with the caller.
        If Trans Is Nothing Then
            Try
                ' A connection failure is thrown at once, since nothing has been opened yet that
                ' would need releasing.
                oCon = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException("Log Operação: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oCon = Trans.Connection
        End If
        Try
            sql = New StringBuilder
            sql.Append(SqlSelect)
            ' SqlSelect ends with the alias and a trailing space, so this clause can follow
            ' directly. COD_LO needs no alias here because only one table is in the FROM.
            sql.Append("WHERE  COD_LO = @COD_LO ")
            Using oCmd As SqlCommand = New SqlCommand(sql.ToString, oCon)
                oCmd.Parameters.AddWithValue("@COD_LO", CodLo)
                If Trans IsNot Nothing Then
                    ' SqlClient refuses to run a command on a connection with a pending local
                    ' transaction unless the command is enlisted in it.
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader
                ' COD_LO identifies a single row, so only the first row is read.
                If oDR.Read Then
                    bAchou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The reader is closed and the error kept in eRet rather than thrown, so the
            ' connection release below still runs before the error reaches the caller.
            DBControl.FechaDataReader(oDR)
            eRet = New ApplicationException("Erro durante a carga do Log Operação. ", ex)
        End Try
        ' Only a connection opened by this method is released; a borrowed one stays open for the
        ' transaction's owner.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)
        If eRet IsNot Nothing Then Throw eRet
        Return bAchou
    End Function
#End Region

#Region "CARREGA UM ARRAY DE OBJETOS"
    ''' <summary>
    ''' Returns each row matching Filtro as a new BOLogOperacao, in the order the reader yields
    ''' them. nMaxReg above zero caps the count, while zero or less returns every match. No matching
    ''' rows gives an empty array, not Nothing.
    ''' </summary>
    Shared Function CarregaArray(ByVal Filtro As FiltroLogOperacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOLogOperacao()
        Dim oCon As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim eRet As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim a As New ArrayList
        Dim o As BOLogOperacao
        If Trans Is Nothing Then
            Try
                oCon = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException("Log Operação: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oCon = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect())
                If nMaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' bWhere starts False, so the first filter written opens the WHERE.
                MontaFiltros(Filtro, sql, oCmd, bWhere)
                ' CommandText is set only after MontaFiltros, because the filters append both SQL
                ' text and parameters to this same command.
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oCon
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader
                Do While oDR.Read
                    ' A fresh object per row; reusing a single instance would fill the list with
                    ' references to one object holding the last row.
                    o = New BOLogOperacao
                    CarregaDR(oDR, o)
                    a.Add(o)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            eRet = New ApplicationException("Erro durante a carga do array de Log Operação. ", ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)
        If eRet IsNot Nothing Then
            Throw eRet
        End If
        ' ToArray with the element type builds a typed BOLogOperacao array, which DirectCast then
        ' exposes with its static type.
        Return DirectCast(a.ToArray(GetType(BOLogOperacao)), BOLogOperacao())
    End Function
#End Region

#Region "CARREGA DATA TABLE"
    ''' <summary>
    ''' Runs the same query as CarregaArray but loads the raw rows into a DataTable with the
    ''' SqlSelect columns, without CarregaDR, so NULL columns stay DBNull instead of becoming
    ''' Nothing or String.Empty.
    ''' </summary>
    Shared Function CarregaDT(ByVal Filtro As FiltroLogOperacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim oCon As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim eRet As ApplicationException = Nothing
        Dim odt As New DataTable
        Dim bWhere As Boolean = False
        If Trans Is Nothing Then
            Try
                oCon = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException("Log Operação: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oCon = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect())
                If nMaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sql, oCmd, bWhere)
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oCon
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If
                ' Fill runs the command and loads every row itself; no reader is held here, so the
                ' catch block has none to close.
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(odt)
                oDA.Dispose()
            End Using
        Catch ex As Exception
            eRet = New ApplicationException("Erro durante a carga do data table de Log Operação. ", ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)
        If eRet IsNot Nothing Then
            Throw eRet
        End If
        Return odt
    End Function
#End Region

#Region "MONTA FILTROS DE BUSCA"
    ''' <summary>
    ''' Appends one condition for each filled field of Filtro to sb, joining them with AND, and adds
    ''' the matching parameter to oCmd so values never enter the SQL text. bWhere says whether sb
    ''' already holds a WHERE and is updated for the caller. A Nothing Filtro adds nothing, so the
    ''' query returns all rows.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroLogOperacao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro Is Nothing Then Exit Sub
        With Filtro
            If .CodLo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The alias P comes from SqlSelect and from Pesquisa, which both name
                ' LOG_OPERACOES P; any query passed to this method must use that alias.
                sb.Append("	P.COD_LO = @CodLo ")
                oCmd.Parameters.AddWithValue("@CodLo", .CodLo.Value)
            End If
            If .CodLoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LO >= @CodLoI ")
                oCmd.Parameters.AddWithValue("@CodLoI", .CodLoI.Value)
            End If
            If .CodLoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_LO <= @CodLoF ")
                oCmd.Parameters.AddWithValue("@CodLoF", .CodLoF.Value)
            End If


            If .CodUsuario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Qualifying with P matters here, since Pesquisa joins USUARIOS, which also has a
                ' COD_USUARIO column, and an unqualified name would be ambiguous there.
                sb.Append("	P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", .CodUsuario.Value)
            End If
            If .CodUsuarioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
                oCmd.Parameters.AddWithValue("@CodUsuarioI", .CodUsuarioI.Value)
            End If
            If .CodUsuarioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
                oCmd.Parameters.AddWithValue("@CodUsuarioF", .CodUsuarioF.Value)
            End If

            ' HORARIO comparisons use full date and time values, so the equality filter matches
            ' only rows stored at that exact instant.
            If .Horario.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO = @Horario ")
                oCmd.Parameters.AddWithValue("@Horario", .Horario.Value)
            End If
            If .HorarioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO >= @HorarioI ")
                oCmd.Parameters.AddWithValue("@HorarioI", .HorarioI.Value)
            End If
            If .HorarioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.HORARIO <= @HorarioF ")
                oCmd.Parameters.AddWithValue("@HorarioF", .HorarioF.Value)
            End If

            If .Objeto.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.OBJETO = @Objeto ")
                oCmd.Parameters.AddWithValue("@Objeto", .Objeto.Value)
            End If
            If .ObjetoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.OBJETO >= @ObjetoI ")
                oCmd.Parameters.AddWithValue("@ObjetoI", .ObjetoI.Value)
            End If
            If .ObjetoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.OBJETO <= @ObjetoF ")
                oCmd.Parameters.AddWithValue("@ObjetoF", .ObjetoF.Value)
            End If

            If .ObjetoReferencia.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.OBJETO_REFERENCIA = @ObjetoReferencia ")
                oCmd.Parameters.AddWithValue("@ObjetoReferencia", .ObjetoReferencia.Value)
            End If
            If .ObjetoReferenciaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.OBJETO_REFERENCIA >= @ObjetoReferenciaI ")
                oCmd.Parameters.AddWithValue("@ObjetoReferenciaI", .ObjetoReferenciaI.Value)
            End If
            If .ObjetoReferenciaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.OBJETO_REFERENCIA <= @ObjetoReferenciaF ")
                oCmd.Parameters.AddWithValue("@ObjetoReferenciaF", .ObjetoReferenciaF.Value)
            End If

            If .Operacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.OPERACAO = @Operacao ")
                oCmd.Parameters.AddWithValue("@Operacao", .Operacao.Value)
            End If
            If .OperacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.OPERACAO >= @OperacaoI ")
                oCmd.Parameters.AddWithValue("@OperacaoI", .OperacaoI.Value)
            End If
            If .OperacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.OPERACAO <= @OperacaoF ")
                oCmd.Parameters.AddWithValue("@OperacaoF", .OperacaoF.Value)
            End If

            If .Pk.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PK = @Pk ")
                oCmd.Parameters.AddWithValue("@Pk", .Pk.Value)
            End If
            If .PkI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PK >= @PkI ")
                oCmd.Parameters.AddWithValue("@PkI", .PkI.Value)
            End If
            If .PkF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PK <= @PkF ")
                oCmd.Parameters.AddWithValue("@PkF", .PkF.Value)
            End If

            If .PkReferencia.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PK_REFERENCIA = @PkReferencia ")
                oCmd.Parameters.AddWithValue("@PkReferencia", .PkReferencia.Value)
            End If
            If .PkReferenciaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PK_REFERENCIA >= @PkReferenciaI ")
                oCmd.Parameters.AddWithValue("@PkReferenciaI", .PkReferenciaI.Value)
            End If
            If .PkReferenciaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PK_REFERENCIA <= @PkReferenciaF ")
                oCmd.Parameters.AddWithValue("@PkReferenciaF", .PkReferenciaF.Value)
            End If

            ' VB string comparison treats Nothing as empty, so a Nothing or empty Texto adds no
            ' condition. The value goes to LIKE unchanged: the caller supplies any % or _
            ' wildcards, and without them the whole text must match.
            If .Texto <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TEXTO LIKE @Texto ")
                oCmd.Parameters.AddWithValue("@Texto", .Texto)
            End If

            ' QQObjeto matches a row where the object appears on either side, as OBJETO or as
            ' OBJETO_REFERENCIA. QQPk narrows each side to the same object and key pair; set
            ' without QQObjeto it is ignored.
            If .QQObjeto.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If .QQPk.HasValue Then
                    ' The outer parentheses keep the OR inside this single condition, so it still
                    ' combines with the other filters by AND.
                    sb.Append("	(( P.objeto = @QQObjeto AND P.pk = @QQPk ) OR ")
                    sb.Append("	( P.objeto_referencia = @QQObjeto AND P.pk_referencia = @QQPk )) ")
                    ' @QQObjeto appears twice in the text but is added once; one parameter serves
                    ' every reference to its name.
                    oCmd.Parameters.AddWithValue("@QQObjeto", .QQObjeto.Value)
                    oCmd.Parameters.AddWithValue("@QQPk", .QQPk.Value)
                Else
                    sb.Append("	( P.objeto = @QQObjeto OR P.objeto_referencia = @QQObjeto ) ")
                    oCmd.Parameters.AddWithValue("@QQObjeto", .QQObjeto.Value)
                End If
            End If
        End With
    End Sub
#End Region

#Region "SQL SELECT"
    ''' <summary>
    ''' Gives the shared column list and the FROM with alias P, ending in a space so callers can
    ''' append a WHERE or filter text directly. CarregaDR reads these columns by name, so each one
    ''' it reads must stay in this list.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sql As New StringBuilder
        sql.Append("SELECT	COD_LO ")
        sql.Append("	,COD_USUARIO ")
        sql.Append("	,HORARIO ")
        sql.Append("	,OBJETO ")
        sql.Append("	,OBJETO_REFERENCIA ")
        sql.Append("	,OPERACAO ")
        sql.Append("	,PK ")
        sql.Append("	,PK_REFERENCIA ")
        sql.Append("	,TEXTO ")
        sql.Append("FROM	LOG_OPERACOES P ")
        Return sql.ToString()
    End Function
#End Region

#Region "CARREGA DO DR"
    ''' <summary>
    ''' Copies one reader row into obj's fields. A NULL column becomes Nothing in the nullable
    ''' fields and String.Empty in Texto, so a loaded object never holds DBNull. DirectCast needs
    ''' the boxed value to be exactly Integer, or DateTime for HORARIO; a column of any other type
    ''' throws InvalidCastException here.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOLogOperacao)
        If oDR("COD_LO") IsNot DBNull.Value Then
            obj._CodLo = DirectCast(oDR("COD_LO"), Integer?)
        Else
            obj._CodLo = Nothing
        End If
        If oDR("COD_USUARIO") IsNot DBNull.Value Then
            obj._CodUsuario = DirectCast(oDR("COD_USUARIO"), Integer?)
        Else
            obj._CodUsuario = Nothing
        End If
        If oDR("HORARIO") IsNot DBNull.Value Then
            obj._Horario = DirectCast(oDR("HORARIO"), DateTime?)
        Else
            obj._Horario = Nothing
        End If
        If oDR("OBJETO") IsNot DBNull.Value Then
            obj._Objeto = DirectCast(oDR("OBJETO"), Integer?)
        Else
            obj._Objeto = Nothing
        End If
        If oDR("OBJETO_REFERENCIA") IsNot DBNull.Value Then
            obj._ObjetoReferencia = DirectCast(oDR("OBJETO_REFERENCIA"), Integer?)
        Else
            obj._ObjetoReferencia = Nothing
        End If
        If oDR("OPERACAO") IsNot DBNull.Value Then
            obj._Operacao = DirectCast(oDR("OPERACAO"), Integer?)
        Else
            obj._Operacao = Nothing
        End If
        If oDR("PK") IsNot DBNull.Value Then
            obj._Pk = DirectCast(oDR("PK"), Integer?)
        Else
            obj._Pk = Nothing
        End If
        If oDR("PK_REFERENCIA") IsNot DBNull.Value Then
            obj._PkReferencia = DirectCast(oDR("PK_REFERENCIA"), Integer?)
        Else
            obj._PkReferencia = Nothing
        End If
        If oDR("TEXTO") IsNot DBNull.Value Then
            ' A NULL text loads as String.Empty, and Salva writes String.Empty back as NULL, so
            ' both directions agree.
            obj._Texto = CType(oDR("TEXTO"), String)
        Else
            obj._Texto = String.Empty
        End If
    End Sub
#End Region

#Region "SALVA OBJETO LOG OPERAÇAO"
    ''' <summary>
    ''' Inserts obj when _CodLo has no value and then stores the new identity in _CodLo; otherwise
    ''' updates the row with that COD_LO. HORARIO always takes the server's GETDATE() on both paths,
    ''' so obj._Horario is neither written nor refreshed. Without Trans the work runs in a
    ''' transaction begun and committed here; with Trans the caller commits or rolls back.
    ''' </summary>
    Shared Sub Salva(ByRef obj As BOLogOperacao, Optional ByVal Trans As Object = Nothing)
        ' Records that this call took the INSERT path, so the Finally block knows to clear an
        ' identity assigned before a failure.
        Dim insertPK As Boolean = False
        Dim oCon As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim eRet As ApplicationException = Nothing
        Dim UseExtTrans As Boolean
        If Trans Is Nothing Then
            UseExtTrans = False
            Try
                oCon = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException("Log Operação: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            UseExtTrans = True
            oCon = Trans.Connection
        End If
        Try
            If UseExtTrans = False Then
                ' The INSERT and the identity read run in this one transaction, so a failure
                ' between them also rolls back the inserted row.
                Trans = oCon.BeginTransaction
            End If
            Using oCmd As New SqlCommand
                oCmd.Connection = oCon
                oCmd.Transaction = Trans
                sql = New StringBuilder
                With oCmd
                    If Not obj._CodLo.HasValue Then
                        insertPK = True
                        sql.Append("INSERT INTO LOG_OPERACOES( ")
                        sql.Append("	COD_USUARIO ")
                        sql.Append("	,HORARIO ")
                        sql.Append("	,OBJETO ")
                        sql.Append("	,OBJETO_REFERENCIA ")
                        sql.Append("	,OPERACAO ")
                        sql.Append("	,PK ")
                        sql.Append("	,PK_REFERENCIA ")
                        sql.Append("	,TEXTO ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@COD_USUARIO ")
                        sql.Append("	,GETDATE() ")
                        sql.Append("	,@OBJETO ")
                        sql.Append("	,@OBJETO_REFERENCIA ")
                        sql.Append("	,@OPERACAO ")
                        sql.Append("	,@PK ")
                        sql.Append("	,@PK_REFERENCIA ")
                        sql.Append("	,@TEXTO ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE LOG_OPERACOES SET ")
                        sql.Append("	COD_USUARIO = @COD_USUARIO ")
                        sql.Append("	,HORARIO = GETDATE() ")
                        sql.Append("	,OBJETO = @OBJETO ")
                        sql.Append("	,OBJETO_REFERENCIA = @OBJETO_REFERENCIA ")
                        sql.Append("	,OPERACAO = @OPERACAO ")
                        sql.Append("	,PK = @PK ")
                        sql.Append("	,PK_REFERENCIA = @PK_REFERENCIA ")
                        sql.Append("	,TEXTO = @TEXTO ")
                        sql.Append("WHERE	COD_LO = @COD_LO ")
                        .Parameters.AddWithValue("@COD_LO", obj._CodLo.Value)
                    End If
                    ' A missing value is added with an explicit SqlDbType and DBNull, so the
                    ' parameter carries the column's type instead of one inferred from DBNull.
                    If obj._CodUsuario.HasValue Then
                        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                        .Parameters("@COD_USUARIO").Value = DBNull.Value
                    End If
                    If obj._Objeto.HasValue Then
                        .Parameters.AddWithValue("@OBJETO", obj._Objeto.Value)
                    Else
                        .Parameters.Add("@OBJETO", SqlDbType.Int)
                        .Parameters("@OBJETO").Value = DBNull.Value
                    End If
                    If obj._ObjetoReferencia.HasValue Then
                        .Parameters.AddWithValue("@OBJETO_REFERENCIA", obj._ObjetoReferencia.Value)
                    Else
                        .Parameters.Add("@OBJETO_REFERENCIA", SqlDbType.Int)
                        .Parameters("@OBJETO_REFERENCIA").Value = DBNull.Value
                    End If
                    If obj._Operacao.HasValue Then
                        .Parameters.AddWithValue("@OPERACAO", obj._Operacao.Value)
                    Else
                        .Parameters.Add("@OPERACAO", SqlDbType.Int)
                        .Parameters("@OPERACAO").Value = DBNull.Value
                    End If
                    If obj._Pk.HasValue Then
                        .Parameters.AddWithValue("@PK", obj._Pk.Value)
                    Else
                        .Parameters.Add("@PK", SqlDbType.Int)
                        .Parameters("@PK").Value = DBNull.Value
                    End If
                    If obj._PkReferencia.HasValue Then
                        .Parameters.AddWithValue("@PK_REFERENCIA", obj._PkReferencia.Value)
                    Else
                        .Parameters.Add("@PK_REFERENCIA", SqlDbType.Int)
                        .Parameters("@PK_REFERENCIA").Value = DBNull.Value
                    End If
                    ' An empty or Nothing Texto is stored as NULL, with the parameter typed as
                    ' Text.
                    If obj._Texto <> String.Empty Then
                        .Parameters.AddWithValue("@TEXTO", obj._Texto)
                    Else
                        .Parameters.Add("@TEXTO", SqlDbType.Text)
                        .Parameters("@TEXTO").Value = DBNull.Value
                    End If
                    .CommandText = sql.ToString
                    ' Zero affected rows on the UPDATE path means no row with that COD_LO exists
                    ' any more. The error is kept in eRet, a locally owned transaction is rolled
                    ' back, and Exit Try skips the identity read and the commit; the Finally block
                    ' still releases the connection and the last line throws.
                    If .ExecuteNonQuery = 0 Then
                        eRet = New ApplicationException("Este Log Operação foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                        If UseExtTrans = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With
                If insertPK Then
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction right after the
                    ' INSERT; it holds the last identity value generated in this session, in any
                    ' scope.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' With an external transaction this key becomes permanent only once the caller
                    ' commits.
                    obj._CodLo = CInt(oCmd.ExecuteScalar)
                End If
            End Using
            If UseExtTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' The duplicate-key error numbers get their own message; every other SQL error gets
            ' the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                eRet = New ApplicationException("Este log operação já está cadastrado no sistema. ", ex)
            Else
                eRet = New ApplicationException("Erro durante a gravação do log operação. ", ex)
            End If
            If UseExtTrans = False AndAlso Trans IsNot Nothing Then
                ' A transaction whose Connection is Nothing has already ended, and calling
                ' Rollback on it would throw and hide the original error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from a Catch still runs the Finally block first, so the connection is
            ' released and _CodLo reset before the caller sees the error.
            Throw eRet
        Catch ex As Exception
            eRet = New ApplicationException("Erro durante a gravação do log operação. ", ex)
            If UseExtTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw eRet
        Finally
            ' Clearing the identity on failure leaves obj marked as new, so a later Salva tries
            ' the INSERT again instead of updating a row that was rolled back.
            If insertPK AndAlso eRet IsNot Nothing Then obj._CodLo = Nothing
            If UseExtTrans = False Then DBControl.ReleaseDBConnection(oCon)
        End Try
        ' Reached with an error only through Exit Try; the catch blocks throw on their own.
        If eRet IsNot Nothing Then Throw eRet
    End Sub
#End Region

#Region "APAGA OBJETO LOG OPERAÇAO"
    ''' <summary>
    ''' Deletes the row whose COD_LO equals obj._CodLo, in its own transaction unless Trans is
    ''' given. Reading .Value of an empty _CodLo throws, and that surfaces as the generic removal
    ''' error. The affected-row count is not checked, so a key that matches no row deletes nothing
    ''' and raises no error.
    ''' </summary>
    Shared Sub Remove(ByRef obj As BOLogOperacao, Optional ByVal Trans As Object = Nothing)
        Dim oCon As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim eRet As ApplicationException = Nothing
        Dim UseExtTrans As Boolean
        If Trans Is Nothing Then
            UseExtTrans = False
            Try
                oCon = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException("Log Operação: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            UseExtTrans = True
            oCon = Trans.Connection
        End If

        Try
            If UseExtTrans = False Then
                Trans = oCon.BeginTransaction
            End If
            Using oCmd As New SqlCommand
                oCmd.Connection = oCon
                oCmd.Transaction = Trans
                With oCmd
                    sql = New StringBuilder
                    sql.Append("DELETE FROM LOG_OPERACOES ")
                    sql.Append("WHERE	COD_LO = @COD_LO ")
                    .Parameters.AddWithValue("@COD_LO", obj._CodLo.Value)
                    .CommandText = sql.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            If UseExtTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' SQL_POSSUI_DEPENDENCIAS marks a delete blocked by rows that still refer to this one;
            ' it gets a message of its own.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                eRet = New ApplicationException("Este log operação não pode ser removido porque outros objetos dependem dele.", ex)
            Else
                eRet = New ApplicationException("Erro durante a remoção do log operação. ", ex)
            End If
            If UseExtTrans = False AndAlso Trans IsNot Nothing Then
                ' The rollback is wrapped so that a failing rollback cannot replace the error
                ' already kept in eRet.
                Try
                    Trans.Rollback()
                Catch
                End Try
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            eRet = New ApplicationException("Erro durante a remoção do log operação. ", ex)
            If UseExtTrans = False AndAlso Trans IsNot Nothing Then
                Try
                    Trans.Rollback()
                Catch
                End Try
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Errors are held in eRet instead of thrown from the catch blocks, so this release always
        ' runs before the throw below.
        If UseExtTrans = False Then DBControl.ReleaseDBConnection(oCon)
        If eRet IsNot Nothing Then Throw eRet
    End Sub
#End Region

#Region "PESQUISA : Retorna coluções de objetos de acordo com o filtro fornecido"

    ''' <summary>
    ''' Works like CarregaDT but adds a USUARIO column holding the login from USUARIOS and sorts by
    ''' HORARIO, then COD_LO. The LEFT OUTER JOIN keeps log rows whose user is NULL or missing from
    ''' USUARIOS, and ISNULL shows those as "&lt;Desconhecido&gt;".
    ''' </summary>
    Shared Function Pesquisa(ByVal Filtro As FiltroLogOperacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim oCon As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim eRet As ApplicationException = Nothing
        Dim odt As New DataTable
        Dim bWhere As Boolean = False
        If Trans Is Nothing Then
            Try
                oCon = DBControl.GetDBConnection(eDatabases.DataWarehouse)
            Catch ex As Exception
                Throw New ApplicationException("Log: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oCon = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append("SELECT ")
                ' Example: nMaxReg = 50 gives "SELECT TOP 50  P.COD_LO ...". Since ORDER BY is in
                ' the same query, TOP keeps the 50 earliest entries by HORARIO, with COD_LO
                ' breaking ties.
                If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sql.Append(" P.COD_LO")
                sql.Append(" ,P.COD_USUARIO ")
                sql.Append(" ,P.OPERACAO ")
                sql.Append(" ,P.OBJETO ")
                sql.Append(" ,P.OBJETO_REFERENCIA ")

                sql.Append(" ,P.HORARIO ")
                sql.Append(" ,P.PK ")
                sql.Append(" ,P.PK_REFERENCIA ")
                sql.Append(" ,P.TEXTO ")

                sql.Append(" ,ISNULL(U.LOGIN,'<Desconhecido>') AS USUARIO ")

                sql.Append(" FROM    LOG_OPERACOES P ")
                sql.Append("     LEFT OUTER JOIN  USUARIOS U  ON P.COD_USUARIO = U.COD_USUARIO ")


                ' The filters go after the join and before ORDER BY; bWhere is still False because
                ' the base text holds no WHERE.
                MontaFiltros(Filtro, sql, oCmd, bWhere)
                sql.Append(" ORDER BY P.HORARIO, P.COD_LO ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oCon

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(odt)
                oDA.Dispose()
            End Using
        Catch ex As Exception
            eRet = New ApplicationException("Erro durante a carga do data table de Log. ", ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCon)
        If eRet IsNot Nothing Then
            Throw eRet
        End If
        Return odt
    End Function
#End Region
End Class
