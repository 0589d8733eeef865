' Reads and writes rows of the PARAMETROS_EQUIPES table and moves them in and out of
' BOParametroEquipe objects. The readers build their SELECT from SqlSelect, narrow it with
' MontaFiltros or key conditions, and copy each row into an object through CarregaDR;
' CarregaArrayEquipes instead returns only distinct COD_EQUIPE values. Every public method takes
' an optional Trans: without it the method gets its own connection from DBControl and releases it
' at the end, and with it the method borrows Trans.Connection and leaves connection and
' transaction to the caller. Salva and Remove open and commit a transaction of their own when none
' is passed. Failures are wrapped in ApplicationException and raised only after any owned
' connection has been handed back.
Option Explicit On

Imports System
Imports System.Text
Imports System.Data.SqlClient
Imports TeldeRex
Imports SyleNia

''' <summary>
''' All methods are Shared and take the business object or a filter as an argument, so they share no
''' state between calls.
''' </summary>
Public Class DBParametroEquipe

  Friend BOParametroEquipe As Object


  ''' <summary>
  ''' Fills obj from the row whose COD_PE equals CodPe and returns True, or returns False and leaves
  ''' obj untouched when no row matches. obj must already exist, because obj.CurrentDB picks the
  ''' database when no transaction is given.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOParametroEquipe, _
                                 ByVal CodPe As Integer, _
                                 Optional ByVal Trans As Object = Nothing) As Boolean
    Dim conn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim RestoreException As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bRet As Boolean = False

    ' With no transaction the method owns its connection and must release it. With a transaction
    ' it only borrows the connection.
    If Trans Is Nothing Then
      Try
        conn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex As Exception
        ' A connection failure is raised at once, because nothing has been acquired yet that would
        ' need releasing.
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_EQUIPESSingular")), ex)
      End Try
    Else
      ' Trans is late bound, so any object with a Connection property that holds a SqlConnection
      ' is accepted here, and the cast at 42 also requires it to be a SqlTransaction.
      conn = CType(Trans.Connection, SqlConnection)
    End If
    Try
      sql = New StringBuilder

      ' SqlSelect ends with its FROM clause and a trailing space and has no WHERE, so the key
      ' condition can be appended directly.
      sql.Append(SqlSelect())
      sql.Append("WHERE  COD_PE = @COD_PE ")

      Using cmd As New SqlCommand(sql.ToString, conn)
        cmd.Parameters.AddWithValue("@COD_PE", CodPe)
        If Not Trans Is Nothing Then
          ' ADO.NET refuses to run a command on a connection that has a pending local transaction
          ' unless the command is enlisted in it, so the borrowed transaction must be attached
          ' before executing.
          cmd.Transaction = CType(Trans, SqlTransaction)
        End If
        oDR = cmd.ExecuteReader
        ' Only the first row is read. Since COD_PE is the key used for updates and deletes, at
        ' most one row is expected.
        If oDR.Read Then
          bRet = True
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
      End Using

    Catch ex As Exception
      ' The reader is closed here when the failure happened after it was opened. It is still
      ' Nothing if ExecuteReader itself failed.
      DBControl.FechaDataReader(oDR)
      ' The error is kept rather than thrown so that the connection release below still runs, and
      ' it is raised afterwards at 62.
      RestoreException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROS_EQUIPESSingular")), ex)
    End Try

    ' Only a connection this method acquired is released. A borrowed one stays open for the
    ' caller's transaction.
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(conn)
    End If

    If Not RestoreException Is Nothing Then
      Throw RestoreException
    End If

    Return bRet

  End Function


  ''' <summary>
  ''' Looks up a parameter by the pair of team code and parameter type, following the same
  ''' connection, transaction and error pattern as Carrega. It returns bRet: True when a row was
  ''' found and copied into obj.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BOParametroEquipe, _
                     ByVal TipoParametro As Integer, _
                     ByVal CodEquipe As Integer?, _
                     Optional ByVal Trans As Object = Nothing)
    Dim conn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim RestoreException As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bRet As Boolean = False

    If Trans Is Nothing Then
      Try
        conn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch ex As Exception
        Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_EQUIPESSingular")), ex)
      End Try
    Else
      conn = CType(Trans.Connection, SqlConnection)
    End If
    Try
      ' The command is created before the SQL text so that parameters can be added while the WHERE
      ' clause is being built.
      Using cmd As New SqlCommand
        sql = New StringBuilder

        sql.Append(SqlSelect())
        sql.Append("WHERE  COD_EQUIPE ")
        ' A comparison with NULL through "=" matches no rows under standard SQL null rules, so a
        ' missing team code becomes IS NULL. For example, CodEquipe Nothing with TipoParametro 3
        ' gives "WHERE COD_EQUIPE IS NULL AND TIPO_PARAMETRO = @TIPO_PARAMETRO" with a single
        ' parameter.
        If Not CodEquipe Is Nothing Then
          sql.Append(" = @COD_EQUIPE ")
          cmd.Parameters.AddWithValue("@COD_EQUIPE", CodEquipe)
        Else
          sql.Append(" IS NULL ")
        End If
        sql.Append("AND  TIPO_PARAMETRO = @TIPO_PARAMETRO ")
        cmd.Parameters.AddWithValue("@TIPO_PARAMETRO", TipoParametro)

        cmd.CommandText = sql.ToString
        cmd.Connection = conn
        If Not Trans Is Nothing Then
          cmd.Transaction = CType(Trans, SqlTransaction)
        End If

        oDR = cmd.ExecuteReader
        If oDR.Read Then
          bRet = True
          ' If several rows share the pair, only the first one returned is loaded. Salva reports a
          ' duplicate-key error naming exactly these two columns.
          CarregaDR(oDR, obj)
        End If
        oDR.Close()
        ' Clearing the reference keeps the catch block from handling a reader that is already
        ' closed if disposing the command fails.
        oDR = Nothing
      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(oDR)
      RestoreException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPARAMETROS_EQUIPESSingular")), ex)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(conn)
    End If

    If Not RestoreException Is Nothing Then
      Throw RestoreException
    End If

    Return bRet

  End Function

  ''' <summary>
  ''' Returns every row that matches Filtro as a new BOParametroEquipe, capped at nMaxReg rows when
  ''' nMaxReg is positive. No match gives a zero-length array, and a Nothing filter returns the
  ''' whole table. There is no ORDER BY, so row order is whatever the server returns.
  ''' </summary>
  Public Shared Function CarregaArray( _
      ByVal Filtro As FiltroParametroEquipe, _
      Optional ByVal nMaxReg As Int32 = 0, _
      Optional ByVal Trans As Object = Nothing, _
      Optional ByVal UseDB As eDatabases = eDatabases.Producao) _
      As BOParametroEquipe()
    Dim conn As SqlConnection = Nothing
    Dim sql As StringBuilder
    Dim RestoreException As ApplicationException = Nothing
    Dim oDR As SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    Dim alObj As New ArrayList
    Dim o As BOParametroEquipe

    If Trans Is Nothing Then
      Try
        ' There is no business object to read CurrentDB from, so the database comes from UseDB,
        ' which defaults to Producao.
        conn = DBControl.GetDBConnection(UseDB)
      Catch ex As Exception
        Throw New ApplicationException("Parâmetros Equipe: Erro durante a conexão com o banco de dados. ", ex)
      End Try
    Else
      conn = CType(Trans.Connection, SqlConnection)
    End If
    Try
      Using cmd As New SqlCommand
        sql = New StringBuilder
        sql.Append(SqlSelect())

        If nMaxReg > 0 Then
          ' Replace changes every "SELECT" in the builder. SqlSelect's text contains the word only
          ' at its start, so nMaxReg 50 gives "SELECT TOP 50" followed by the column list.
          sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If
        ' bWhere starts False because SqlSelect adds no WHERE, so the first active filter opens
        ' the WHERE clause.
        MontaFiltros(Filtro, sql, cmd, bWhere)

        cmd.CommandText = sql.ToString
        cmd.Connection = conn
        If Not Trans Is Nothing Then
          cmd.Transaction = CType(Trans, SqlTransaction)
        End If

        oDR = cmd.ExecuteReader
        While oDR.Read
          ' A fresh object is created for each row, so the array elements never share instances.
          o = New BOParametroEquipe
          CarregaDR(oDR, o)
          alObj.Add(o)
        End While

        oDR.Close()
        oDR = Nothing

      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(oDR)
      RestoreException = New ApplicationException("Erro durante a carga do array de parâmetros da equipe. ", ex)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(conn)
    End If

    If Not RestoreException Is Nothing Then
      Throw RestoreException
    End If

    ' ArrayList.ToArray with a type builds a typed array, which is then cast to
    ' BOParametroEquipe().
    Return CType(alObj.ToArray(GetType(BOParametroEquipe)), BOParametroEquipe())

  End Function

    ''' <summary>
    ''' Returns the distinct team codes of the rows that match Filtro, in ascending order, leaving
    ''' out rows whose COD_PE appears in oExceptionList. A row with a NULL COD_EQUIPE contributes a
    ''' Nothing entry, and nMaxReg limits how many codes come back.
    ''' </summary>
    Public Shared Function CarregaArrayEquipes( _
        ByVal Filtro As FiltroParametroEquipe, _
        ByVal oExceptionList As Object, _
        Optional ByVal nMaxReg As Int32 = 0, _
        Optional ByVal Trans As Object = Nothing, _
        Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer?()

        Dim conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim RestoreException As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alObj As New ArrayList

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_EQUIPESSingular")), ex)
            End Try
        Else
            conn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            Using cmd As New SqlCommand
                sql = New StringBuilder
                ' TOP must follow DISTINCT in SQL Server syntax. With nMaxReg 10 the text becomes
                ' "SELECT DISTINCT TOP 10  COD_EQUIPE FROM PARAMETROS_EQUIPES AS P".
                sql.Append("SELECT	DISTINCT ")
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sql.Append(" COD_EQUIPE ")
                ' The alias P is required because every condition added by MontaFiltros is written
                ' as P.column.
                sql.Append("FROM	PARAMETROS_EQUIPES AS P ")
                MontaFiltros(Filtro, sql, cmd, bWhere)

                ' oExceptionList is late bound. It needs an Items collection with Count whose
                ' elements are ListItem, and AndAlso keeps Items from being touched when the list
                ' is Nothing.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    ' Each excluded item gets its own numbered parameter. With three items the
                    ' text is "COD_PE NOT IN ( @Exc0,@Exc1,@Exc2 )" and @Exc0 through @Exc2 carry
                    ' the items' Value strings.
                    sql.Append(" COD_PE NOT IN ( ")
                    Dim sExc As New StringBuilder
                    Dim nExc As Integer = 0

                    For Each UnExc As ListItem In oExceptionList.Items
                        If sExc.Length > 0 Then
                            sExc.Append(",")
                        End If
                        sExc.Append("@Exc" & nExc.ToString)
                        cmd.Parameters.AddWithValue("@Exc" & nExc.ToString, UnExc.Value)
                        nExc += 1
                    Next

                    sql.Append(sExc.ToString)
                    sql.Append(" ) ")
                End If

                ' ORDER BY 1 sorts by the first selected column, COD_EQUIPE. In SQL Server an
                ' ascending sort places NULLs first, so a Nothing entry leads the result.
                sql.Append("ORDER BY 1 ")

                cmd.CommandText = sql.ToString
                cmd.Connection = conn
                If Not Trans Is Nothing Then
                    cmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = cmd.ExecuteReader
                While oDR.Read
                    ' The raw column value is stored, which can be DBNull when the team code is
                    ' NULL.
                    alObj.Add(oDR(0))
                End While

                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            RestoreException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabPARAMETROS_EQUIPESPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(conn)
        End If

        If Not RestoreException Is Nothing Then
            Throw RestoreException
        End If

        Dim Lista As List(Of System.Nullable(Of System.Int32)) = _
            New List(Of System.Nullable(Of System.Int32))

        ' DBNull.ToString returns an empty string, so NULL codes become Nothing entries and all
        ' other values are unboxed to Integer?.
        For Each myCod In alObj
            If (myCod.ToString <> "") Then
                Lista.Add(CType(myCod, Integer?))
            Else
                Lista.Add(Nothing)
            End If
        Next
        Return Lista.ToArray()

    End Function


    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroParametroEquipe, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Filtro.CodPe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Every field gets its own parameter name, so any combination of filters can
                ' coexist in one command.
                sb.Append("	P.COD_PE = @CodPe ")
                oCmd.Parameters.AddWithValue("@CodPe", Filtro.CodPe.Value)
            End If
            If Filtro.CodPeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PE >= @CodPeI ")
                oCmd.Parameters.AddWithValue("@CodPeI", Filtro.CodPeI.Value)
            End If
            If Filtro.CodPeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PE <= @CodPeF ")
                oCmd.Parameters.AddWithValue("@CodPeF", Filtro.CodPeF.Value)
            End If
            ' A VB string comparison treats Nothing as equal to String.Empty, so both leave the
            ' description unfiltered.
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' LIKE receives the value as given and no wildcards are added. "ab%" matches
                ' descriptions starting with "ab", and "ab" alone matches only the exact text.
                sb.Append("	P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If
            If Filtro.CodEquipe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EQUIPE = @CodEquipe ")
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If
            If Filtro.Nome <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Nome is filtered with LIKE as well, so the caller supplies any wildcards.
                sb.Append("	P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If
            ' TipoParametro, TipoParametroI and TipoParametroF together allow an exact type or a
            ' range. For example, I=2 and F=5 select types 2 through 5 inclusive.
            If Filtro.TipoParametro.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_PARAMETRO = @TipoParametro ")
                oCmd.Parameters.AddWithValue("@TipoParametro", Filtro.TipoParametro.Value)
            End If
            If Filtro.TipoParametroI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_PARAMETRO >= @TipoParametroI ")
                oCmd.Parameters.AddWithValue("@TipoParametroI", Filtro.TipoParametroI.Value)
            End If
            If Filtro.TipoParametroF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_PARAMETRO <= @TipoParametroF ")
                oCmd.Parameters.AddWithValue("@TipoParametroF", Filtro.TipoParametroF.Value)
            End If
            If Filtro.TipoValor.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_VALOR = @TipoValor ")
                oCmd.Parameters.AddWithValue("@TipoValor", Filtro.TipoValor.Value)
            End If
            If Filtro.TipoValorI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_VALOR >= @TipoValorI ")
                oCmd.Parameters.AddWithValue("@TipoValorI", Filtro.TipoValorI.Value)
            End If
            If Filtro.TipoValorF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_VALOR <= @TipoValorF ")
                oCmd.Parameters.AddWithValue("@TipoValorF", Filtro.TipoValorF.Value)
            End If
            ' The Unico and ValorBit filters compare against True or False. A Nothing value
            ' applies no filter, so rows with a NULL bit cannot be selected this way.
            If Filtro.Unico.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.UNICO = @Unico ")
                oCmd.Parameters.AddWithValue("@Unico", Filtro.Unico.Value)
            End If
            If Filtro.ValorBit.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VALOR_BIT = @ValorBit ")
                oCmd.Parameters.AddWithValue("@ValorBit", Filtro.ValorBit.Value)
            End If
            If Filtro.ValorDate.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VALOR_DATE = @ValorDate ")
                oCmd.Parameters.AddWithValue("@ValorDate", Filtro.ValorDate.Value)
            End If
            If Filtro.ValorDateI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VALOR_DATE >= @ValorDateI ")
                oCmd.Parameters.AddWithValue("@ValorDateI", Filtro.ValorDateI.Value)
            End If
            If Filtro.ValorDateF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VALOR_DATE <= @ValorDateF ")
                oCmd.Parameters.AddWithValue("@ValorDateF", Filtro.ValorDateF.Value)
            End If
            If Filtro.ValorInt.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VALOR_INT = @ValorInt ")
                oCmd.Parameters.AddWithValue("@ValorInt", Filtro.ValorInt.Value)
            End If
            If Filtro.ValorIntI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VALOR_INT >= @ValorIntI ")
                oCmd.Parameters.AddWithValue("@ValorIntI", Filtro.ValorIntI.Value)
            End If
            If Filtro.ValorIntF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VALOR_INT <= @ValorIntF ")
                oCmd.Parameters.AddWithValue("@ValorIntF", Filtro.ValorIntF.Value)
            End If
            ' ValorString follows the same LIKE and empty-string rules as Descricao and Nome.
            If Filtro.ValorString <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VALOR_STRING LIKE @ValorString ")
                oCmd.Parameters.AddWithValue("@ValorString", Filtro.ValorString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the column list and FROM clause shared by Carrega, CarregaAK1 and CarregaArray. Every
    ''' column CarregaDR reads must be listed here, and the text must stay free of WHERE so callers
    ''' can append their own conditions.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sql As New StringBuilder
        sql.Append("SELECT	P.COD_PE ")
        sql.Append("	,P.DESCRICAO ")
        sql.Append("	,P.COD_EQUIPE ")
        sql.Append("	,P.LIMITE_CHARS ")
        sql.Append("	,P.NOME ")
        sql.Append("	,P.TIPO_PARAMETRO ")
        sql.Append("	,P.TIPO_VALOR ")
        sql.Append("	,P.UNICO ")
        sql.Append("	,P.VALOR_BIT ")
        sql.Append("	,P.VALOR_DATE ")
        sql.Append("	,P.VALOR_INT ")
        sql.Append("	,P.VALOR_STRING ")
        ' TSTAMP is cast to INT so CarregaDR can store it in an Integer? field. The alias keeps
        ' the column name TSTAMP for reading by name.
        sql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sql.Append(" FROM	PARAMETROS_EQUIPES P ")
        Return sql.ToString
    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj by column name, so it must run after a successful
    ''' Read on a query built from SqlSelect. NULL text columns become String.Empty and other NULL
    ''' columns become Nothing, which mirrors Salva, where empty strings are written back as NULL.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOParametroEquipe)
        If (oDR("COD_PE") IsNot DBNull.Value) Then obj._CodPe = CType(oDR("COD_PE"), Integer?) Else obj._CodPe = Nothing
        If (oDR("DESCRICAO") IsNot DBNull.Value) Then obj._Descricao = CType(oDR("DESCRICAO"), System.String) Else obj._Descricao = String.Empty
        If (oDR("COD_EQUIPE") IsNot DBNull.Value) Then obj._CodEquipe = CType(oDR("COD_EQUIPE"), Integer?) Else obj._CodEquipe = Nothing
        If (oDR("LIMITE_CHARS") IsNot DBNull.Value) Then obj._LimiteChars = CType(oDR("LIMITE_CHARS"), Integer?) Else obj._LimiteChars = Nothing
        If (oDR("NOME") IsNot DBNull.Value) Then obj._Nome = CType(oDR("NOME"), System.String) Else obj._Nome = String.Empty
        If (oDR("TIPO_PARAMETRO") IsNot DBNull.Value) Then obj._TipoParametro = CType(oDR("TIPO_PARAMETRO"), Integer?) Else obj._TipoParametro = Nothing
        If (oDR("TIPO_VALOR") IsNot DBNull.Value) Then obj._TipoValor = CType(oDR("TIPO_VALOR"), Integer?) Else obj._TipoValor = Nothing
        If (oDR("UNICO") IsNot DBNull.Value) Then obj._Unico = CType(oDR("UNICO"), Boolean?) Else obj._Unico = Nothing
        If (oDR("VALOR_BIT") IsNot DBNull.Value) Then obj._ValorBit = CType(oDR("VALOR_BIT"), Boolean?) Else obj._ValorBit = Nothing
        If (oDR("VALOR_DATE") IsNot DBNull.Value) Then obj._ValorDate = CType(oDR("VALOR_DATE"), Date?) Else obj._ValorDate = Nothing
        If (oDR("VALOR_INT") IsNot DBNull.Value) Then obj._ValorInt = CType(oDR("VALOR_INT"), Integer?) Else obj._ValorInt = Nothing
        If (oDR("VALOR_STRING") IsNot DBNull.Value) Then obj._ValorString = CType(oDR("VALOR_STRING"), System.String) Else obj._ValorString = String.Empty
        If (oDR("TSTAMP") IsNot DBNull.Value) Then obj._Tstamp = CType(oDR("TSTAMP"), Integer?) Else obj._Tstamp = Nothing
    End Sub


    ''' <summary>
    ''' Inserts obj when _CodPe has no value and otherwise updates the row with that key, guarded by
    ''' the loaded TSTAMP. On success it writes the new key and the current TSTAMP back into obj. If
    ''' no transaction is passed, all statements run in one transaction that is committed at the
    ''' end.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOParametroEquipe, Optional ByVal Trans As Object = Nothing)
        Dim conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim bInsert As Boolean
        Dim RestoreException As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_EQUIPESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            conn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            If Not bExternalTrans Then
                ' Insert, identity read and TSTAMP read all run in this transaction, so a failure
                ' in any step rolls back the whole write.
                Trans = conn.BeginTransaction()
            End If
            Using cmd As New SqlCommand
                cmd.Connection = conn
                cmd.Transaction = CType(Trans, SqlTransaction)
                sql = New StringBuilder
                With cmd
                    ' A missing key decides between INSERT and UPDATE. A loaded object always has
                    ' one, because CarregaDR fills _CodPe from the row's key.
                    If Not obj._CodPe.HasValue Then
                        bInsert = True
                        ' COD_PE and TSTAMP are left out of the insert. The key is read back at
                        ' 717, which relies on the table generating it as an identity value.
                        sql.Append("INSERT INTO PARAMETROS_EQUIPES( ")
                        sql.Append("	DESCRICAO ")
                        sql.Append("	,COD_EQUIPE ")
                        sql.Append("	,LIMITE_CHARS ")
                        sql.Append("	,NOME ")
                        sql.Append("	,TIPO_PARAMETRO ")
                        sql.Append("	,TIPO_VALOR ")
                        sql.Append("	,UNICO ")
                        sql.Append("	,VALOR_BIT ")
                        sql.Append("	,VALOR_DATE ")
                        sql.Append("	,VALOR_INT ")
                        sql.Append("	,VALOR_STRING ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@DESCRICAO ")
                        sql.Append("	,@COD_EQUIPE ")
                        sql.Append("	,@LIMITE_CHARS ")
                        sql.Append("	,@NOME ")
                        sql.Append("	,@TIPO_PARAMETRO ")
                        sql.Append("	,@TIPO_VALOR ")
                        sql.Append("	,@UNICO ")
                        sql.Append("	,@VALOR_BIT ")
                        sql.Append("	,@VALOR_DATE ")
                        sql.Append("	,@VALOR_INT ")
                        sql.Append("	,@VALOR_STRING ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE PARAMETROS_EQUIPES SET ")
                        sql.Append("	DESCRICAO = @DESCRICAO ")
                        sql.Append("	,COD_EQUIPE = @COD_EQUIPE ")
                        sql.Append("	,LIMITE_CHARS = @LIMITE_CHARS ")
                        sql.Append("	,NOME = @NOME ")
                        sql.Append("	,TIPO_PARAMETRO = @TIPO_PARAMETRO ")
                        sql.Append("	,TIPO_VALOR = @TIPO_VALOR ")
                        sql.Append("	,UNICO = @UNICO ")
                        sql.Append("	,VALOR_BIT = @VALOR_BIT ")
                        sql.Append("	,VALOR_DATE = @VALOR_DATE ")
                        sql.Append("	,VALOR_INT = @VALOR_INT ")
                        sql.Append("	,VALOR_STRING = @VALOR_STRING ")
                        ' The key condition and the version check together make the update touch
                        ' at most the one row that was loaded.
                        sql.Append("WHERE	COD_PE = @COD_PE ")
                        .Parameters.AddWithValue("@COD_PE", obj._CodPe.Value)
                        ' The stored TSTAMP is read as INT by SqlSelect and compared in that form here.
                        ' The update therefore matches only while the row still carries the
                        ' version this object was loaded with, and any other write in between
                        ' leaves zero rows affected.
                        sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' An empty description is stored as NULL, so a value that was NULL keeps
                    ' round-tripping through CarregaDR and back as NULL.
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        ' With no value to infer a type from, the parameter is declared with an
                        ' explicit SqlDbType before DBNull is assigned. The same pattern repeats
                        ' for each nullable column below.
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If
                    If obj._CodEquipe.HasValue Then
                        .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe)
                    Else
                        .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                        .Parameters("@COD_EQUIPE").Value = DBNull.Value
                    End If
                    If obj._LimiteChars.HasValue Then
                        .Parameters.AddWithValue("@LIMITE_CHARS", obj._LimiteChars.Value)
                    Else
                        .Parameters.Add("@LIMITE_CHARS", SqlDbType.Int)
                        .Parameters("@LIMITE_CHARS").Value = DBNull.Value
                    End If
                    If obj._Nome <> String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = DBNull.Value
                    End If
                    If obj._TipoParametro.HasValue Then
                        .Parameters.AddWithValue("@TIPO_PARAMETRO", obj._TipoParametro.Value)
                    Else
                        .Parameters.Add("@TIPO_PARAMETRO", SqlDbType.Int)
                        .Parameters("@TIPO_PARAMETRO").Value = DBNull.Value
                    End If
                    If obj._TipoValor.HasValue Then
                        .Parameters.AddWithValue("@TIPO_VALOR", obj._TipoValor.Value)
                    Else
                        .Parameters.Add("@TIPO_VALOR", SqlDbType.Int)
                        .Parameters("@TIPO_VALOR").Value = DBNull.Value
                    End If
                    If obj._Unico.HasValue Then
                        .Parameters.AddWithValue("@UNICO", obj._Unico.Value)
                    Else
                        .Parameters.Add("@UNICO", SqlDbType.Bit)
                        .Parameters("@UNICO").Value = DBNull.Value
                    End If
                    If obj._ValorBit.HasValue Then
                        .Parameters.AddWithValue("@VALOR_BIT", obj._ValorBit.Value)
                    Else
                        .Parameters.Add("@VALOR_BIT", SqlDbType.Bit)
                        .Parameters("@VALOR_BIT").Value = DBNull.Value
                    End If
                    If obj._ValorDate.HasValue Then
                        .Parameters.AddWithValue("@VALOR_DATE", obj._ValorDate.Value)
                    Else
                        ' A missing date is sent as a NULL DateTime parameter.
                        .Parameters.Add("@VALOR_DATE", SqlDbType.DateTime)
                        .Parameters("@VALOR_DATE").Value = DBNull.Value
                    End If
                    If obj._ValorInt.HasValue Then
                        .Parameters.AddWithValue("@VALOR_INT", obj._ValorInt.Value)
                    Else
                        .Parameters.Add("@VALOR_INT", SqlDbType.Int)
                        .Parameters("@VALOR_INT").Value = DBNull.Value
                    End If
                    If obj._ValorString <> String.Empty Then
                        .Parameters.AddWithValue("@VALOR_STRING", obj._ValorString)
                    Else
                        .Parameters.Add("@VALOR_STRING", SqlDbType.VarChar)
                        .Parameters("@VALOR_STRING").Value = DBNull.Value
                    End If
                    .CommandText = sql.ToString
                    Dim nReg As Int32
                    ' ExecuteNonQuery returns the affected row count. An update reports 0 when the
                    ' row was deleted or its TSTAMP changed since loading.
                    nReg = .ExecuteNonQuery
                    If nReg = 0 Then
                        ' The concurrency error is stored rather than thrown. Exit Try skips the
                        ' key and stamp reads and the commit, while Finally still releases an
                        ' owned connection before the error is raised at 758.
                        RestoreException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPARAMETROS_EQUIPESSingular")))
                        ' Only a transaction this method started is rolled back. A caller's
                        ' transaction is left for the caller to decide.
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With
                If bInsert Then
                    cmd.Parameters.Clear()
                    ' Runs on the same connection and transaction as the INSERT, so @@IDENTITY
                    ' reflects the identity generated for this session's last insert.
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodPe = CInt(cmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                cmd.Parameters.Clear()
                ' For an update, the key is the one already in obj. After an insert, it is the
                ' value read just above.
                cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PARAMETROS_EQUIPES WHERE COD_PE = @COD_PE"
                cmd.Parameters.AddWithValue("@COD_PE", obj._CodPe.Value)
                obj._Tstamp = CInt(cmd.ExecuteScalar())
            End Using
            ' A caller-owned transaction is neither committed nor disposed here.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' SqlException.Number is compared with the duplicate-key constants so that a repeated
            ' team and parameter type pair produces a specific message naming those two columns.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                RestoreException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabPARAMETROS_EQUIPESSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmParametrosEquipesColEQUIPE"), ML.Valor("frmParametrosEquipesColTIPO_PARAMETRO"))), ex)
            Else
                RestoreException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPARAMETROS_EQUIPESSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection becomes null once the transaction has completed, so
                ' Rollback is only attempted on a transaction that is still active.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The Finally block still runs before this exception leaves the method.
            Throw RestoreException
        Catch ex As Exception
            RestoreException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPARAMETROS_EQUIPESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw RestoreException
        Finally
            ' A failed insert clears the key assigned at 717. Otherwise the object would look
            ' stored and a retry would attempt an UPDATE of a row that was rolled back.
            If bInsert AndAlso RestoreException IsNot Nothing Then obj._CodPe = Nothing
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(conn)
            End If
        End Try
        ' Reached with an error only on the zero-rows path, because both catch blocks rethrow.
        If Not RestoreException Is Nothing Then
            Throw RestoreException
        End If
    End Sub


    ''' <summary>
    ''' Deletes the row whose COD_PE equals obj._CodPe. TSTAMP is not checked and the affected-row
    ''' count is ignored, so removing a row that is already gone completes without error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOParametroEquipe, Optional ByVal Trans As Object = Nothing)
        Dim conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim RestoreException As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPARAMETROS_EQUIPESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            conn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            If Not bExternalTrans Then
                Trans = conn.BeginTransaction()
            End If
            Using cmd As New SqlCommand
                cmd.Connection = conn
                cmd.Transaction = CType(Trans, SqlTransaction)
                With cmd
                    sql = New StringBuilder
                    sql.Append("DELETE FROM PARAMETROS_EQUIPES ")
                    sql.Append("WHERE	COD_PE = @COD_PE ")
                    ' An object without a key makes _CodPe.Value throw InvalidOperationException.
                    ' That lands in the general catch and surfaces as a removal error.
                    .Parameters.AddWithValue("@COD_PE", obj._CodPe.Value)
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
            ' The dependency constant picks a message saying other data still refers to this row.
            ' Any other SQL error gets the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                RestoreException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabPARAMETROS_EQUIPESSingular")), ex)
            Else
                RestoreException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPARAMETROS_EQUIPESSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            RestoreException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPARAMETROS_EQUIPESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike Salva, neither catch rethrows, so the connection is released here, after the
        ' rollback and before the stored error is raised.
        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(conn)
        End If
        If Not RestoreException Is Nothing Then
            Throw RestoreException
        End If
    End Sub


End Class
