' Reads and writes rows of the BASES table as BOBase objects, and keeps a second BASES table,
' named through DBControl.UserDW, in step on saves and deletes. Each loading or writing method
' either gets its own connection from DBControl and releases it at the end, or works on the
' Connection of a transaction the caller passes in and leaves it open. Queries start from
' SqlSelect, take their WHERE clauses from MontaFiltros, and turn each row into a BOBase through
' CarregaDR, while Salva binds values through ParametrosSqlCommand. Failures are rethrown as
' ApplicationException with texts from ML.Valor, and the shared name cache is cleared after each
' successful Salva or Remove.
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia
Imports TeldeRex

''' <summary>
''' All members are Shared, so the only state kept between calls is Cache.
''' </summary>
Public Class DBBase


    ''' <summary>
    ''' Armazena as Bases carregadas do banco de dados
    ''' </summary>
    Public Shared Cache As Dictionary(Of Integer, BOBase) = Nothing

    ''' <summary>
    ''' Returns a base's name from a shared cache that is filled on first use with every base, since
    ''' the filter is empty. An unknown code makes the dictionary indexer throw
    ''' KeyNotFoundException. Salva and Remove reset Cache, so the next call reloads it.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Cod_Base As Integer) As String
        If Cache Is Nothing Then
            ' A new filter with no field set makes MontaFiltros add no condition, so the whole
            ' table is read.
            Dim oCol As Array = CarregaArray(New FiltroBase)
            Dim oCache As New Dictionary(Of Integer, BOBase)
            ' With no rows, LBound is 0 and UBound is -1, so the loop does not run and Cache
            ' becomes an empty dictionary; every later lookup then throws until Salva or Remove
            ' clears it.
            For i As Integer = LBound(oCol) To UBound(oCol)
                Dim obj As BOBase = oCol(i)
                ' A row with no COD_BASE throws on .Value, and a repeated code throws in Add.
                ' Either way Cache is left as Nothing.
                oCache.Add(obj.CodBase.Value, obj)
            Next
            ' Cache is set only after every row was added, so a load that throws halfway never
            ' publishes a partial dictionary.
            Cache = oCache
            ' The second call finds Cache set and takes the Else branch, so the recursion is one
            ' level deep.
            Return Valor2Texto(Cod_Base)
        Else
            Return Cache(Cod_Base).Nome
        End If
    End Function

    ''' <summary>
    ''' Returns one BOBase per row matching the filter, in the order the server returns them, since
    ''' no ORDER BY is added. nMaxReg above 0 limits the count with TOP; 0 or a negative value
    ''' returns every match. A connection failure is thrown at once, while a query failure is kept
    ''' until the connection is released.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroBase, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOBase()
        Dim DBConnection As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim al As New ArrayList()
        Dim oObj As BOBase
        If Trans Is Nothing Then
            Try
                ' Loads always go to eDatabases.Producao here, whereas Carrega, CarregaAK1, Salva
                ' and Remove use the object's CurrentDB.
                DBConnection = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                                                             ML.Valor("TabBASESSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so .Connection and the later assignment to oCmd.Transaction
            ' are resolved at run time; the caller must pass an object with a Connection property,
            ' such as a SqlTransaction.
            DBConnection = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand()
                sql = New StringBuilder
                sql.Append(SqlSelect)
                ' Replace changes every "SELECT" in the builder, which at this point holds only
                ' SqlSelect with its single SELECT; nMaxReg = 50 gives "SELECT TOP
                ' 50\tP.COD_BAIRRO ...". It must run before MontaFiltros, whose city, state and
                ' country subqueries also contain SELECT and would get a TOP as well.
                If nMaxReg > 0 Then _
                sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                ' bWhere starts False, so the first condition MontaFiltros adds opens the WHERE
                ' clause and the rest are joined with AND.
                MontaFiltros(Filtro, sql, oCmd, bWhere)
                oCmd.CommandText = sql.ToString
                oCmd.Connection = DBConnection
                ' SqlClient refuses to run a command on a connection with a pending transaction
                ' unless the command is enlisted in that same transaction.
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDr = oCmd.ExecuteReader
                While oDr.Read
                    oObj = New BOBase
                    CarregaDR(oDr, oObj)
                    al.Add(oObj)
                End While
                ' Closing and clearing the reader here leaves nothing for the catch block to close
                ' once the rows are read.
                oDr.Close()
                oDr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDr)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"),
                                                             ML.Valor("TabBASESSingular")), ex)
        End Try
        ' Only a connection obtained in this method is released; a caller's transaction keeps its
        ' connection.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(DBConnection)
        If oExcept IsNot Nothing Then Throw oExcept
        ' An empty result gives a zero-length array, not Nothing.
        Return CType(al.ToArray(GetType(BOBase)), BOBase())
    End Function

    ''' <summary>
    ''' Fills the caller's obj in place from the row with this COD_BASE on obj.CurrentDB and returns
    ''' True; when no row matches it returns False and obj is left unchanged.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOBase, ByVal CodBase As Integer,
    Optional ByVal Trans As Object = Nothing) As Boolean
        Dim DBConnection As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDr As SqlDataReader = Nothing
        Dim bResult As Boolean = False
        If Trans Is Nothing Then
            Try
                DBConnection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                                                             ML.Valor("TabBASESSingular")), ex)
            End Try
        Else
            DBConnection = Trans.Connection
        End If
        Try
            sql = New StringBuilder
            sql.Append(SqlSelect)
            ' SqlSelect ends with "BASES P " and a trailing space, so the appended clause stays
            ' separated; COD_BASE needs no alias because only one table is in the FROM.
            sql.Append("WHERE  COD_BASE = @COD_BASE ")
            Using oCmd As New SqlCommand(sql.ToString, DBConnection)
                oCmd.Parameters.AddWithValue("@COD_BASE", CodBase)
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDr = oCmd.ExecuteReader
                ' Only the first row is read, so any further matching rows are ignored.
                If oDr.Read Then
                    bResult = True
                    CarregaDR(oDr, obj)
                End If
                oDr.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDr)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"),
                                                             ML.Valor("TabBASESSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(DBConnection)
        If oExcept IsNot Nothing Then Throw oExcept
        Return bResult
    End Function

    ''' <summary>
    ''' Works like Carrega but looks the base up by NOME on obj.CurrentDB, and reads only
    ''' the first matching row. It is declared without a return type, so the Boolean comes back as
    ''' Object.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOBase, ByVal Nome As String,
    Optional ByVal Trans As Object = Nothing)
        Dim DBConnection As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDr As SqlDataReader = Nothing
        Dim bResult As Boolean = False
        If Trans Is Nothing Then
            Try
                DBConnection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                ML.Valor("TabBASESSingular")), ex)
            End Try
        Else
            DBConnection = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect)
                ' Here the name must match exactly, whereas a FiltroBase.Nome is applied by
                ' MontaFiltros with LIKE.
                sql.Append("WHERE  NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)
                oCmd.CommandText = sql.ToString
                oCmd.Connection = DBConnection
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDr = oCmd.ExecuteReader
                If oDr.Read Then
                    bResult = True
                    CarregaDR(oDr, obj)
                End If
                oDr.Close()
                oDr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDr)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"),
                                                             ML.Valor("TabBASESSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(DBConnection)
        If oExcept IsNot Nothing Then Throw oExcept
        Return bResult
    End Function
    ''' <summary>
    ''' Replaces the items of oList with one ListItem per base, showing NOME and carrying COD_BASE
    ''' as a string, sorted by name and leaving out every code found among oExceptionList's items.
    ''' Both lists are typed Object and are reached at run time through their Items property.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroBase, ByVal oExceptionList As Object,
                                             Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim DBConnection As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        If Trans Is Nothing Then
            Try
                DBConnection = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                                                             ML.Valor("TabBASESSingular")), ex)
            End Try
        Else
            DBConnection = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                ' This query selects only the two list columns, but it keeps the alias P so the P.
                ' prefixed conditions from MontaFiltros still resolve; TOP is written in directly,
                ' so no Replace is needed.
                sql.Append("SELECT	")
                If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sql.Append("COD_BASE, NOME ")
                sql.Append("FROM	BASES AS P ")
                MontaFiltros(Filtro, sql, oCmd, bWhere)
                ' AndAlso stops at a Nothing list before its Items is read, and an empty list adds
                ' no NOT IN clause.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    ' Each excluded value gets its own numbered parameter; three items give "
                    ' COD_BASE NOT IN ( @Exc0,@Exc1,@Exc2 ) ".
                    sql.Append(" COD_BASE NOT IN ( ")
                    Dim sb As New StringBuilder
                    Dim nExc As Integer = 0
                    For Each item As SyleNia.ListItem In oExceptionList.Items
                        If sb.Length > 0 Then sb.Append(",")
                        sb.AppendFormat("@Exc{0}", nExc)
                        oCmd.Parameters.AddWithValue("@Exc" & nExc.ToString, item.Value)
                        nExc += 1
                    Next
                    sql.Append(sb.ToString)
                    sql.Append(" ) ")
                End If
                ' Column 2 of the select list is NOME, so the list comes back sorted by name.
                sql.Append("ORDER BY 2 ")
                oCmd.CommandText = sql.ToString
                oCmd.Connection = DBConnection
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDr = oCmd.ExecuteReader

                ' The list is cleared only after the query has run, so a query error leaves the
                ' old items; an error while reading leaves the items added so far.
                oList.Items.Clear()
                While oDr.Read
                    ' Column 1 (NOME) becomes the item's text and column 0 (COD_BASE), converted
                    ' to String, its value.
                    oList.Items.Add(New SyleNia.ListItem(CType(oDr(1), String), CType(oDr(0), String)))
                End While
                oDr.Close()
                oDr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDr)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"),
                                                             ML.Valor("TabBASESPlural")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(DBConnection)
        If oExcept IsNot Nothing Then Throw oExcept
    End Sub
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroBase, ByRef sb As StringBuilder,
                                      ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' A Nothing filter adds nothing, and the query returns every row.
        If Filtro Is Nothing Then Exit Sub
        If Filtro.CodBairro IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_BAIRRO = @CodBairro ")
            oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro)
        End If
        If Filtro.CodBairroI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_BAIRRO >= @CodBairroI ")
            oCmd.Parameters.AddWithValue("@CodBairroI", Filtro.CodBairroI)
        End If
        If Filtro.CodBairroF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_BAIRRO <= @CodBairroF ")
            oCmd.Parameters.AddWithValue("@CodBairroF", Filtro.CodBairroF)
        End If
        If Filtro.CodBase IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_BASE = @CodBase ")
            oCmd.Parameters.AddWithValue("@CodBase", Filtro.CodBase)
        End If
        If Filtro.CodBaseI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_BASE >= @CodBaseI ")
            oCmd.Parameters.AddWithValue("@CodBaseI", Filtro.CodBaseI)
        End If
        If Filtro.CodBaseF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_BASE <= @CodBaseF ")
            oCmd.Parameters.AddWithValue("@CodBaseF", Filtro.CodBaseF)
        End If
        If Filtro.CodRegiao IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_REGIAO = @CodRegiao ")
            oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao)
        End If
        If Filtro.CodRegiaoI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_REGIAO >= @CodRegiaoI ")
            oCmd.Parameters.AddWithValue("@CodRegiaoI", Filtro.CodRegiaoI)
        End If
        If Filtro.CodRegiaoF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_REGIAO <= @CodRegiaoF ")
            oCmd.Parameters.AddWithValue("@CodRegiaoF", Filtro.CodRegiaoF)
        End If
        ' In Visual Basic, a Nothing string also compares equal to String.Empty, so an unset text
        ' field adds no condition.
        If Filtro.Endereco <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The value goes to LIKE as given, with no wildcards added; the caller supplies any %
            ' for a partial match.
            sb.Append("	P.ENDERECO LIKE @Endereco ")
            oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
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
        If Filtro.Numeral <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.NUMERAL LIKE @Numeral ")
            oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
        End If
        If Filtro.Timestamp IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The value is written into the text instead of bound as a parameter, and keeps only
            ' rows whose TSTAMP, read as INT, is greater than it.
            sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
        End If
        If Filtro.InfoGPS IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' True gives "P.INFO_GPS IS NOT NULL" and False gives "P.INFO_GPS IS  NULL".
            sb.AppendFormat(" P.INFO_GPS IS {0} NULL  ", IIf(Filtro.InfoGPS, "NOT", ""))
        End If
        If Filtro.Ativo IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ATIVO = @Ativo ")
            oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo)
        End If
        If Filtro.CodCidade IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' City, state and country are not columns of BASES, so these three filters go through
            ' COD_BAIRRO: BAIRROS to CIDADES to ESTADOS.
            sb.Append("	P.COD_BAIRRO IN (SELECT COD_BAIRRO FROM BAIRROS WHERE COD_CIDADE = @CodCidade) ")
            oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade)
        End If
        If Filtro.CodEstado IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(" P.COD_BAIRRO IN (SELECT L.COD_BAIRRO FROM BAIRROS L INNER JOIN CIDADES C ON L.COD_CIDADE = C.COD_CIDADE WHERE C.COD_ESTADO = @CodEstado) ")
            oCmd.Parameters.AddWithValue("@CodEstado", Filtro.CodEstado)
        End If
        If Filtro.CodPais IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("P.COD_BAIRRO IN (SELECT L.COD_BAIRRO FROM BAIRROS L INNER JOIN CIDADES C ON L.COD_CIDADE = C.COD_CIDADE INNER JOIN ESTADOS E ON C.COD_ESTADO = E.COD_ESTADO WHERE E.COD_PAIS = @CodPais) ")
            oCmd.Parameters.AddWithValue("@CodPais", Filtro.CodPais)
        End If
    End Sub

    ''' <summary>
    ''' Every loader here that maps rows to BOBase builds on this text: it holds SELECT once, which
    ''' the TOP replacement needs, and ends with "FROM\tBASES P " plus a space so a WHERE or ORDER
    ''' BY can follow.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT	P.COD_BAIRRO ")
        sb.Append("	,P.COD_BASE ")
        sb.Append("	,P.COD_REGIAO ")
        sb.Append("	,P.ENDERECO ")
        sb.Append("	,P.NOME ")
        sb.Append("	,P.NUMERAL ")
        sb.Append("	,P.INFO_GPS ")
        sb.Append("	,P.ATIVO ")
        ' TSTAMP is cast to INT and keeps its name, so CarregaDR can read it as Integer and Salva
        ' can compare it in the same INT form.
        sb.Append("	,CAST(P.TSTAMP AS INT) AS [TSTAMP] ")
        sb.Append("FROM	BASES P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Reads columns by name, so their order in SqlSelect does not matter, but each name read here
    ''' must be selected. NULL becomes Nothing for the nullable fields and String.Empty for text
    ''' fields, which ParametrosSqlCommand turns back into NULL when saving.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOBase)
        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = DirectCast(oDR("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_BASE") IsNot DBNull.Value Then
            obj._CodBase = DirectCast(oDR("COD_BASE"), Integer?)
        Else
            obj._CodBase = Nothing
        End If
        If oDR("COD_REGIAO") IsNot DBNull.Value Then
            obj._CodRegiao = DirectCast(oDR("COD_REGIAO"), Integer?)
        Else
            obj._CodRegiao = Nothing
        End If
        If oDR("ENDERECO") IsNot DBNull.Value Then
            obj._Endereco = CType(oDR("ENDERECO"), String)
        Else
            obj._Endereco = String.Empty
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If
        If oDR("NUMERAL") IsNot DBNull.Value Then
            obj._Numeral = CType(oDR("NUMERAL"), String)
        Else
            obj._Numeral = String.Empty
        End If
        If oDR("COD_BAIRRO") IsNot DBNull.Value Then
            obj._CodBairro = DirectCast(oDR("COD_BAIRRO"), Integer?)
        Else
            obj._CodBairro = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
        If oDR("INFO_GPS") IsNot DBNull.Value Then
            ' INFO_GPS is stored as text and is turned into a BOInfoGPS by BOInfoGPS.Deserialize.
            obj._InfoGPS = BOInfoGPS.Deserialize(CStr(oDR("INFO_GPS")))
        Else
            obj._InfoGPS = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs the same query as CarregaArray, sorted by name, and returns the rows as a DataTable
    ''' whose columns are those of SqlSelect.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroBase, Optional ByVal nMaxReg As Integer = 0,
    Optional ByVal Trans As Object = Nothing) As DataTable
        Dim DBConnection As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim odt As New DataTable
        If Trans Is Nothing Then
            Try
                DBConnection = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                                                             ML.Valor("TabBASESSingular")), ex)
            End Try
        Else
            DBConnection = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect)
                ' As in CarregaArray, TOP is put in before MontaFiltros adds subqueries containing
                ' SELECT.
                If nMaxReg > 0 Then _
                sql.Replace("SELECT", String.Format("SELECT TOP {0} ", nMaxReg.ToString))
                MontaFiltros(Filtro, sql, oCmd, bWhere)
                sql.Append(" ORDER BY P.NOME ")
                oCmd.CommandText = sql.ToString
                oCmd.Connection = DBConnection
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                odt = New DataTable
                Dim od As New SqlDataAdapter(oCmd)
                ' Fill opens a closed connection itself and closes it again, and leaves an already
                ' open one open.
                od.Fill(odt)
                od.Dispose()
            End Using
        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"),
                                                             ML.Valor("TabBASESSingular")), ex)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(DBConnection)
        If oExcept IsNot Nothing Then Throw oExcept
        Return odt
    End Function

    ''' <summary>
    ''' Inserts obj when it has no code, or when SaveAs is set; otherwise updates the row with its
    ''' code, only if its TSTAMP has not changed since obj was loaded. Unless the connected database
    ''' name contains "DW", the same values are then written to the DBControl.UserDW table and
    ''' obj._Tstamp is refreshed. Everything runs in one transaction, committed here only if this
    ''' method began it.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOBase, Optional ByVal Trans As Object = Nothing)
        Dim DBConnection As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim bConnOpened As Boolean
        Dim bInsert As Boolean
        If Trans Is Nothing Then
            bConnOpened = False
            Try
                DBConnection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                                                             ML.Valor("TabBASESSingular")), ex)
            End Try
        Else
            bConnOpened = True
            DBConnection = Trans.Connection
        End If
        Try
            ' bConnOpened is True only when the caller passed a transaction; otherwise a new
            ' transaction is begun on the connection obtained above.
            If Not bConnOpened Then Trans = DBConnection.BeginTransaction
            Using oCmd As New SqlCommand
                oCmd.Connection = DBConnection
                oCmd.Transaction = Trans
                ' SET XACT_ABORT ON makes SQL Server roll back the whole transaction on a runtime
                ' error, which the statements against the linked server below rely on.
                If DBControl.UtilizarLinkServer AndAlso Not DBConnection.Database.ToUpper.Contains("DW") Then
                    oCmd.CommandText = "SET XACT_ABORT ON"
                    oCmd.ExecuteNonQuery()
                End If
                sql = New StringBuilder
                With oCmd
                    ' No code means a new row, and SaveAs with a code also inserts (see below);
                    ' only a code without SaveAs leads to the UPDATE.
                    If obj._CodBase Is Nothing Or (obj.SaveAs And obj._CodBase IsNot Nothing) Then
                        '	INSERT
                        bInsert = True
                        ' COD_BASE is left out of the column list, so the database assigns the new
                        ' code, read back below with @@IDENTITY.
                        sql.Append("INSERT INTO BASES( ")
                        sql.Append("	COD_BAIRRO ")
                        sql.Append("	,COD_REGIAO ")
                        sql.Append("	,ENDERECO ")
                        sql.Append("	,NOME ")
                        sql.Append("	,NUMERAL ")
                        sql.Append("	,INFO_GPS ")
                        sql.Append("	,ATIVO ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@COD_BAIRRO ")
                        sql.Append("	,@COD_REGIAO ")
                        sql.Append("	,@ENDERECO ")
                        sql.Append("	,@NOME ")
                        sql.Append("	,@NUMERAL ")
                        sql.Append("	,@INFO_GPS ")
                        sql.Append("	,@ATIVO ")
                        sql.Append(") ")
                        If obj.SaveAs AndAlso obj._CodBase IsNot Nothing Then
                            bInsert = False
                            ' With SaveAs and a code the row is inserted under the caller's
                            ' existing COD_BASE (with no code it stays a plain insert).
                            ' bInsert goes back to False, so the history step below
                            ' never reads @@IDENTITY and inserts its row under that code.
                            ' Replacing ",COD_REGIAO" changes only the
                            ' column list, and ",@COD_REGIAO" changes only the values list.
                            sql.Replace(",COD_REGIAO", ",COD_REGIAO ,COD_BASE ")
                            sql.Replace(",@COD_REGIAO", ",@COD_REGIAO ,@COD_BASE ")
                        End If
                    Else
                        '	UPDATE
                        sql.Append("UPDATE BASES SET ")
                        sql.Append("	COD_BAIRRO = @COD_BAIRRO ")
                        sql.Append("	,COD_REGIAO = @COD_REGIAO ")
                        sql.Append("	,ENDERECO = @ENDERECO ")
                        sql.Append("	,NOME = @NOME ")
                        sql.Append("	,NUMERAL = @NUMERAL ")
                        sql.Append("	,INFO_GPS = @INFO_GPS ")
                        sql.Append("	,ATIVO = @ATIVO ")
                        sql.Append("WHERE	COD_BASE = @COD_BASE ")
                        ' Optimistic check: if obj was loaded with stamp 1500 and another save has
                        ' moved the row to 1501, no row matches, ExecuteNonQuery returns 0 and the
                        ' save ends with the WDadoAlteradoF message.
                        sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' @COD_BASE is added only when obj has a code, which is the case for the
                    ' UPDATE and the SaveAs insert, the only texts that use it.
                    ParametrosSqlCommand(oCmd, obj)
                    .CommandText = sql.ToString
                    ' Zero rows means the row is gone or its stamp changed. The exception is kept,
                    ' a transaction begun here is rolled back, and Exit Try skips the commit and
                    ' the cache reset; the Finally block runs, and the exception is thrown after
                    ' it.
                    If .ExecuteNonQuery = 0 Then
                        oExcept = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"),
                                                             ML.Valor("TabBASESSingular")))
                        ' A caller's transaction is not rolled back here; the caller gets the
                        ' exception and decides.
                        If Not bConnOpened Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' ToUpper makes the check case-insensitive, so any database whose name contains
                ' "dw" in any case skips the second write.
                If Not DBConnection.Database.ToUpper.Contains("DW") Then
                    Dim TabelaDW As String
                    ' With a linked server the table takes a four-part name through that server;
                    ' otherwise it is a three-part name whose database is DBControl.UserDW.
                    If DBControl.UtilizarLinkServer() Then
                        TabelaDW = String.Format("SAPH_Historico.{0}.dbo.BASES", DBControl.UserDW)
                    Else
                        TabelaDW = String.Format("{0}.dbo.BASES", DBControl.UserDW)
                    End If
                    sql = New StringBuilder
                    ' New rows and SaveAs copies are inserted into the second table under their
                    ' code; other saves update it by code, with no stamp check.
                    If bInsert Or obj.SaveAs Then
                        ' ParametrosSqlCommand adds every name again below, so the old parameters
                        ' are removed first, including @TSTAMP on the update path.
                        oCmd.Parameters.Clear()
                        If bInsert Then
                            oCmd.CommandText = "SELECT @@IDENTITY"
                            ' The new code is stored in obj before ParametrosSqlCommand runs, so
                            ' @COD_BASE is bound for the insert into the second table.
                            obj._CodBase = CType(oCmd.ExecuteScalar, Integer)
                        End If
                        sql.Append(String.Format("INSERT INTO {0}(COD_BAIRRO, COD_BASE, COD_REGIAO, ENDERECO, NOME, NUMERAL, INFO_GPS, ATIVO ", TabelaDW))
                        sql.Append(") VALUES ( ")
                        sql.Append("	@COD_BAIRRO ")
                        sql.Append("	,@COD_BASE ")
                        sql.Append("	,@COD_REGIAO ")
                        sql.Append("	,@ENDERECO ")
                        sql.Append("	,@NOME ")
                        sql.Append("	,@NUMERAL ")
                        sql.Append("	,@INFO_GPS ")
                        sql.Append("	,@ATIVO ")
                        sql.Append(") ")
                    Else
                        oCmd.Parameters.Clear()
                        sql.Append(String.Format("UPDATE {0} SET ", TabelaDW))
                        sql.Append("	COD_BAIRRO = @COD_BAIRRO ")
                        sql.Append("	,COD_REGIAO = @COD_REGIAO ")
                        sql.Append("	,ENDERECO = @ENDERECO ")
                        sql.Append("	,NOME = @NOME ")
                        sql.Append("	,NUMERAL = @NUMERAL ")
                        sql.Append("	,INFO_GPS = @INFO_GPS ")
                        sql.Append("	,ATIVO = @ATIVO ")
                        sql.Append("WHERE	COD_BASE = @COD_BASE ")
                    End If
                    ParametrosSqlCommand(oCmd, obj)
                    oCmd.CommandText = sql.ToString
                    ' If the second table has no row with this code, the update there affects 0
                    ' rows and the whole save is treated as a changed row and rolled back when the
                    ' transaction is this method's own.
                    If oCmd.ExecuteNonQuery = 0 Then
                        oExcept = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"),
                                                             ML.Valor("TabBASESSingular")))
                        If Not bConnOpened Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' The stored TSTAMP is read back in its INT form, so the next update of this
                    ' object compares against the current value.
                    ' A SaveAs copy keeps its source's stamp.
                    If Not obj.SaveAs Then
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM BASES WHERE COD_BASE = @COD_BASE"
                        oCmd.Parameters.AddWithValue("@COD_BASE", obj._CodBase.Value)
                        obj._Tstamp = CInt(oCmd.ExecuteScalar())
                    End If
                End If
            End Using
            ' Only a transaction begun here is committed; a caller's transaction is left open for
            ' the caller.
            If Not bConnOpened Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' With a caller's transaction, the cache is cleared before that transaction is
            ' committed.
            Cache = Nothing
        Catch ex As SqlException
            ' A duplicate-key error number gives the "already registered" message naming the NOME
            ' column; any other SQL error gives the general save error.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"),
                                        ML.Valor("TabBASESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmBasesColNOME"))), ex)
            Else
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"),
                                                             ML.Valor("TabBASESSingular")), ex)
            End If
            ' Trans.Connection is Nothing once a SqlTransaction has been committed or rolled back,
            ' so this check keeps a finished transaction from being rolled back again.
            If Not bConnOpened AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from the catch still runs the Finally block first, so the code reset and
            ' the connection release happen on this path too.
            Throw oExcept
        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"),
                                                             ML.Valor("TabBASESSingular")), ex)
            If Not bConnOpened AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExcept
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bInsert AndAlso oExcept IsNot Nothing Then obj._CodBase = Nothing : obj._Tstamp = Nothing
            ' Runs on every path, including the throws in the catch blocks, and releases only a
            ' connection obtained here.
            If Not bConnOpened Then DBControl.ReleaseDBConnection(DBConnection)
        End Try
        ' Reached with an exception only after an Exit Try on a zero-row result, since the catch
        ' blocks have already thrown.
        If oExcept IsNot Nothing Then Throw oExcept
    End Sub

    ''' <summary>
    ''' Deletes the row with obj's code from BASES and then from the DBControl.UserDW table in one
    ''' transaction. Unlike Salva, it does not check the database name or the number of rows
    ''' deleted, so a code that no longer exists ends without an error. obj._CodBase must have a
    ''' value; if not, .Value throws inside the Try and the remove error is raised.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOBase, Optional ByVal Trans As Object = Nothing)
        Dim DBConnection As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim bConnOpened As Boolean
        If Trans Is Nothing Then
            bConnOpened = False
            Try
                DBConnection = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                                                             ML.Valor("TabBASESSingular")), ex)
            End Try
        Else
            bConnOpened = True
            DBConnection = Trans.Connection
        End If
        Try
            If Not bConnOpened Then Trans = DBConnection.BeginTransaction
            Using oCmd As New SqlCommand
                oCmd.Connection = DBConnection
                oCmd.Transaction = Trans
                With oCmd
                    ' Here XACT_ABORT is set whenever the linked server is used, with no check on
                    ' the database name.
                    If DBControl.UtilizarLinkServer() Then
                        oCmd.CommandText = "SET XACT_ABORT ON"
                        oCmd.ExecuteNonQuery()
                    End If
                    sql = New StringBuilder
                    sql.Append("DELETE FROM BASES ")
                    sql.Append("WHERE	COD_BASE = @COD_BASE ")
                    .Parameters.AddWithValue("@COD_BASE", obj._CodBase.Value)
                    .CommandText = sql.ToString
                    ' If other tables still refer to this base, SQL Server refuses the delete;
                    ' that error number is mapped below to the dependency message.
                    .ExecuteNonQuery()

                    sql = New StringBuilder
                    If DBControl.UtilizarLinkServer() Then
                        ' The integer code is written into the text here; the @COD_BASE parameter
                        ' from the first delete stays on the command unused.
                        sql.Append(String.Format("DELETE FROM {1} WHERE COD_BASE = {0} ",
                                                 obj._CodBase.Value, String.Format("SAPH_Historico.{0}.dbo.BASES",
                                                 DBControl.UserDW)))
                    Else
                        sql.Append(String.Format("DELETE FROM {1} WHERE COD_BASE = {0} ",
                                                 obj._CodBase.Value, String.Format("{0}.dbo.BASES", DBControl.UserDW)))
                    End If
                    .CommandText = sql.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bConnOpened Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The cache is cleared only when both deletes ran without an exception.
            Cache = Nothing
        Catch ex As SqlException
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"),
                                                                 ML.Valor("TabBASESSingular")), ex)
            Else
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"),
                                                                 ML.Valor("TabBASESSingular")), ex)
            End If
            If Not bConnOpened AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"),
                                             ML.Valor("TabBASESSingular")), ex)
            If Not bConnOpened AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        If Not bConnOpened Then DBControl.ReleaseDBConnection(DBConnection)
        If oExcept IsNot Nothing Then Throw oExcept
    End Sub

    ''' <summary>
    ''' Replaces only INFO_GPS of one row in BASES on the production database, inside its own or the
    ''' caller's transaction. There is no stamp check, no write to the second table and no cache
    ''' reset, and a code with no row updates nothing without error.
    ''' </summary>
    Public Shared Sub UpdateGPS(ByVal CodBase As Integer, ByVal info As BOInfoGPS, Optional ByVal Trans As Object = Nothing)
        Dim DBConnection As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim bConnOpened As Boolean
        If Trans Is Nothing Then
            bConnOpened = False
            Try
                DBConnection = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                                                             ML.Valor("TabBASESSingular")), ex)
            End Try
        Else
            bConnOpened = True
            DBConnection = Trans.Connection
        End If
        Try
            If Not bConnOpened Then Trans = DBConnection.BeginTransaction
            Using oCmd As New SqlCommand
                oCmd.Connection = DBConnection
                oCmd.Transaction = Trans
                sql = New StringBuilder
                sql.Append("UPDATE BASES ")
                sql.Append(" SET INFO_GPS=@INFO_GPS ")
                sql.Append(" WHERE COD_BASE = @COD_BASE ")
                ' The position is stored as the text BOInfoGPS.Serialize makes, the form CarregaDR
                ' reads back with Deserialize.
                oCmd.Parameters.AddWithValue("@INFO_GPS", BOInfoGPS.Serialize(info))
                oCmd.Parameters.AddWithValue("@COD_BASE", CodBase)
                oCmd.CommandText = sql.ToString
                oCmd.ExecuteNonQuery()
            End Using
            If Not bConnOpened Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"),
                                                                 ML.Valor("TabBASESSingular")), ex)
            Else
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"),
                                                                 ML.Valor("TabBASESSingular")), ex)
            End If
            If Not bConnOpened AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"),
                                             ML.Valor("TabBASESSingular")), ex)
            If Not bConnOpened AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        If Not bConnOpened Then DBControl.ReleaseDBConnection(DBConnection)
        If oExcept IsNot Nothing Then Throw oExcept
    End Sub

    ''' <summary>
    ''' Binds every column parameter used by the INSERT and UPDATE texts in Salva. A missing number,
    ''' an empty string, or no GPS or ATIVO value becomes a typed DBNull parameter, so the server
    ''' knows its type even without a value. An empty string is saved as NULL, and CarregaDR reads
    ''' NULL back as String.Empty, so text survives a save and reload unchanged.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOBase)
        With oCmd
            ' @COD_BASE is bound only when obj has a code; a plain insert has none and its text
            ' does not use it.
            If obj._CodBase IsNot Nothing Then _
            .Parameters.AddWithValue("@COD_BASE", obj._CodBase.Value)
            If obj._CodBairro IsNot Nothing Then
                .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
            Else
                .Parameters.Add("@COD_BAIRRO", SqlDbType.Int)
                .Parameters("@COD_BAIRRO").Value = DBNull.Value
            End If
            If obj._CodRegiao IsNot Nothing Then
                .Parameters.AddWithValue("@COD_REGIAO", obj._CodRegiao.Value)
            Else
                .Parameters.Add("@COD_REGIAO", SqlDbType.Int)
                .Parameters("@COD_REGIAO").Value = DBNull.Value
            End If
            ' A Nothing string also counts as empty here, so both Nothing and "" are stored as
            ' NULL.
            If obj._Endereco <> String.Empty Then
                .Parameters.AddWithValue("@ENDERECO", obj._Endereco)
            Else
                .Parameters.Add("@ENDERECO", SqlDbType.VarChar)
                .Parameters("@ENDERECO").Value = DBNull.Value
            End If
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
            If obj._Numeral <> String.Empty Then
                .Parameters.AddWithValue("@NUMERAL", obj._Numeral)
            Else
                .Parameters.Add("@NUMERAL", SqlDbType.VarChar)
                .Parameters("@NUMERAL").Value = DBNull.Value
            End If
            If obj._InfoGPS IsNot Nothing Then
                .Parameters.AddWithValue("@INFO_GPS", BOInfoGPS.Serialize(obj._InfoGPS))
            Else
                .Parameters.Add("@INFO_GPS", SqlDbType.VarChar)
                .Parameters("@INFO_GPS").Value = DBNull.Value
            End If
            If obj._Ativo IsNot Nothing Then
                ' CBool takes the value out of the nullable, which is known to be set on this
                ' branch.
                .Parameters.AddWithValue("@ATIVO", CBool(obj._Ativo))
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If
        End With
    End Sub

End Class
