' Reads and writes the PACIENTES table on SQL Server and runs several report queries over it and
' its related tables. Object loaders start from SqlSelect, let MontaFiltros add WHERE conditions
' and parameters taken from a FiltroPaciente, and copy each row into a BOPaciente with CarregaDR;
' the report methods build their own SQL and return DataTables. Every database method takes an
' optional transaction object: when one is passed, its connection is used, the command joins it,
' and the caller keeps ownership; otherwise the method opens a connection with GetDBConnection and
' hands it back with ReleaseDBConnection. Failures are rethrown as ApplicationException, most with
' ML.Valor messages.
Imports System.Text
Imports EVTADOR.DBControl
Imports EVTADOR.eDatabases
Imports TeldeRex


''' <summary>
''' Every member that runs SQL here is Shared and keeps no state between calls. Each one takes its
''' connection either from the caller's transaction or from GetDBConnection, so two calls share data
''' only through a transaction the caller passes to both.
''' </summary>
Public Class DBPaciente
    Friend BOPaciente As Object

#Region "Métodos"
    ''' <summary>
    ''' Loads one patient by code into the object the caller supplies and returns True when a row
    ''' was found. When nothing matches, obj keeps its previous field values and the result is
    ''' False. The database comes from obj.CurrentDB, so the caller sets it before calling. Any
    ''' failure after the connection is obtained is wrapped as a load error and thrown only after
    ''' the connection has been released.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOPaciente, ByVal CodPaciente As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        'Determina a conexão com o banco de dados.
        If Trans Is Nothing Then
            ' Trans is late bound: only its Connection property is read here, and later it is cast
            ' to SqlTransaction, so any other object type fails at run time. A failure to get a
            ' connection is thrown at once, because nothing has been opened yet that would need
            ' releasing.
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPACIENTESSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            'Monta a SQL de carga
            sSQL = New StringBuilder
            sSQL.Append(SqlSelect)
            ' SqlSelect ends at the FROM clause with no WHERE, so this is the only condition, and
            ' the code is bound as a parameter.
            sSQL.Append("WHERE  P.COD_PACIENTE = @COD_PACIENTE ")

            'Executa a consulta
            Using oCmd As New SqlClient.SqlCommand(sSQL.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_PACIENTE", CodPaciente)
                ' SqlClient refuses to run a command on a connection that has a pending local
                ' transaction unless the command is given that transaction, so this assignment is
                ' required whenever Trans is passed.
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader
                ' Only the first row is read. COD_PACIENTE is compared for equality, so at most
                ' one row is expected, and CarregaDR fills obj only when Read returns True.
                If oDR.Read Then
                    bAchou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The error is stored rather than thrown so the connection release below still runs;
            ' the reader is passed to FechaDataReader first so it does not stay open on the
            ' connection.
            FechaDataReader(oDR)
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabPACIENTESSingular")), ex)
        End Try
        'Libera a conexão
        If Trans Is Nothing Then
            ' Only a connection opened by this method is released, on success and on failure
            ' alike. A connection that came from Trans stays open for the caller's later work in
            ' the same transaction.
            ReleaseDBConnection(oConn)
        End If
        If Not excp Is Nothing Then
            Throw excp
        Else
            Return bAchou
        End If
    End Function
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroPaciente, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        'Monta a sAnd (cls DBUtil) de acordo com a existência de outros parâmetros.
        'Monta os parâmetros de acordo com os dados do Filtro
        If Not Filtro Is Nothing Then
            ' In Visual Basic, comparing Nothing with String.Empty using <> gives False, so both
            ' Nothing and an empty string skip this filter. A LIKE value is bound exactly as
            ' given, with no % added here, so a value without wildcards matches only the exact
            ' text.
            If Filtro.Bandeiras <> String.Empty Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.BANDEIRAS LIKE @Bandeiras ")
                oCmd.Parameters.AddWithValue("@Bandeiras", Filtro.Bandeiras)
            End If
            ' For each nullable number, Nothing skips the filter and only .Value is bound. As a
            ' result, a parameter is never created holding a Nothing value.
            If Not Filtro.CodCa Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.COD_CA = @CodCa ")
                oCmd.Parameters.AddWithValue("@CodCa", Filtro.CodCa.Value)
            End If
            If Not Filtro.CodChamado Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If
            ' The ranges combine with the equality filter. For example, CodChamadoI = 100 and
            ' CodChamadoF = 200 produce P.COD_CHAMADO >= 100 AND P.COD_CHAMADO <= 200, which
            ' includes both ends. Setting CodChamado = 150 as well adds a third condition ANDed
            ' with the two bounds.
            If Not Filtro.CodChamadoI Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.COD_CHAMADO >= @CodChamadoI ")
                oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
            End If
            If Not Filtro.CodChamadoF Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.COD_CHAMADO <= @CodChamadoF ")
                oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
            End If
            If Filtro.CodCliente <> String.Empty Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.COD_CLIENTE LIKE @CodCliente ")
                oCmd.Parameters.AddWithValue("@CodCliente", Filtro.CodCliente)
            End If
            If Not Filtro.CodPaciente Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.COD_PACIENTE = @CodPaciente ")
                oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
            End If
            If Not Filtro.CodPacienteI Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.COD_PACIENTE >= @CodPacienteI ")
                oCmd.Parameters.AddWithValue("@CodPacienteI", Filtro.CodPacienteI.Value)
            End If
            If Not Filtro.CodPacienteF Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.COD_PACIENTE <= @CodPacienteF ")
                oCmd.Parameters.AddWithValue("@CodPacienteF", Filtro.CodPacienteF.Value)
            End If
            If Not Filtro.Idade Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.IDADE = @Idade ")
                oCmd.Parameters.AddWithValue("@Idade", Filtro.Idade.Value)
            End If
            If Not Filtro.IdadeI Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.IDADE >= @IdadeI ")
                oCmd.Parameters.AddWithValue("@IdadeI", Filtro.IdadeI.Value)
            End If
            If Not Filtro.IdadeF Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.IDADE <= @IdadeF ")
                oCmd.Parameters.AddWithValue("@IdadeF", Filtro.IdadeF.Value)
            End If
            If Not Filtro.IdentIgnorada Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.IDENT_IGNORADA = @IdentIgnorada ")
                oCmd.Parameters.AddWithValue("@IdentIgnorada", Filtro.IdentIgnorada.Value)
            End If
            If Not Filtro.Meses Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.MESES = @Meses ")
                oCmd.Parameters.AddWithValue("@Meses", Filtro.Meses.Value)
            End If
            If Not Filtro.MesesI Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.MESES >= @MesesI ")
                oCmd.Parameters.AddWithValue("@MesesI", Filtro.MesesI.Value)
            End If
            If Not Filtro.MesesF Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.MESES <= @MesesF ")
                oCmd.Parameters.AddWithValue("@MesesF", Filtro.MesesF.Value)
            End If
            If Filtro.Nome <> String.Empty Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.NOME LIKE @Nome ")
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

            If Filtro.NomeCliente <> String.Empty Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(" P.NOME_CLIENTE LIKE @NOME_CLIENTE ")
                oCmd.Parameters.AddWithValue("@NOME_CLIENTE", Filtro.NomeCliente)
            End If

            If Not Filtro.Ordem Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.ordem = @Ordem ")
                oCmd.Parameters.AddWithValue("@Ordem", Filtro.Ordem.Value)
            End If
            If Not Filtro.OrdemI Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.ordem >= @OrdemI ")
                oCmd.Parameters.AddWithValue("@OrdemI", Filtro.OrdemI.Value)
            End If
            If Not Filtro.OrdemF Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.ordem <= @OrdemF ")
                oCmd.Parameters.AddWithValue("@OrdemF", Filtro.OrdemF.Value)
            End If
            If Filtro.Sexo <> String.Empty Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.SEXO LIKE @Sexo ")
                oCmd.Parameters.AddWithValue("@Sexo", Filtro.Sexo)
            End If
            If Not Filtro.Situacao Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.SITUACAO = @Situacao ")
                oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
            End If
            If Not Filtro.SituacaoI Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.SITUACAO >= @SituacaoI ")
                oCmd.Parameters.AddWithValue("@SituacaoI", Filtro.SituacaoI.Value)
            End If
            If Not Filtro.SituacaoF Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.SITUACAO <= @SituacaoF ")
                oCmd.Parameters.AddWithValue("@SituacaoF", Filtro.SituacaoF.Value)
            End If
            ' This filter excludes one SITUACAO value. Under SQL comparison rules, rows whose
            ' SITUACAO is NULL fail <> as well as = and the range tests, so any SITUACAO filter
            ' also drops patients with no situation.
            If Not Filtro.SituacaoDiferente Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.SITUACAO <> @SituacaoDiferente ")
                oCmd.Parameters.AddWithValue("@SituacaoDiferente", Filtro.SituacaoDiferente.Value)
            End If
            If Not Filtro.TipoCliente Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.TIPO_CLIENTE = @TipoCliente ")
                oCmd.Parameters.AddWithValue("@TipoCliente", Filtro.TipoCliente.Value)
            End If
            If Not Filtro.TipoClienteI Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.TIPO_CLIENTE >= @TipoClienteI ")
                oCmd.Parameters.AddWithValue("@TipoClienteI", Filtro.TipoClienteI.Value)
            End If
            If Not Filtro.TipoClienteF Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.TIPO_CLIENTE <= @TipoClienteF ")
                oCmd.Parameters.AddWithValue("@TipoClienteF", Filtro.TipoClienteF.Value)
            End If
            ' The comparison uses the same CAST to INT as SqlSelect and keeps only rows whose
            ' stamp is greater than the given value. The number is written into the SQL text
            ' through AppendFormat, so no parameter is added for it.
            If Not Filtro.Timestamp Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
            If Filtro.CpfCnpj <> String.Empty Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.CPF_CNPJ LIKE @CPF_CNPJ ")
                oCmd.Parameters.AddWithValue("@CPF_CNPJ", Filtro.CpfCnpj)
            End If
            ' The team subquery is added only when both CodEquipe and CodChamado are set. It keeps
            ' patients that have a decision with an event from the given team, limited to patients
            ' of the given call. It reuses @CodChamado, which the CodChamado block above has
            ' already added because that property is known to be set here. The outer P.COD_CHAMADO
            ' equality from that block still applies as well. VB's And evaluates both sides, which
            ' here only read properties.
            If Not Filtro.CodEquipe Is Nothing And Not Filtro.CodChamado Is Nothing Then
                sb.Append(DBUtil.WhereAnd(bWhere))
                sb.Append(Chr(9) & "P.COD_PACIENTE IN (  ")
                sb.Append(Chr(9) & "SELECT" & Chr(9) & "DISTINCT D.COD_PACIENTE ")
                sb.Append(Chr(9) & "FROM" & Chr(9) & "DECISOES D ")
                sb.Append(Chr(9) & Chr(9) & Chr(9) & "INNER JOIN EVENTOS E" & Chr(9) & "ON D.COD_DECISAO = E.COD_DECISAO ")
                sb.Append(Chr(9) & Chr(9) & Chr(9) & "INNER JOIN PACIENTES P1" & Chr(9) & "ON D.COD_PACIENTE = P1.COD_PACIENTE ")
                sb.Append(Chr(9) & "WHERE" & Chr(9) & "E.COD_EQUIPE = @CodEquipe")

                sb.Append(Chr(9) & "AND" & Chr(9) & Chr(9) & "P1.COD_CHAMADO = @CodChamado ) ")

                ' @CodChamado is not added again: it already holds Filtro.CodChamado from the
                ' block above, and the subquery refers to that same parameter.
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the base SELECT on PACIENTES P, which ends at the FROM clause with no WHERE or ORDER
    ''' BY so callers can append to it. The column names match those CarregaDR reads by name, so a
    ''' new column must be added both here and there. The word SELECT appears once at the start;
    ''' CarregaArray, CarregaDTViewer and PacientesAbertosDaEquipe depend on this when they Replace
    ''' it to insert TOP or DISTINCT.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSQL As New StringBuilder
        sSQL.Append("SELECT" & Chr(9) & "P.BANDEIRAS ")
        sSQL.Append(Chr(9) & ",P.COD_CA ")
        sSQL.Append(Chr(9) & ",P.COD_CHAMADO ")
        sSQL.Append(Chr(9) & ",P.COD_CLIENTE ")
        sSQL.Append(Chr(9) & ",P.COD_PACIENTE ")
        sSQL.Append(Chr(9) & ",P.IDADE ")
        sSQL.Append(Chr(9) & ",P.IDENT_IGNORADA ")
        sSQL.Append(Chr(9) & ",P.MAE_NOME ")
        sSQL.Append(Chr(9) & ",P.MESES ")
        sSQL.Append(Chr(9) & ",P.MUNICIPIO ")
        sSQL.Append(Chr(9) & ",P.NOME ")
        sSQL.Append(" ,P.NOME_CLIENTE ")
        sSQL.Append(Chr(9) & ",P.ordem ")
        sSQL.Append(Chr(9) & ",P.SEXO ")
        sSQL.Append(Chr(9) & ",P.SITUACAO ")
        sSQL.Append(Chr(9) & ",P.TIPO_CLIENTE ")
        sSQL.Append(Chr(9) & ",P.CPF_CNPJ ")
        ' TSTAMP is cast to INT and aliased back to TSTAMP. CarregaDR therefore stores an integer,
        ' and Salva's concurrency test later compares that integer against the same cast of the
        ' stored column.
        sSQL.Append(Chr(9) & ",CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        sSQL.Append("FROM" & Chr(9) & "PACIENTES P ")
        Return sSQL.ToString
    End Function
    ''' <summary>
    ''' Copies the reader's current row into obj's fields by column name. The reader must already be
    ''' positioned by a Read that returned True, and it must contain every column listed in
    ''' SqlSelect; CarregaDT's shorter column list cannot be used here. NULL text columns become
    ''' String.Empty and NULL numeric columns become Nothing. Because Salva writes empty text as
    ''' NULL, an empty text field reads back as empty.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOPaciente)
        If oDR("BANDEIRAS") IsNot DBNull.Value Then
            obj._Bandeiras = oDR("BANDEIRAS")
        Else
            obj._Bandeiras = String.Empty
        End If
        If oDR("COD_CA") IsNot DBNull.Value Then
            obj._CodCa = oDR("COD_CA")
        Else
            obj._CodCa = Nothing
        End If
        If oDR("COD_CHAMADO") IsNot DBNull.Value Then
            obj._CodChamado = oDR("COD_CHAMADO")
        Else
            obj._CodChamado = Nothing
        End If
        ' COD_CLIENTE is the one text column that becomes Nothing rather than String.Empty.
        ' Salva's <> String.Empty test treats Nothing as empty, so saving the object again still
        ' writes NULL.
        If oDR("COD_CLIENTE") IsNot DBNull.Value Then
            obj._CodCliente = oDR("COD_CLIENTE")
        Else
            obj._CodCliente = Nothing
        End If
        If oDR("COD_PACIENTE") IsNot DBNull.Value Then
            obj._CodPaciente = oDR("COD_PACIENTE")
        Else
            obj._CodPaciente = Nothing
        End If
        If oDR("IDADE") IsNot DBNull.Value Then
            obj._Idade = oDR("IDADE")
        Else
            obj._Idade = Nothing
        End If
        If oDR("IDENT_IGNORADA") IsNot DBNull.Value Then
            obj._IdentIgnorada = oDR("IDENT_IGNORADA")
        Else
            obj._IdentIgnorada = Nothing
        End If
        If oDR("MAE_NOME") IsNot DBNull.Value Then
            obj._MaeNome = oDR("MAE_NOME")
        Else
            obj._MaeNome = String.Empty
        End If
        ' MESES and MUNICIPIO are converted explicitly with CInt. The other columns are assigned
        ' from the reader's Object value and rely on implicit conversion to the field's type, so a
        ' change of column type shows up there as a cast error at run time.
        If oDR("MESES") IsNot DBNull.Value Then
            obj._Meses = CInt(oDR("MESES"))
        Else
            obj._Meses = Nothing
        End If
        If oDR("MUNICIPIO") IsNot DBNull.Value Then
            obj._Municipio = CInt(oDR("MUNICIPIO"))
        Else
            obj._Municipio = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = oDR("NOME")
        Else
            obj._Nome = String.Empty
        End If

        If oDR("NOME_CLIENTE") IsNot DBNull.Value Then
            obj._NomeCliente = oDR("NOME_CLIENTE")
        Else
            obj._NomeCliente = String.Empty
        End If
        If oDR("ordem") IsNot DBNull.Value Then
            obj._Ordem = oDR("ordem")
        Else
            obj._Ordem = Nothing
        End If
        If oDR("SEXO") IsNot DBNull.Value Then
            obj._Sexo = oDR("SEXO")
        Else
            obj._Sexo = String.Empty
        End If
        If oDR("SITUACAO") IsNot DBNull.Value Then
            obj._Situacao = oDR("SITUACAO")
        Else
            obj._Situacao = Nothing
        End If
        If oDR("TIPO_CLIENTE") IsNot DBNull.Value Then
            obj._TipoCliente = oDR("TIPO_CLIENTE")
        Else
            obj._TipoCliente = Nothing
        End If
        If oDR("CPF_CNPJ") IsNot DBNull.Value Then
            obj._CpfCnpj = oDR("CPF_CNPJ")
        Else
            obj.CpfCnpj = String.Empty
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Returns every patient that matches Filtro as a typed array, built with SqlSelect,
    ''' MontaFiltros and CarregaDR. An nMaxReg above zero limits the number of rows with TOP; zero
    ''' or a negative value means no limit. UseDB chooses the database only when Trans is Nothing,
    ''' since otherwise the transaction's connection is used. Errors after the connection is
    ''' obtained are wrapped and thrown after the release.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroPaciente, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOPaciente()
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alObjs As New ArrayList
        Dim obj As BOPaciente

        'Determina a conexão com o banco de dados.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("Pacientes: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                'Monta a SQL de carga
                sSQL = New StringBuilder
                sSQL.Append(SqlSelect())
                ' StringBuilder.Replace changes every occurrence of SELECT in the builder. It runs
                ' before MontaFiltros, while SqlSelect's single SELECT is the only one present, so
                ' the CodEquipe subquery added later keeps a plain SELECT. For example, nMaxReg =
                ' 50 turns the start into SELECT TOP 50 followed by a tab and P.BANDEIRAS.
                If nMaxReg > 0 Then
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' bWhere is the WHERE flag, starting False.
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)
                ' Filtro must not be Nothing here. MontaFiltros accepts Nothing, but this line
                ' reads OrderbyAsc, and the resulting error reaches the caller as the array-load
                ' ApplicationException. Unless OrderbyAsc is True, the query has no ORDER BY and
                ' the server decides the row order.
                If Filtro.OrderbyAsc.HasValue AndAlso Filtro.OrderbyAsc.Value Then
                    sSQL.Append(" ORDER BY COD_PACIENTE ASC ")
                End If
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader
                ' A new BOPaciente is created for each row, so every array element is its own
                ' instance filled by CarregaDR.
                While oDR.Read
                    obj = New BOPaciente
                    CarregaDR(oDR, obj)
                    alObjs.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            excp = New ApplicationException("Erro durante a carga do array de pacientes. ", ex)
        End Try
        'Libera a conexão
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If
        If Not excp Is Nothing Then
            Throw excp
        Else
            ' ToArray with the element type builds a BOPaciente() directly from the ArrayList;
            ' when no rows match, the result is a zero-length array rather than Nothing.
            Return CType(alObjs.ToArray(GetType(BOPaciente)), BOPaciente())
        End If
    End Function
    ''' <summary>
    ''' Returns patients whose SITUACAO is not 3 and who have a decision for the given team with no
    ''' qualifying event on that decision or on any later decision of the same patient for the same
    ''' team. The rows are mapped by CarregaDR like the other loaders. An optional call code removes
    ''' that call's patients from the result. Connection handling and error wrapping follow
    ''' CarregaArray.
    ''' </summary>
    Friend Shared Function PacientesAbertosDaEquipe(ByVal codEquipe As Integer, ByVal codChamado As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOPaciente()
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim alObjs As New ArrayList
        Dim obj As BOPaciente

        'Determina a conexão com o banco de dados.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("Pacientes: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                'Monta a SQL de carga
                sSQL = New StringBuilder
                sSQL.Append(SqlSelect())
                ' Joining to DECISOES gives one row per decision, so a patient with several
                ' decisions for the team would repeat; DISTINCT reduces these to one row because
                ' all the selected columns come from P. The Replace runs before the subqueries are
                ' appended, so their SELECTs are not changed.
                sSQL.Replace("SELECT", "SELECT DISTINCT")
                sSQL.Append(" INNER JOIN DECISOES D" & Chr(9) & "ON P.COD_PACIENTE = D.COD_PACIENTE ")
                sSQL.AppendFormat("WHERE P.SITUACAO <> {0} ", 3.ToString)
                sSQL.Append(" AND" & Chr(9) & "D.COD_EQUIPE = @CodEquipe ")
                ' For the decision row D, the subquery checks the events of every decision X of
                ' the same patient and team with DATAHORA at or after D.DATAHORA, D included. The
                ' row is kept only if none of those events has EVENTO 7, or EVENTO 9 with
                ' SITUACAO_EQUIPE 2. For example, with decisions at T1 < T2, such an event on T2's
                ' decision removes both rows. If the event is on T1's decision instead, only the
                ' T1 row is removed and the T2 row still returns the patient.
                sSQL.Append(" AND NOT EXISTS ( ")
                sSQL.Append("     SELECT  1 FROM EVENTOS E ")
                sSQL.Append("     WHERE   E.COD_DECISAO IN ( ")
                sSQL.Append(Chr(9) & Chr(9) & "    SELECT X.COD_DECISAO ")
                sSQL.Append(" " & Chr(9) & Chr(9) & "FROM DECISOES X ")
                sSQL.Append(" " & Chr(9) & Chr(9) & "WHERE X.COD_PACIENTE = P.COD_PACIENTE ")
                sSQL.Append(" " & Chr(9) & Chr(9) & "AND X.COD_EQUIPE = @CodEquipe ")
                sSQL.Append(" " & Chr(9) & Chr(9) & "AND" & Chr(9) & "X.DATAHORA >= D.DATAHORA) ")
                sSQL.AppendFormat(" AND ( E.EVENTO = {0} Or ( E.EVENTO = {1} And E.SITUACAO_EQUIPE = {2}))) ", 7.ToString, 9.ToString, 2.ToString)
                ' Under SQL comparison rules, <> also drops patients whose COD_CHAMADO is NULL, so
                ' passing a call code can remove more rows than just that call's patients.
                If Not codChamado Is Nothing Then
                    sSQL.Append(" AND P.COD_CHAMADO <> @CodChamado ")
                    oCmd.Parameters.AddWithValue("@CodChamado", codChamado)
                End If
                ' The query text refers to @CodEquipe twice, in the outer join condition and in
                ' the subquery, and this single parameter supplies both.
                oCmd.Parameters.AddWithValue("@CodEquipe", codEquipe)
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                oDR = oCmd.ExecuteReader
                While oDR.Read
                    obj = New BOPaciente
                    CarregaDR(oDR, obj)
                    alObjs.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            excp = New ApplicationException("Erro durante a carga do array de pacientes. ", ex)
        End Try
        'Libera a conexão
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If
        If Not excp Is Nothing Then
            Throw excp
        Else
            Return CType(alObjs.ToArray(GetType(BOPaciente)), BOPaciente())
        End If
    End Function
    ''' <summary>
    ''' Inserts or updates one patient. Without Trans, it opens its own connection and transaction
    ''' and commits them on success. With Trans, it runs inside the caller's transaction and never
    ''' commits or rolls that transaction back. After a successful call, an inserted object holds
    ''' its new code, and any non-SaveAs object holds its current stamp. Errors are wrapped with a
    ''' duplicate-key or save message.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOPaciente, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim bExt As Boolean
        Dim bInsert As Boolean

        'Determina a conexão com o banco de dados.
        If Trans Is Nothing Then
            bExt = False
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPACIENTESSingular")), ex)
            End Try
        Else
            bExt = True
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            ' The method's own transaction makes the write and the following identity and stamp
            ' reads one unit. Storing it in Trans lets the code below use one variable whichever
            ' way the transaction was obtained.
            If Not bExt Then
                Trans = oConn.BeginTransaction
            End If
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = oConn
                cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                'Monta SQL para a gravação de dados. INSERT ou UPDATE
                sSQL = New StringBuilder
                With cmd
                    ' VB evaluates And before Or, so this condition means: no code, or SaveAs with
                    ' a code. Both cases insert and everything else updates. For example, code
                    ' Nothing inserts; code 42 with SaveAs False updates row 42; code 42 with
                    ' SaveAs True inserts. Or and And do not short-circuit, but both sides only
                    ' read fields.
                    If obj._CodPaciente Is Nothing Or obj.SaveAs And Not obj._CodPaciente Is Nothing Then
                        bInsert = True
                        'Monta a SQL de inclusão.
                        sSQL.Append("INSERT INTO PACIENTES( ")
                        sSQL.Append(Chr(9) & "BANDEIRAS ")
                        sSQL.Append(Chr(9) & ",COD_CA ")
                        sSQL.Append(Chr(9) & ",COD_CHAMADO ")
                        sSQL.Append(Chr(9) & ",COD_CLIENTE ")
                        sSQL.Append(Chr(9) & ",IDADE ")
                        sSQL.Append(Chr(9) & ",IDENT_IGNORADA ")
                        sSQL.Append(Chr(9) & ",MAE_NOME ")
                        sSQL.Append(Chr(9) & ",MESES ")
                        sSQL.Append(Chr(9) & ",MUNICIPIO ")
                        sSQL.Append(Chr(9) & ",NOME ")
                        sSQL.Append(" ,NOME_CLIENTE ")
                        sSQL.Append(Chr(9) & ",ordem ")
                        sSQL.Append(Chr(9) & ",SEXO ")
                        sSQL.Append(Chr(9) & ",SITUACAO ")
                        sSQL.Append(Chr(9) & ",TIPO_CLIENTE ")
                        sSQL.Append(Chr(9) & ",CPF_CNPJ ")
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append(Chr(9) & "@BANDEIRAS ")
                        sSQL.Append(Chr(9) & ",@COD_CA ")
                        sSQL.Append(Chr(9) & ",@COD_CHAMADO ")
                        sSQL.Append(Chr(9) & ",@COD_CLIENTE ")
                        sSQL.Append(Chr(9) & ",@IDADE ")
                        sSQL.Append(Chr(9) & ",@IDENT_IGNORADA ")
                        sSQL.Append(Chr(9) & ",@MAE_NOME ")
                        sSQL.Append(Chr(9) & ",@MESES ")
                        sSQL.Append(Chr(9) & ",@MUNICIPIO ")
                        sSQL.Append(Chr(9) & ",@NOME ")
                        sSQL.Append(" ,@NOME_CLIENTE ")
                        sSQL.Append(Chr(9) & ",@ordem ")
                        sSQL.Append(Chr(9) & ",@SEXO ")
                        sSQL.Append(Chr(9) & ",@SITUACAO ")
                        sSQL.Append(Chr(9) & ",@TIPO_CLIENTE ")
                        sSQL.Append(Chr(9) & ",@CPF_CNPJ ")
                        sSQL.Append(") ")

                        ' SaveAs with a code inserts the caller's own COD_PACIENTE by splicing it
                        ' in after COD_CHAMADO in both lists. ",COD_CHAMADO" does not match
                        ' ",@COD_CHAMADO", so each Replace hits one place only. bInsert is cleared
                        ' so the supplied code is kept and no generated key is read back. A SaveAs
                        ' with no code stays a plain insert.
                        If obj.SaveAs AndAlso obj._CodPaciente IsNot Nothing Then
                            bInsert = False
                            sSQL.Replace(",COD_CHAMADO", ",COD_CHAMADO ,COD_PACIENTE ")
                            sSQL.Replace(",@COD_CHAMADO", ",@COD_CHAMADO ,@COD_PACIENTE ")
                        End If

                    Else
                        'Monta a SQL de atualização
                        sSQL.Append("UPDATE PACIENTES SET ")
                        sSQL.Append(Chr(9) & "BANDEIRAS = @BANDEIRAS ")
                        sSQL.Append(Chr(9) & ",COD_CA = @COD_CA ")
                        sSQL.Append(Chr(9) & ",COD_CHAMADO = @COD_CHAMADO ")
                        sSQL.Append(Chr(9) & ",COD_CLIENTE = @COD_CLIENTE ")
                        sSQL.Append(Chr(9) & ",IDADE = @IDADE ")
                        sSQL.Append(Chr(9) & ",IDENT_IGNORADA = @IDENT_IGNORADA ")
                        sSQL.Append(Chr(9) & ",MAE_NOME = @MAE_NOME ")
                        sSQL.Append(Chr(9) & ",MESES = @MESES ")
                        sSQL.Append(Chr(9) & ",MUNICIPIO = @MUNICIPIO ")
                        sSQL.Append(Chr(9) & ",NOME = @NOME ")
                        sSQL.Append(" ,NOME_CLIENTE = @NOME_CLIENTE")
                        sSQL.Append(Chr(9) & ",ordem = @ordem ")
                        sSQL.Append(Chr(9) & ",SEXO = @SEXO ")
                        sSQL.Append(Chr(9) & ",SITUACAO = @SITUACAO ")
                        sSQL.Append(Chr(9) & ",TIPO_CLIENTE = @TIPO_CLIENTE ")
                        sSQL.Append(Chr(9) & ",CPF_CNPJ = @CPF_CNPJ ")
                        sSQL.Append("WHERE" & Chr(9) & "COD_PACIENTE = @COD_PACIENTE ")
                        ' This is the only place the update path binds @COD_PACIENTE. The later
                        ' SaveAs check cannot also be True on this path, because reaching the
                        ' update branch requires SaveAs to be False.
                        .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
                        'Controle de concorrência otimista
                        sSQL.Append("AND" & Chr(9) & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' obj._Tstamp was set by CarregaDR or by the read-back at the end of a
                        ' previous Salva. If the row was changed elsewhere since then, or no
                        ' longer exists, the UPDATE matches no row and the zero-count branch below
                        ' raises WDadoAlteradoM.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' This is True only on the insert path, for SaveAs with a code, matching the
                    ' @COD_PACIENTE that the Replace calls above spliced into both lists.
                    If obj.SaveAs AndAlso obj._CodPaciente IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
                    End If

                    ' Empty or Nothing text is stored as NULL, and an explicit SqlDbType gives
                    ' that NULL parameter a type. CarregaDR turns NULL back into String.Empty, so
                    ' empty and NULL text are treated as the same value.
                    If obj._Bandeiras <> String.Empty Then
                        .Parameters.AddWithValue("@BANDEIRAS", obj._Bandeiras)
                    Else
                        .Parameters.Add("@BANDEIRAS", SqlDbType.VarChar)
                        .Parameters("@BANDEIRAS").Value = DBNull.Value
                    End If
                    ' Is and = have the same precedence and are evaluated left to right, so this
                    ' reads as (obj._CodCa Is Nothing) = False, which is True when a value is
                    ' present.
                    If obj._CodCa Is Nothing = False Then
                        .Parameters.AddWithValue("@COD_CA", obj._CodCa.Value)
                    Else
                        .Parameters.Add("@COD_CA", SqlDbType.Int)
                        .Parameters("@COD_CA").Value = DBNull.Value
                    End If
                    If obj._CodChamado Is Nothing = False Then
                        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    Else
                        .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                        .Parameters("@COD_CHAMADO").Value = DBNull.Value
                    End If
                    If obj._CodCliente <> String.Empty Then
                        .Parameters.AddWithValue("@COD_CLIENTE", obj._CodCliente)
                    Else
                        .Parameters.Add("@COD_CLIENTE", SqlDbType.VarChar)
                        .Parameters("@COD_CLIENTE").Value = DBNull.Value
                    End If
                    If obj._Idade Is Nothing = False Then
                        .Parameters.AddWithValue("@IDADE", obj._Idade.Value)
                    Else
                        .Parameters.Add("@IDADE", SqlDbType.Int)
                        .Parameters("@IDADE").Value = DBNull.Value
                    End If
                    If obj._IdentIgnorada Is Nothing = False Then
                        .Parameters.AddWithValue("@IDENT_IGNORADA", obj._IdentIgnorada.Value)
                    Else
                        .Parameters.Add("@IDENT_IGNORADA", SqlDbType.Bit)
                        .Parameters("@IDENT_IGNORADA").Value = DBNull.Value
                    End If
                    If obj._MaeNome <> String.Empty Then
                        .Parameters.AddWithValue("@MAE_NOME", obj._MaeNome)
                    Else
                        .Parameters.Add("@MAE_NOME", SqlDbType.VarChar)
                        .Parameters("@MAE_NOME").Value = DBNull.Value
                    End If
                    If obj._Meses Is Nothing = False Then
                        .Parameters.AddWithValue("@MESES", obj._Meses.Value)
                    Else
                        .Parameters.Add("@MESES", SqlDbType.Int)
                        .Parameters("@MESES").Value = DBNull.Value
                    End If
                    If obj._Municipio Is Nothing = False Then
                        .Parameters.AddWithValue("@MUNICIPIO", obj._Municipio.Value)
                    Else
                        .Parameters.Add("@MUNICIPIO", SqlDbType.Int)
                        .Parameters("@MUNICIPIO").Value = DBNull.Value
                    End If
                    If obj._Nome <> String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = DBNull.Value
                    End If

                    If obj.NomeCliente <> String.Empty Then
                        .Parameters.AddWithValue("@NOME_CLIENTE", obj.NomeCliente)
                    Else
                        .Parameters.Add("@NOME_CLIENTE", SqlDbType.VarChar)
                        .Parameters("@NOME_CLIENTE").Value = DBNull.Value
                    End If

                    If obj._Ordem Is Nothing = False Then
                        .Parameters.AddWithValue("@ordem", obj._Ordem.Value)
                    Else
                        .Parameters.Add("@ordem", SqlDbType.Int)
                        .Parameters("@ordem").Value = DBNull.Value
                    End If
                    If obj._Sexo <> String.Empty Then
                        .Parameters.AddWithValue("@SEXO", obj._Sexo)
                    Else
                        .Parameters.Add("@SEXO", SqlDbType.Char)
                        .Parameters("@SEXO").Value = DBNull.Value
                    End If
                    If obj._Situacao Is Nothing = False Then
                        .Parameters.AddWithValue("@SITUACAO", obj._Situacao.Value)
                    Else
                        .Parameters.Add("@SITUACAO", SqlDbType.Int)
                        .Parameters("@SITUACAO").Value = DBNull.Value
                    End If
                    If obj._TipoCliente Is Nothing = False Then
                        .Parameters.AddWithValue("@TIPO_CLIENTE", obj._TipoCliente.Value)
                    Else
                        .Parameters.Add("@TIPO_CLIENTE", SqlDbType.Int)
                        .Parameters("@TIPO_CLIENTE").Value = DBNull.Value
                    End If
                    If obj._CpfCnpj <> String.Empty Then
                        .Parameters.AddWithValue("@CPF_CNPJ", obj._CpfCnpj)
                    Else
                        .Parameters.Add("@CPF_CNPJ", SqlDbType.VarChar)
                        .Parameters("@CPF_CNPJ").Value = DBNull.Value
                    End If


                    .CommandText = sSQL.ToString
                    ' A zero row count is treated as a concurrency conflict; on the update path it
                    ' means the stamp did not match or the row was missing. Only a transaction
                    ' begun here is rolled back. GoTo Sair leaves the Using and the Try, so the
                    ' Finally still releases the connection before Sair throws the stored error.
                    If .ExecuteNonQuery = 0 Then
                        'Registro foi alterado por outro usuário.
                        excp = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabPACIENTESSingular")))
                        If Not bExt Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        GoTo Sair
                    End If
                End With
                ' @@IDENTITY returns the last identity value generated in the current session. It
                ' is read on the same connection and transaction directly after the INSERT. The
                ' parameters are cleared because this statement takes none.
                If bInsert Then 'Força o retorno do ID gerado se a gravação fôr efetuada com o comando INSERT
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodPaciente = CInt(cmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    cmd.Parameters.Clear()
                    ' For an insert, this uses the code just read from @@IDENTITY, so the identity
                    ' block must run before this read.
                    cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PACIENTES WHERE COD_PACIENTE = @COD_PACIENTE"
                    cmd.Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
                    obj._Tstamp = CInt(cmd.ExecuteScalar())
                End If
            End Using
            ' Only a transaction begun here is committed and disposed; when Trans came from the
            ' caller, the caller decides whether to commit or roll back.
            If Not bExt Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            'Levanta a exceção a ser reportada na camada de apresentação
            If (ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then 'Violação de constraint de PK ou UNIQUE
                ' Both duplicate-key numbers lead to the already-registered message. Every other
                ' SQL error gets the generic save message, with the SqlException kept as the inner
                ' exception.
                excp = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabPACIENTESSingular"), String.Empty), ex)
            Else
                excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPACIENTESSingular")), ex)
            End If
            If Not bExt AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection returns Nothing once the transaction is no longer
                ' usable, for example after the server has already rolled it back. Rollback is
                ' skipped in that case so it cannot throw and replace the error built above.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw excp
        Catch ex As Exception
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabPACIENTESSingular")), ex)
            If Not bExt AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw excp
        Finally
            ' When an insert fails at any point, even after @@IDENTITY was read, the code is
            ' cleared so obj does not keep a key from a rolled-back row. For example, if identity
            ' 57 was read but the commit fails, _CodPaciente returns to Nothing and the next Salva
            ' inserts again.
            If bInsert AndAlso excp IsNot Nothing Then obj._CodPaciente = Nothing
            If Not bExt Then
                ReleaseDBConnection(oConn)
            End If
        End Try
' Sair is reached after normal completion, when excp is Nothing, or by the GoTo from the zero-row
' branch. Both catch blocks throw before execution gets here.
Sair:
        If Not excp Is Nothing Then
            Throw excp
        End If
    End Sub
    ''' <summary>
    ''' Deletes the row with obj._CodPaciente. Transaction ownership works as in Salva: the method's
    ''' own transaction is committed or rolled back here, and a passed one is left to the caller.
    ''' obj itself is not changed, so it still holds the code of the deleted row.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOPaciente, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim bExt As Boolean

        'Determina a conexão com o banco de dados.
        If Trans Is Nothing Then
            bExt = False
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPACIENTESSingular")), ex)
            End Try
        Else
            bExt = True
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            If Not bExt Then
                Trans = oConn.BeginTransaction
            End If
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = oConn
                cmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                'Monta SQL a ser executada.
                With cmd
                    sSQL = New StringBuilder
                    sSQL.Append("DELETE FROM PACIENTES ")
                    sSQL.Append("WHERE" & Chr(9) & "COD_PACIENTE = @COD_PACIENTE ")
                    ' If obj has no code, .Value throws inside the Try. The error is reported as a
                    ' removal failure and the method's own transaction is rolled back.
                    .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
                    .CommandText = sSQL.ToString
                    ' The affected row count is ignored, so a code with no matching row returns
                    ' without an error.
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bExt Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' The dependency number chosen by SQL_POSSUI_DEPENDENCIAS gets the WErroDependenciaM
            ' message; any other SQL error gets the general removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then 'Violação de constraint 
                excp = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabPACIENTESSingular")), ex)
            Else
                excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPACIENTESSingular")), ex)
            End If
            If Not bExt Then
                ' The rollback is wrapped in its own Try so that a rollback which fails, for
                ' example because the server already ended the transaction, does not replace the
                ' error built above.
                Try
                    Trans.Rollback()
                Catch
                End Try
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabPACIENTESSingular")), ex)
            If Not bExt Then
                Try
                    Trans.Rollback()
                Catch
                End Try
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' The method's own connection is released after the catch blocks have run and before the
        ' stored error is thrown, so it is released on both success and failure.
        If Not bExt Then
            ReleaseDBConnection(oConn)
        End If
        If Not excp Is Nothing Then
            Throw excp
        End If
    End Sub
    Public Enum eComando
        cmdSelect
        cmdWhere
    End Enum
    ''' <summary>
    ''' Returns a seven-column DataTable of patients that match Filtro, sorted by call code from
    ''' highest to lowest. It uses MontaFiltros for the filters, so conditions and parameters are
    ''' the same as in CarregaArray. It does not read OrderbyAsc, so a Nothing Filtro simply applies
    ''' no filter. Connection and error messages refer to the CHAMADOS table name from ML.Valor.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroPaciente, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal sFiltroServicos As String = "") As DataTable
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim bAnd As Boolean = False
        Dim dt As New DataTable

        'Determina a conexão com o banco de dados.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                sSQL = New StringBuilder
                sSQL.Append("SELECT" & Chr(9))
                If nMaxReg > 0 Then
                    ' This query is written inline, so TOP is appended straight after SELECT
                    ' instead of being inserted with Replace.
                    sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sSQL.Append("P.COD_PACIENTE, ")
                sSQL.Append("P.COD_CHAMADO, ")
                sSQL.Append("P.NOME, ")
                sSQL.Append("P.SEXO, ")
                sSQL.Append("P.IDADE, ")
                sSQL.Append("P.MESES, ")
                sSQL.Append("P.SITUACAO ")
                ' The READPAST hint makes SQL Server skip rows locked by other transactions
                ' instead of waiting, so rows being written at that moment are left out of the
                ' result.
                sSQL.Append("FROM" & Chr(9) & "PACIENTES P WITH(READPAST) ")
                MontaFiltros(Filtro, sSQL, oCmd, bAnd)
                ' ORDER BY 2 refers to the second selected column, P.COD_CHAMADO, so changing the
                ' column order changes the sort.
                sSQL.Append("ORDER BY 2 DESC ")
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                dt = New DataTable
                Using da As New SqlClient.SqlDataAdapter(oCmd)
                    ' SqlDataAdapter.Fill adds one DataRow per result row, with columns named as
                    ' in the SELECT list.
                    da.Fill(dt)
                    da.Dispose()
                End Using
            End Using
        Catch ex As Exception
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try
        'Libera a conexão
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If
        If Not excp Is Nothing Then
            Throw excp
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Returns the full SqlSelect columns for patients matching Filtro as a DataTable, with an
    ''' optional TOP limit and no ORDER BY. Without Trans it always uses the production database.
    ''' When dTable is given, Fill adds the rows to that table and the same instance is returned.
    ''' OrderbyAsc is not read, so a Nothing Filtro returns unfiltered rows.
    ''' </summary>
    Public Shared Function CarregaDTViewer(ByVal Filtro As FiltroPaciente, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal dTable As DataTable = Nothing) As DataTable
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim dt As DataTable
        Dim bAnd As Boolean = False

        ' With a caller's table, Fill adds any columns that are not already there and appends the
        ' new rows to those already present.
        If dTable Is Nothing Then
            dt = New DataTable
        Else
            dt = dTable
        End If

        'Determina a conexão com o banco de dados.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Paciente: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                'Monta a SQL de carga
                sSQL = New StringBuilder
                sSQL.Append(SqlSelect())
                If nMaxReg > 0 Then
                    sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                MontaFiltros(Filtro, sSQL, oCmd, bAnd)
                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                Using da As New SqlClient.SqlDataAdapter(oCmd)
                    da.Fill(dt)
                    da.Dispose()
                End Using
            End Using
        Catch ex As Exception
            excp = New ApplicationException("Erro durante a carga do data table do Paciente. ", ex)
        End Try
        'Libera a conexão
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If
        If Not excp Is Nothing Then
            Throw excp
        Else
            Return dt
        End If
    End Function
    ''' <summary>
    ''' Returns one row per pairing of a call classification with a patient of that call, for calls
    ''' whose start time falls in the given range, optionally limited to one classification. Each
    ''' row shows the patient's last decision as a label and a hospital name. The default database
    ''' is DataWarehouse. Any nonzero nMaxReg adds TOP.
    ''' </summary>
    Public Shared Function CarregaDTConsultaChObservacoes(ByVal dDataInicio As DateTime, ByVal dDataFim As DateTime, ByVal CodObs As System.Nullable(Of Integer), Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.DataWarehouse) As DataTable
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim bAnd As Boolean = False
        Dim dt As New DataTable
        Dim sTipoCliente As String = String.Empty

        'Determina a conexão com o banco de dados.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                ' The command timeout is set to the connection's timeout in seconds; for example,
                ' a 15-second connection timeout replaces SqlCommand's 30-second default with 15
                ' seconds.
                oCmd.CommandTimeout = oConn.ConnectionTimeout
                sSQL = New StringBuilder
                sSQL.Append(" SELECT  ")
                If nMaxReg <> 0 Then
                    sSQL.AppendFormat(" TOP {0} ", nMaxReg.ToString)
                End If
                sSQL.Append(" CH.HORA_INICIO, CH.COD_CHAMADO AS CHAMADO,   ")
                sSQL.Append(" CL.NOME AS CLASSIFICACAO,  ")
                sSQL.Append(" P.NOME AS PACIENTE, ")
                ' The CASE turns the decision code into a label. Any other code, or NULL when the
                ' LEFT JOIN finds no decision, falls to the ELSE label.
                sSQL.Append(" Case D.DECISAO ")
                sSQL.Append(" WHEN 1  THEN 'Intervenção Necessária e Possível' ")
                sSQL.Append(" WHEN 2  THEN 'Intervenção Necessária e Sem Meios' ")
                sSQL.Append(" WHEN 3  THEN 'Intervenção Não Pertinente' ")
                sSQL.Append(" WHEN 4  THEN 'Sem Dados Para Decidir' ")
                sSQL.Append(" WHEN 5  THEN 'Não Atribuída' ")
                sSQL.Append(" WHEN 6  THEN 'Remoção Necessária e Possível' ")
                sSQL.Append(" WHEN 7  THEN 'Remoção Não Necessária' ")
                sSQL.Append(" WHEN 8  THEN 'APH Não Realizado' ")
                sSQL.Append(" WHEN 9  THEN 'Cancelado' ")
                sSQL.Append(" WHEN 10 THEN 'Mantido em Regulação' ")
                sSQL.Append(" WHEN 11 THEN 'Transferido para o Apoio da Regulação' ")
                sSQL.Append(" ELSE 'Decisão Não Definida' ")
                sSQL.Append(" END AS DESCISAO, ")
                ' The hospital name comes first from the decision's destination hospital, then
                ' from the hospital of the call's destination location, and otherwise from the
                ' fixed text.
                sSQL.Append(" ISNULL(H.NOME, ISNULL(HT.NOME, 'Não registrado')) AS HOSPITAL ")
                sSQL.Append(" FROM CLASSIFICACOES_CHAMADOS CLCH ")
                sSQL.Append(" INNER JOIN CLASSIFICACOES CL ON CL.COD_CLASSIFICACAO  = CLCH.COD_CLASSIFICACAO  ")
                sSQL.Append(" INNER JOIN CHAMADOS CH ON CH.COD_CHAMADO = CLCH.COD_CHAMADO  ")
                sSQL.Append(" INNER JOIN PACIENTES P ON CH.COD_CHAMADO = P.COD_CHAMADO ")
                ' Only the decision with the highest COD_DECISAO for each patient is joined. A
                ' patient with no decisions is still returned, with NULL decision columns.
                sSQL.Append(" LEFT OUTER JOIN DECISOES D ON D.COD_PACIENTE = P.COD_PACIENTE AND D.COD_DECISAO IN ")
                sSQL.Append("             (SELECT MAX(COD_DECISAO)  FROM DECISOES WHERE COD_PACIENTE = P.COD_PACIENTE ) ")
                sSQL.Append(" LEFT OUTER JOIN HOSPITAIS H ON H.COD_HOSPITAL = D.COD_HOSPITAL_DESTINO" & Chr(9) & " ")
                sSQL.Append(" LEFT JOIN LOCAIS LD ON LD.COD_LOCAL = ch.COD_DESTINO ")
                sSQL.Append(" LEFT OUTER JOIN HOSPITAIS HT ON HT.COD_HOSPITAL = LD.COD_HOSPITAL ")

                ' bAnd is always False at this point, so a classification filter opens the WHERE
                ' clause, and the flag makes the date block below continue it with AND.
                If CodObs IsNot Nothing Then
                    If Not bAnd Then
                        sSQL.Append(" WHERE ")
                        bAnd = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    sSQL.Append(" CLCH.COD_CLASSIFICACAO = @CodObs ")
                    oCmd.Parameters.AddWithValue("@CodObs", CodObs.Value)
                End If

                If Not bAnd Then
                    sSQL.Append(" WHERE ")
                    bAnd = True
                Else
                    sSQL.Append(" AND ")
                End If
                ' Both ends of the range are included and bound as parameters with their time
                ' parts. For example, a dDataFim at midnight leaves out calls later on that same
                ' day.
                sSQL.AppendLine(" ( CH.HORA_INICIO >= @HoraInicioI AND CH.HORA_INICIO <= @HoraInicioF )")
                oCmd.Parameters.AddWithValue("@HoraInicioI", dDataInicio)
                oCmd.Parameters.AddWithValue("@HoraInicioF", dDataFim)

                sSQL.Append(" ORDER BY CH.HORA_INICIO ")

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                dt = New DataTable
                Using da As New SqlClient.SqlDataAdapter(oCmd)
                    da.Fill(dt)
                    da.Dispose()
                End Using
            End Using
        Catch ex As Exception
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try
        'Libera a conexão
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If
        If Not excp Is Nothing Then
            Throw excp
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Builds rows for patients of calls with decisions 1 or 10, one row per account item, or one
    ''' row with empty account columns when the patient has none. A derived table first picks each
    ''' call, patient and team group's lowest qualifying decision; the outer query then adds
    ''' patient, team, decision and account details. bNova chooses patients without or with an
    ''' account, CodApropriacao and the client-type list narrow the result further, and the row
    ''' count is capped by the fixed TOP 1000000.
    ''' </summary>
    Public Shared Function CarregaDTConsultaApropriacoes(ByVal dDataInicio As DateTime, ByVal dDataFim As DateTime, ByVal bNova As Boolean, ByVal CodApropriacao As Integer, ByVal sListaTiposClientes As String, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.DataWarehouse) As DataTable
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim bAnd As Boolean = False
        Dim dt As New DataTable
        Dim sTipoCliente As String = String.Empty

        'Determina a conexão com o banco de dados.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                oCmd.CommandTimeout = oConn.ConnectionTimeout
                sSQL = New StringBuilder
                sSQL.Append(" SELECT  TOP 1000000  ")
                sSQL.Append(" CH.HORA_INICIO AS DATA, CH.COD_CHAMADO AS CHAMADO,  CH.MOTIVO AS COD_MOTIVO,   ")
                sSQL.Append(" D.COD_PACIENTE, P.NOME AS PACIENTE, P.COD_CLIENTE, P.TIPO_CLIENTE AS COD_TIPO_CLIENTE, TC.NOME AS TIPO_CLIENTE, ")
                sSQL.Append(" TE.NOME AS TIPO_EQUIPE, D.COD_EQUIPE, E.NOME AS EQUIPE, E.CNES, ")
                sSQL.Append(" D.DECISAO AS ENU_DECISAO,   ")
                sSQL.Append(" ISNULL(C.COD_CONTA, '') AS COD_CONTA, ")
                sSQL.Append(" ISNULL(CI.VALOR, '0') AS VALOR_CONTA, ")
                sSQL.Append(" ISNULL(CV.COD_INSUMO, '0') AS COD_INSUMO, ")
                sSQL.Append(" D.COD_DECISAO, D.TIPO_DECISAO, TE.COD_TIPO_EQUIPE AS COD_TIPO_EQUIPE,   ")
                sSQL.Append(" TC2.NOME as TIPO_CLIENTE_CONTA, C.COD_CLIENTE as COD_CLIENTE_CONTA ")
                sSQL.Append(" FROM  ")
                ' The derived table X groups by call, patient and team and keeps the lowest
                ' COD_DECISAO in each group. The outer query joins DECISOES on that code, so each
                ' group contributes exactly one decision.
                sSQL.Append(" (SELECT  CH.COD_CHAMADO, P.COD_PACIENTE, D.COD_EQUIPE, MIN(D.COD_DECISAO) as COD_DECISAO  ")
                sSQL.Append(" FROM PACIENTES P   ")
                sSQL.Append(" INNER JOIN DECISOES D ON D.COD_PACIENTE = P.COD_PACIENTE AND  (D.DECISAO = 1 OR D.DECISAO = 10)  ")
                ' A patient who has any decision with TIPO_DECISAO 2 and DECISAO 9 is left out
                ' entirely, whatever their other decisions.
                sSQL.Append("                 AND D.COD_PACIENTE NOT IN  (SELECT COD_PACIENTE FROM DECISOES WHERE TIPO_DECISAO = 2 AND DECISAO = 9 AND P.COD_PACIENTE = COD_PACIENTE)   ")
                sSQL.Append(" INNER JOIN CHAMADOS CH ON CH.COD_CHAMADO = P.COD_CHAMADO   ")
                sSQL.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL  ")

                ' bAnd is always False here, so this opens the derived table's WHERE clause and
                ' the later blocks continue it with AND.
                If Not bAnd Then
                    sSQL.Append(" WHERE ")
                    bAnd = True
                Else
                    sSQL.Append(" AND ")
                End If
                ' The LEFT JOIN keeps decisions that have no incident location, since
                ' IL.TIPO_CONDUTA is NULL for them. The OR test keeps those rows together with
                ' those whose TIPO_CONDUTA is not 1.
                sSQL.Append(" CH.MOTIVO IN (0,1,2)  AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")
                ' The date filter applies only when dDataInicio is not the default DateTime. Both
                ' dates are written into the SQL text as year, month and day with the time
                ' dropped, and the end is exclusive. For example, start day D1 and end day D2
                ' return calls from midnight of D1 up to, but not including, midnight of D2, so
                ' calls on D2 itself are excluded.
                If dDataInicio <> New DateTime Then
                    If Not bAnd Then
                        sSQL.Append(" WHERE ")
                        bAnd = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    sSQL.AppendFormat(" ( CH.HORA_INICIO >= CONVERT(DATETIME, '{0}-{1}-{2}', 101) AND CH.HORA_INICIO < CONVERT(DATETIME, '{3}-{4}-{5}', 101) )", dDataInicio.Year, dDataInicio.Month, dDataInicio.Day, dDataFim.Year, dDataFim.Month, dDataFim.Day)
                End If

                If sListaTiposClientes <> String.Empty Then
                    If Not bAnd Then
                        sSQL.Append(" WHERE ")
                        bAnd = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    ' The list is split on commas, and each item is trimmed of spaces and single
                    ' quotes before being bound as @TipoCl0, @TipoCl1 and so on. For example, the
                    ' input '1', '4' produces P.TIPO_CLIENTE IN ( @TipoCl0, @TipoCl1 ) with the
                    ' values 1 and 4.
                    Dim aTipos() As String = sListaTiposClientes.Split(","c)
                    Dim lstParams As New List(Of String)
                    For nTipo As Integer = 0 To aTipos.Length - 1
                        lstParams.Add("@TipoCl" & nTipo.ToString)
                        oCmd.Parameters.AddWithValue("@TipoCl" & nTipo.ToString, aTipos(nTipo).Trim.Trim("'"c))
                    Next
                    sSQL.AppendFormat(" P.TIPO_CLIENTE IN ( {0} ) ", String.Join(", ", lstParams))
                End If
                sSQL.Append(" GROUP BY CH.COD_CHAMADO, P.COD_PACIENTE, D.COD_EQUIPE ")
                sSQL.Append(" ) AS X ")
                sSQL.Append(" INNER JOIN PACIENTES P   ON X.COD_PACIENTE = P.COD_PACIENTE ")
                sSQL.Append(" INNER JOIN DECISOES D    ON D.COD_DECISAO = X.COD_DECISAO ")
                sSQL.Append(" INNER JOIN CHAMADOS CH   ON CH.COD_CHAMADO = X.COD_CHAMADO  ")
                sSQL.Append(" INNER JOIN EQUIPES E     ON E.COD_EQUIPE = X.COD_EQUIPE   ")
                sSQL.Append(" INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE    ")
                ' Because these are LEFT JOINs, a patient without an account appears once with
                ' NULL account columns, while a patient with an account gets one row per account
                ' item.
                sSQL.Append(" LEFT OUTER JOIN CONTAS C ON C.COD_PACIENTE = P.COD_PACIENTE ")
                sSQL.Append(" LEFT OUTER JOIN CONTAS_ITENS CI ON CI.COD_CONTA = C.COD_CONTA ")
                sSQL.Append(" LEFT OUTER JOIN CONTAS_VALORES CV ON CV.COD_VALOR = CI.COD_VALOR      ")
                sSQL.Append(" LEFT OUTER JOIN TIPOS_CLIENTES TC ON TC.COD_TIPO_CL = P.TIPO_CLIENTE  ")
                sSQL.Append(" LEFT OUTER JOIN TIPOS_CLIENTES TC2 ON TC2.COD_TIPO_CL = C.COD_TIPO_CL ")

                ' The earlier WHERE belongs to the derived table, so the flag is reset and the
                ' outer query opens its own WHERE.
                bAnd = False

                If Not bAnd Then
                    sSQL.Append(" WHERE ")
                    bAnd = True
                Else
                    sSQL.Append(" AND ")
                End If
                ' bNova True keeps rows without an account and False keeps rows with one; one of
                ' the two conditions is always applied.
                If bNova Then
                    sSQL.Append("  C.COD_CONTA IS NULL ")
                Else
                    sSQL.Append("  C.COD_CONTA IS NOT NULL ")
                End If

                ' The filter applies only for codes above zero. Combined with bNova True,
                ' C.COD_APROPRIACAO is NULL on every remaining row, so this condition then matches
                ' no row.
                If CodApropriacao > 0 Then
                    If Not bAnd Then
                        sSQL.Append(" WHERE ")
                        bAnd = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    sSQL.Append(" C.COD_APROPRIACAO = @CodApropriacao ")
                    oCmd.Parameters.AddWithValue("@CodApropriacao", CodApropriacao)
                End If

                ' The ordinals refer to the selected columns DATA, CHAMADO and PACIENTE, so
                ' reordering the SELECT list changes the sort.
                sSQL.Append(" ORDER BY 1, 2, 5  ")

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                dt = New DataTable
                Using da As New SqlClient.SqlDataAdapter(oCmd)
                    da.Fill(dt)
                    da.Dispose()
                End Using
            End Using
        Catch ex As Exception
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try
        'Libera a conexão
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If
        If Not excp Is Nothing Then
            Throw excp
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Returns rows with the same columns and ordering as CarregaDTConsultaApropriacoes, but for
    ''' decisions with DECISAO 3 and without joins to EQUIPES or TIPOS_EQUIPES, so a row is never
    ''' dropped for lack of a team record. Date, client-type, bNova and CodApropriacao handling are
    ''' the same as in that method, and the row count is capped by the same TOP 1000000.
    ''' </summary>
    Public Shared Function CarregaDTConsultaApropriacoes2(ByVal dDataInicio As DateTime, ByVal dDataFim As DateTime, ByVal bNova As Boolean, ByVal CodApropriacao As Integer, ByVal sListaTiposClientes As String, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.DataWarehouse) As DataTable
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim bAnd As Boolean = False
        Dim dt As New DataTable
        Dim sTipoCliente As String = String.Empty

        'Determina a conexão com o banco de dados.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                oCmd.CommandTimeout = oConn.ConnectionTimeout
                sSQL = New StringBuilder
                sSQL.Append(" SELECT  TOP 1000000  ")
                sSQL.Append(" CH.HORA_INICIO AS DATA, CH.COD_CHAMADO AS CHAMADO,  CH.MOTIVO AS COD_MOTIVO,   ")
                sSQL.Append(" D.COD_PACIENTE, P.NOME AS PACIENTE, P.COD_CLIENTE, P.TIPO_CLIENTE AS COD_TIPO_CLIENTE, TC.NOME AS TIPO_CLIENTE, ")
                ' The team columns are returned as typed NULLs and CNES as a fixed literal,
                ' keeping the column names and positions of CarregaDTConsultaApropriacoes so that
                ' ORDER BY 1, 2, 5 and callers see the same layout.
                sSQL.Append(" CAST(NULL AS VARCHAR) AS TIPO_EQUIPE, CAST(NULL AS INTEGER) AS COD_EQUIPE, CAST(NULL AS VARCHAR) AS EQUIPE, '004800930048' AS CNES,  ")
                sSQL.Append(" D.DECISAO AS ENU_DECISAO,   ")
                sSQL.Append(" ISNULL(C.COD_CONTA, '') AS COD_CONTA, ")
                sSQL.Append(" ISNULL(CI.VALOR, '0') AS VALOR_CONTA, ")
                sSQL.Append(" ISNULL(CV.COD_INSUMO, '0') AS COD_INSUMO, ")
                sSQL.Append(" D.COD_DECISAO, D.TIPO_DECISAO, NULL AS COD_TIPO_EQUIPE,   ")
                sSQL.Append(" TC2.NOME as TIPO_CLIENTE_CONTA, C.COD_CLIENTE as COD_CLIENTE_CONTA ")
                sSQL.Append(" FROM  ")
                sSQL.Append(" (SELECT  CH.COD_CHAMADO, P.COD_PACIENTE, D.COD_EQUIPE, MIN(D.COD_DECISAO) as COD_DECISAO  ")
                sSQL.Append(" FROM PACIENTES P   ")
                ' Only decisions with DECISAO 3 qualify, and a patient who has any decision with
                ' TIPO_DECISAO 3 is left out entirely.
                sSQL.Append(" INNER JOIN DECISOES D ON D.COD_PACIENTE = P.COD_PACIENTE AND  (D.DECISAO = 3)  ")
                sSQL.Append("                 AND D.COD_PACIENTE NOT IN  (SELECT COD_PACIENTE FROM DECISOES WHERE TIPO_DECISAO = 3 AND P.COD_PACIENTE = COD_PACIENTE)   ")
                sSQL.Append(" INNER JOIN CHAMADOS CH ON CH.COD_CHAMADO = P.COD_CHAMADO   ")
                sSQL.Append(" LEFT OUTER JOIN INCIDENTES_LOCAIS IL ON D.COD_INCIDENTE_LOCAL = IL.COD_INCIDENTE_LOCAL  ")
                If Not bAnd Then
                    sSQL.Append(" WHERE ")
                    bAnd = True
                Else
                    sSQL.Append(" AND ")
                End If
                sSQL.Append(" CH.MOTIVO IN (0,1,2)  AND (IL.TIPO_CONDUTA <> 1 OR IL.TIPO_CONDUTA IS NULL) ")
                If dDataInicio <> New DateTime Then
                    If Not bAnd Then
                        sSQL.Append(" WHERE ")
                        bAnd = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    sSQL.AppendFormat(" ( CH.HORA_INICIO >= CONVERT(DATETIME, '{0}-{1}-{2}', 101) AND CH.HORA_INICIO < CONVERT(DATETIME, '{3}-{4}-{5}', 101) )", dDataInicio.Year, dDataInicio.Month, dDataInicio.Day, dDataFim.Year, dDataFim.Month, dDataFim.Day)
                End If

                If sListaTiposClientes <> String.Empty Then
                    If Not bAnd Then
                        sSQL.Append(" WHERE ")
                        bAnd = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    Dim aTipos() As String = sListaTiposClientes.Split(","c)
                    Dim lstParams As New List(Of String)
                    For nTipo As Integer = 0 To aTipos.Length - 1
                        lstParams.Add("@TipoCl" & nTipo.ToString)
                        oCmd.Parameters.AddWithValue("@TipoCl" & nTipo.ToString, aTipos(nTipo).Trim.Trim("'"c))
                    Next
                    sSQL.AppendFormat(" P.TIPO_CLIENTE IN ( {0} ) ", String.Join(", ", lstParams))
                End If
                ' The grouping still includes D.COD_EQUIPE, so one row is produced for each team
                ' value even though no team column is returned.
                sSQL.Append(" GROUP BY CH.COD_CHAMADO, P.COD_PACIENTE, D.COD_EQUIPE ")
                sSQL.Append(" ) AS X ")
                sSQL.Append(" INNER JOIN PACIENTES P   ON X.COD_PACIENTE = P.COD_PACIENTE ")
                sSQL.Append(" INNER JOIN DECISOES D    ON D.COD_DECISAO = X.COD_DECISAO ")
                sSQL.Append(" INNER JOIN CHAMADOS CH   ON CH.COD_CHAMADO = X.COD_CHAMADO  ")
                sSQL.Append(" LEFT OUTER JOIN CONTAS C ON C.COD_PACIENTE = P.COD_PACIENTE ")
                sSQL.Append(" LEFT OUTER JOIN CONTAS_ITENS CI ON CI.COD_CONTA = C.COD_CONTA ")
                sSQL.Append(" LEFT OUTER JOIN CONTAS_VALORES CV ON CV.COD_VALOR = CI.COD_VALOR      ")
                sSQL.Append(" LEFT OUTER JOIN TIPOS_CLIENTES TC ON TC.COD_TIPO_CL = P.TIPO_CLIENTE  ")
                sSQL.Append(" LEFT OUTER JOIN TIPOS_CLIENTES TC2 ON TC2.COD_TIPO_CL = C.COD_TIPO_CL ")

                bAnd = False

                If Not bAnd Then
                    sSQL.Append(" WHERE ")
                    bAnd = True
                Else
                    sSQL.Append(" AND ")
                End If
                If bNova Then
                    sSQL.Append("  C.COD_CONTA IS NULL ")
                Else
                    sSQL.Append("  C.COD_CONTA IS NOT NULL ")
                End If

                If CodApropriacao > 0 Then
                    If Not bAnd Then
                        sSQL.Append(" WHERE ")
                        bAnd = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    sSQL.Append(" C.COD_APROPRIACAO = @CodApropriacao ")
                    oCmd.Parameters.AddWithValue("@CodApropriacao", CodApropriacao)
                End If

                sSQL.Append(" ORDER BY 1, 2, 5  ")

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                dt = New DataTable
                Using da As New SqlClient.SqlDataAdapter(oCmd)
                    da.Fill(dt)
                    da.Dispose()
                End Using
            End Using
        Catch ex As Exception
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try
        'Libera a conexão
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If
        If Not excp Is Nothing Then
            Throw excp
        End If
        Return dt
    End Function
    ''' <summary>
    ''' For one decision, returns each team of the given support service together with that team's
    ''' latest event in the day up to the decision's DATAHORA. If the decision code does not exist,
    ''' the derived table D is empty and the result has no rows.
    ''' </summary>
    Public Shared Function CarregaDTPosicaoEquipesDecisao(ByVal CodDecisao As Integer, ByVal CodServico As Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim dt As New DataTable
        Dim sTipoCliente As String = String.Empty

        'Determina a conexão com o banco de dados.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                sSQL = New StringBuilder
                oCmd.CommandTimeout = oConn.ConnectionTimeout
                sSQL.AppendLine(Chr(9) & "SELECT DISTINCT ")
                sSQL.AppendLine(Chr(9) & "EQ.COD_EQUIPE, EQ.NOME as Equipe, EV.DATAHORA as EventoDataHora, EV.EVENTO, EV.DESCRICAO as EventoDescricao, TE.AMBULATORIAL ")
                sSQL.AppendLine(Chr(9) & "FROM EQUIPES EQ" & Chr(9) & "WITH (NOLOCK) ")
                ' Teams are limited to the service passed as CodServico. The NOLOCK hints read
                ' without taking shared locks, so uncommitted changes may appear in the result.
                sSQL.AppendLine(Chr(9) & "INNER JOIN EVENTOS EV WITH (NOLOCK) ON EQ.COD_EQUIPE = EV.COD_EQUIPE AND EQ.COD_SERVICO_APOIO = @CodServico ")
                sSQL.AppendLine(Chr(9) & "INNER JOIN TIPOS_EQUIPES TE WITH (NOLOCK) ON EQ.COD_TIPO_EQUIPE = TE.COD_TIPO_EQUIPE" & Chr(9))
                sSQL.AppendLine(Chr(9) & "INNER JOIN (" & Chr(9))
                sSQL.AppendLine(Chr(9) & "SELECT E.COD_EQUIPE, MAX( E.DATAHORA) AS ULT_DATAHORA ")
                ' U finds, for each team, the latest event time from one day before the decision
                ' through the decision time, with both ends included by BETWEEN. For example, with
                ' events at T minus 30 hours, T minus 2 hours and T plus 1 hour, only T minus 2
                ' hours is inside the window, so it becomes ULT_DATAHORA.
                sSQL.AppendLine(Chr(9) & "FROM EVENTOS E WITH (NOLOCK), ( SELECT DATAHORA FROM DECISOES WITH (NOLOCK) WHERE COD_DECISAO = @CodDecisao ) AS D" & Chr(9))
                sSQL.AppendLine(Chr(9) & "WHERE E.DATAHORA between DATEADD(DAY,-1, D.DATAHORA) and D.datahora " & Chr(9))
                sSQL.AppendLine(Chr(9) & "GROUP BY E.COD_EQUIPE" & Chr(9))
                ' Joining back on the team and that time returns the event's details. Several
                ' events at the same time give several rows, and DISTINCT removes only rows that
                ' are fully identical.
                sSQL.AppendLine(Chr(9) & ") AS U ON U.COD_EQUIPE = EV.COD_EQUIPE AND U.ULT_DATAHORA = EV.DATAHORA " & Chr(9))
                sSQL.AppendLine(Chr(9) & "ORDER BY EQ.COD_EQUIPE, EV.DATAHORA" & Chr(9))

                oCmd.Parameters.AddWithValue("@CodDecisao", CodDecisao)
                oCmd.Parameters.AddWithValue("@CodServico", CodServico)

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                dt = New DataTable
                Using da As New SqlClient.SqlDataAdapter(oCmd)
                    da.Fill(dt)
                    da.Dispose()
                End Using
            End Using
        Catch ex As Exception
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try
        'Libera a conexão
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If
        If Not excp Is Nothing Then
            Throw excp
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Lists decisions from calls of service 3 in a time range, and for each decision shows every
    ''' team of support service 3 with its latest event in the day before the decision. Each row
    ''' joins the decision's call, patient and user details with one team event. Only decisions with
    ''' TIPO_DECISAO 1 and DECISAO 1 or 2 are included, and only for patients who have a decision
    ''' with TIPO_DECISAO 1 and DECISAO 2.
    ''' </summary>
    Public Shared Function CarregaDTPosicaoEquipesNoHorario(ByVal dDataInicio As DateTime, ByVal dDataFim As DateTime, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim excp As ApplicationException = Nothing
        Dim dt As New DataTable
        Dim sTipoCliente As String = String.Empty

        'Determina a conexão com o banco de dados.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabDECISOESSingular")), ex)
            End Try
        Else
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                sSQL = New StringBuilder
                oCmd.CommandTimeout = oConn.ConnectionTimeout

                sSQL.AppendLine(Chr(9) & "SELECT DISTINCT U.data_inicio as ChamadoDataInicio, U.chamado, U.DATAHORA AS DecisaoDataHora, U.Decisao, U.Hora_Dec, U.hora_inicio as ChamadoHoraInicio, U.idade, U.meses, U.paciente, U.REGULADOR, U.Tipo_Decisao, U.Tipo_Socorro, u.cod_decisao," & Chr(9))
                sSQL.AppendLine(Chr(9) & "EQ.COD_EQUIPE, EQ.NOME as Equipe, EV.DATAHORA as EventoDataHora, EV.EVENTO, EV.DESCRICAO as EventoDescricao ")
                sSQL.AppendLine(Chr(9) & "FROM EQUIPES EQ" & Chr(9) & "WITH (NOLOCK) ")
                ' The support service for teams and the call service below are both fixed at 3 in
                ' the SQL text rather than passed as parameters.
                sSQL.AppendLine(Chr(9) & "INNER JOIN EVENTOS EV WITH (NOLOCK) ON EQ.COD_EQUIPE = EV.COD_EQUIPE AND EQ.COD_SERVICO_APOIO = 3" & Chr(9))
                sSQL.AppendLine(Chr(9) & "INNER JOIN (" & Chr(9))
                sSQL.AppendLine(Chr(9) & "SELECT A.data_inicio, a.chamado, a.DATAHORA, a.Decisao, a.Hora_Dec, a.hora_inicio, a.idade, a.meses, a.paciente, a.REGULADOR, a.Tipo_Decisao, a.Tipo_Socorro," & Chr(9))
                sSQL.AppendLine(Chr(9) & "E.COD_EQUIPE, MAX( E.DATAHORA) AS ULT_DATAHORA, a.cod_decisao" & Chr(9))
                sSQL.AppendLine(Chr(9) & "FROM EVENTOS E WITH (NOLOCK), (" & Chr(9))
                sSQL.AppendLine(Chr(9) & "SELECT   " & Chr(9))
                ' Convert style 103 gives the date as day, month and year text. Style 14 gives the
                ' time with milliseconds, and varchar(5) keeps only hours and minutes.
                sSQL.AppendLine(Chr(9) & "convert(varchar,ch.HORA_INICIO,103) as data_inicio, convert(varchar(5),ch.HORA_INICIO,14) as hora_inicio, CH.COD_CHAMADO AS chamado" & Chr(9))
                sSQL.AppendLine(Chr(9) & ",convert(varchar(5),D.DATAHORA,14)  AS Hora_Dec , D.DATAHORA" & Chr(9))
                ' Under SQL Server's default handling of NULL in concatenation, a NULL
                ' NUM_REGISTRO or NOME makes REGULADOR NULL.
                sSQL.AppendLine(Chr(9) & ", TS.DESCRICAO as Tipo_Socorro, PES.NOME + ' CRM: ' + PES.NUM_REGISTRO AS REGULADOR" & Chr(9))
                sSQL.AppendLine(Chr(9) & ", P.NOME AS paciente, P.IDADE as idade, P.MESES as meses " & Chr(9))
                sSQL.AppendLine(Chr(9) & ",D.TIPO_DECISAO as Tipo_Decisao  , D.DECISAO AS Decisao, d.cod_decisao   " & Chr(9))
                sSQL.AppendLine(Chr(9) & "FROM PACIENTES P WITH (NOLOCK)" & Chr(9))
                ' Because of the IN subquery further down, a decision with DECISAO 1 is listed
                ' only when the same patient also has a decision with TIPO_DECISAO 1 and DECISAO
                ' 2.
                sSQL.AppendLine(Chr(9) & "INNER JOIN DECISOES D WITH (NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE AND (D.TIPO_DECISAO = 1 AND (D.DECISAO = 2 OR D.DECISAO = 1) )  " & Chr(9))
                sSQL.AppendLine(Chr(9) & "INNER JOIN USUARIOS U WITH (NOLOCK) ON U.COD_USUARIO = D.COD_USUARIO " & Chr(9))
                sSQL.AppendLine(Chr(9) & "INNER JOIN PESSOAS PES WITH (NOLOCK) ON PES.COD_PESSOA = U.COD_PESSOA " & Chr(9))
                sSQL.AppendLine(Chr(9) & "INNER JOIN TIPOS_SOCORRO TS WITH (NOLOCK) ON TS.COD_TS = D.COD_TS  " & Chr(9))
                sSQL.AppendLine(Chr(9) & "INNER JOIN CHAMADOS CH WITH (NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO  " & Chr(9))
                ' Both bounds are exclusive, so a call starting exactly at dDataInicio or at
                ' dDataFim is not included.
                sSQL.AppendLine(Chr(9) & "WHERE (CH.HORA_INICIO > @dDataInicio AND CH.HORA_INICIO < @dDataFim) AND CH.COD_SERVICO = 3" & Chr(9))
                sSQL.AppendLine(Chr(9) & "AND P.COD_PACIENTE IN (" & Chr(9))
                sSQL.AppendLine(Chr(9) & "SELECT COD_PACIENTE" & Chr(9))
                sSQL.AppendLine(Chr(9) & "FROM DECISOES WITH (NOLOCK)" & Chr(9))
                sSQL.AppendLine(Chr(9) & "WHERE TIPO_DECISAO = 1 AND DECISAO = 2) ) AS A" & Chr(9))
                ' For each decision and team, MAX picks the latest event time from one day before
                ' the decision through the decision itself; the other grouped columns only carry
                ' the decision's details along.
                sSQL.AppendLine(Chr(9) & "WHERE E.DATAHORA between DATEADD(DAY,-1, A.DATAHORA) and a.datahora " & Chr(9))
                sSQL.AppendLine(Chr(9) & "GROUP BY A.data_inicio, a.chamado, a.DATAHORA, a.Decisao, a.Hora_Dec, a.hora_inicio, a.idade, a.meses, a.paciente, a.REGULADOR, a.Tipo_Decisao, a.Tipo_Socorro, E.COD_EQUIPE, a.cod_decisao" & Chr(9))
                ' Joining back on the team and that time returns the event's details, and the
                ' outer filter keeps only teams of support service 3.
                sSQL.AppendLine(Chr(9) & ") AS U ON U.COD_EQUIPE = EV.COD_EQUIPE AND U.ULT_DATAHORA = EV.DATAHORA " & Chr(9))
                sSQL.AppendLine(Chr(9) & "ORDER BY U.data_inicio, U.chamado, U.DATAHORA, U.Decisao, U.Hora_Dec, U.hora_inicio, U.idade, U.meses, U.paciente, U.REGULADOR, U.Tipo_Decisao, U.Tipo_Socorro, EQ.COD_EQUIPE, EV.DATAHORA" & Chr(9))

                oCmd.Parameters.AddWithValue("@dDataInicio", dDataInicio)
                oCmd.Parameters.AddWithValue("@dDataFim", dDataFim)

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                End If
                dt = New DataTable
                Using da As New SqlClient.SqlDataAdapter(oCmd)
                    da.Fill(dt)
                    da.Dispose()
                End Using
            End Using
        Catch ex As Exception
            excp = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabDECISOESSingular")), ex)
        End Try
        'Libera a conexão
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If
        If Not excp Is Nothing Then
            Throw excp
        End If
        Return dt
    End Function
#End Region
End Class
