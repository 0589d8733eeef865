' Reads and writes rows of the INFO_EQUIPES table, each holding a decision code, person name,
' role, team name, vehicle plate, registration number, issuer, date and TSTAMP, and fills TreeView
' controls with people inside or outside a decision. The single-row and list loaders share one
' column list from SqlSelect and one row mapper, CarregaDR, so a new column must be added to both.
' CarregaArray and CarregaDT also share the WHERE builder MontaFiltros, which expects INFO_EQUIPES
' aliased as P. Salva inserts or updates with a TSTAMP check, and Remove deletes by key. Every
' public method takes an optional transaction: with one it runs on that transaction's connection
' and leaves commit and release to the caller; without one it gets and releases its own connection
' through DBControl.
Imports SyleNia
Imports TeldeRex
Imports System.Data.SqlClient

''' <summary>
''' Holds no per-call state: the database methods are Shared and each builds its own command. Load
''' and remove methods collect errors into oExcept and throw only after the connection they opened
''' is released. Salva instead throws from its Catch blocks and relies on Finally for the release.
''' </summary>
Public Class DBInfoEquipe

    Friend BOInfoEquipe As Object

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Lê um registro da tabela INFO_EQUIPES para o objeto passado como parâmetro.
    ''' </summary>
    ''' <param name="obj">     Objeto a ser carregado com os dados da tabela</param>
    ''' <param name="CodInfoEquipe"> Chave primária</param>
    ''' <param name="Trans">   Transação</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Carrega(ByRef obj As BOInfoEquipe, ByVal CodInfoEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        ' Finds the row by primary key and maps it into obj through CarregaDR. Returns True only
        ' when a row was read; on no match obj keeps its previous values, so callers must check
        ' the result rather than obj. Without Trans the connection comes from obj.CurrentDB, so
        ' obj must already point at the intended database before the call.
        Dim conn As SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bCarreg As Boolean = False

        ' Trans is typed Object: its Connection is read late-bound here and it is cast to
        ' SqlTransaction when bound to the command, so anything other than a SqlTransaction fails
        ' at one of those points. A failure in this branch lies outside the Try below and
        ' propagates unwrapped.
        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(obj.CurrentDB) 'caso não haja passagem de transação, usa conexão do RW.
            Catch oExc As Exception
                ' Connection errors are wrapped and thrown at once; there is nothing to release
                ' yet because conn was never assigned.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPESSingular")), oExc)
            End Try
        Else
            conn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            sb = New System.Text.StringBuilder
            sb.Append(SqlSelect)
            ' SqlSelect ends with the FROM clause and a trailing space, so the WHERE text can be
            ' appended directly.
            sb.Append("WHERE  COD_INFO_EQUIPE = @COD_INFO_EQUIPE ")

            Using oCmd As New SqlCommand(sb.ToString, conn)

                oCmd.Parameters.AddWithValue("@COD_INFO_EQUIPE", CodInfoEquipe)

                'Faz o vínculo com a transação, se foi passada
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()

                ' Only the first row is read; with the primary key as the only condition at most
                ' one row can match.
                If oDR.Read Then
                    bCarreg = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()

            End Using

        Catch ex As Exception
            ' oDR may still be Nothing here if ExecuteReader itself failed. The error is held
            ' until the connection is released below.
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_EQUIPESSingular")), ex)
        End Try

        ' Fecha a conexão
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(conn)

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        Return bCarreg

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Lê registros da base para a coleção passada via parâmetros
    ''' <param name="Filtro">caso seja Nothing, retorna todos os registros</param>
    ''' <param name="nMaxReg">Marcador de máximo de registros para leitura. Se for ZERO, não há limitação</param>
    ''' <param name="Trans">Transação de Banco de Dados</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function CarregaArray(ByVal Filtro As FiltroInfoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOInfoEquipe()

        ' Builds SqlSelect plus the MontaFiltros WHERE clause and maps each row with CarregaDR
        ' into a new BOInfoEquipe. The limit is applied while reading, not in SQL: with nMaxReg =
        ' 3 and 10 matching rows the loop stops after the third object and the rest are never
        ' read. No ORDER BY is added, so which rows fall within the limit is left to the server.
        ' No match returns a zero-length array, not Nothing.
        Dim conn As SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim ary As New ArrayList

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(UseDB)
            Catch oExc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), oExc)
            End Try
        Else
            conn = CType(Trans.Connection, SqlConnection)
        End If

        Try

            Using oCmd As New SqlCommand

                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)

                ' MontaFiltros fills both the SQL text and oCmd.Parameters, which is why the
                ' command is created first and its text assigned only afterwards. A Nothing filter
                ' leaves the query unfiltered.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString
                oCmd.Connection = conn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader

                ' An nMaxReg of zero or less means no limit. The count test comes before Read in
                ' the AndAlso, so no extra row is fetched once the limit is reached.
                While (nMaxReg <= 0 OrElse ary.Count < nMaxReg) AndAlso oDR.Read()
                    Dim obj As New BOInfoEquipe
                    CarregaDR(oDR, obj)
                    ary.Add(obj)
                End While

                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        'Fecha a conexão
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(conn)

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        ' ArrayList.ToArray(Type) builds an array typed as BOInfoEquipe, matching the function's
        ' declared result.
        Return ary.ToArray(GetType(BOInfoEquipe))

    End Function

    ''' <summary>
    ''' Loads the first row for the decision, narrowed by person name and role only when those are
    ''' non-empty. These compare with =, unlike the LIKE filters of MontaFiltros. Without a
    ''' transaction it reads the obj.CurrentDB database. obj is filled in place; it stays
    ''' unchanged and False is returned when nothing matches.
    ''' </summary>
    Public Shared Function CarregaAK1(ByVal obj As BOInfoEquipe, _
                                        ByVal CodDecisao As Integer, _
                                        ByVal NomePessoa As String, _
                                        ByVal Funcao As String, _
                                        Optional ByVal Trans As Object = Nothing) As Boolean

        ' If several rows match, as when only CodDecisao is given, whichever row the server
        ' returns first is loaded; no ORDER BY fixes which one.
        Dim conn As SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bCarreg As Boolean = False

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch oExc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPESSingular")), oExc)
            End Try
        Else
            conn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            sb = New System.Text.StringBuilder
            sb.Append(SqlSelect)

            sb.Append("WHERE  COD_DECISAO = @COD_DECISAO ")
            ' An empty NomePessoa or Funcao drops that condition. In VB a Nothing string also
            ' equals String.Empty, so Nothing is treated the same way.
            If NomePessoa <> String.Empty Then
                sb.Append("AND      NOME_PESSOA = @NOME_PESSOA ")
            End If
            If Funcao <> String.Empty Then
                sb.Append("AND      FUNCAO = @FUNCAO ")
            End If

            Using oCmd As New SqlCommand(sb.ToString, conn)

                ' Parameters are added under the same tests as the SQL text above, so the two sets
                ' of If tests must stay in step: a condition left without its parameter makes the
                ' server reject the query.
                oCmd.Parameters.AddWithValue("@COD_DECISAO", CodDecisao)
                If NomePessoa <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@NOME_PESSOA", NomePessoa)
                End If
                If Funcao <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@FUNCAO", Funcao)
                End If

                'Faz o vínculo com a transação, se foi passada
                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()

                If oDR.Read Then
                    bCarreg = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabINFO_EQUIPESSingular")), ex)
        End Try

        ' Fecha a conexão
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(conn)

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        Return bCarreg

    End Function

    ''' <summary>
    ''' Appends one condition per filter property that is set, joined with WHERE for the first and
    ''' AND afterwards, and adds the matching parameter to oCmd. bWhere is ByRef so a caller whose
    ''' SQL already has a WHERE can pass True and get AND-joined conditions, and learns afterwards
    ''' whether any was added. Conditions refer to alias P, so the query must name INFO_EQUIPES as
    ''' P. All conditions combine with AND: CodDecisaoI = 10 and CodDecisaoF = 20 give 10 &lt;=
    ''' COD_DECISAO &lt;= 20, both ends inclusive.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroInfoEquipe, _
            ByRef sb As System.Text.StringBuilder, _
            ByRef oCmd As SqlCommand, _
            ByRef bWhere As Boolean)

        If Filtro Is Nothing Then
            Exit Sub
        End If

        ' String filters use LIKE with the value exactly as given and no wildcards are added: Base
        ' "AB" matches only "AB", while "AB%" matches anything starting with it. A Nothing string
        ' compares equal to String.Empty in VB, so it is skipped like an empty one.
        If Filtro.Base <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.BASE LIKE @Base ")
            oCmd.Parameters.AddWithValue("@Base", Filtro.Base)
        End If

        ' Nullable filters are tested for Nothing, not for zero, so a CodDecisao of 0 is still
        ' applied as COD_DECISAO = 0.
        If Filtro.CodDecisao IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_DECISAO = @CodDecisao ")
            oCmd.Parameters.AddWithValue("@CodDecisao", Filtro.CodDecisao.Value)
        End If

        If Filtro.CodDecisaoI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_DECISAO >= @CodDecisaoI ")
            oCmd.Parameters.AddWithValue("@CodDecisaoI", Filtro.CodDecisaoI.Value)
        End If

        If Filtro.CodDecisaoF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_DECISAO <= @CodDecisaoF ")
            oCmd.Parameters.AddWithValue("@CodDecisaoF", Filtro.CodDecisaoF.Value)
        End If

        If Filtro.CodInfoEquipe IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_INFO_EQUIPE = @CodInfoEquipe ")
            oCmd.Parameters.AddWithValue("@CodInfoEquipe", Filtro.CodInfoEquipe.Value)
        End If

        If Filtro.CodInfoEquipeI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_INFO_EQUIPE >= @CodInfoEquipeI ")
            oCmd.Parameters.AddWithValue("@CodInfoEquipeI", Filtro.CodInfoEquipeI.Value)
        End If

        If Filtro.CodInfoEquipeF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_INFO_EQUIPE <= @CodInfoEquipeF ")
            oCmd.Parameters.AddWithValue("@CodInfoEquipeF", Filtro.CodInfoEquipeF.Value)
        End If

        If Filtro.Equipe <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.EQUIPE LIKE @Equipe ")
            oCmd.Parameters.AddWithValue("@Equipe", Filtro.Equipe)
        End If

        If Filtro.Funcao <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.FUNCAO LIKE @Funcao ")
            oCmd.Parameters.AddWithValue("@Funcao", Filtro.Funcao)
        End If

        If Filtro.NomePessoa <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.NOME_PESSOA LIKE @NomePessoa ")
            oCmd.Parameters.AddWithValue("@NomePessoa", Filtro.NomePessoa)
        End If

        If Filtro.Placa <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.PLACA_VEICULO LIKE @Placa ")
            oCmd.Parameters.AddWithValue("@Placa", Filtro.Placa)
        End If

        ' DataHora compares for exact equality, time included, so it matches only rows stamped at
        ' that precise instant; DataHoraI and DataHoraF give an inclusive range instead.
        If Filtro.DataHora IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA = @DataHora ")
            oCmd.Parameters.AddWithValue("@DataHora", Filtro.DataHora.Value)
        End If

        If Filtro.DataHoraI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA >= @DataHoraI ")
            oCmd.Parameters.AddWithValue("@DataHoraI", Filtro.DataHoraI.Value)
        End If

        If Filtro.DataHoraF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA <= @DataHoraF ")
            oCmd.Parameters.AddWithValue("@DataHoraF", Filtro.DataHoraF.Value)
        End If

        If Filtro.CodUsuario IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_USUARIO = @CodUsuario ")
            oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
        End If

        If Filtro.CodUsuarioI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
            oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
        End If

        If Filtro.CodUsuarioF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
            oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
        End If

        If Filtro.NumRegistro <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.NUM_REGISTRO LIKE @NumRegistro ")
            oCmd.Parameters.AddWithValue("@NumRegistro", Filtro.NumRegistro)
        End If

        If Filtro.OrgaoEmissor <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ORGAO_EMISSOR LIKE @OrgaoEmissor ")
            oCmd.Parameters.AddWithValue("@OrgaoEmissor", Filtro.OrgaoEmissor)
        End If

        ' CodPaciente and CodChamado filter through other tables rather than columns of this one:
        ' a row is kept when its COD_DECISAO belongs to a DECISOES row with that COD_PACIENTE, or
        ' to a DECISOES row whose COD_LOCAL is a LOCAIS row with that COD_CHAMADO.
        If Filtro.CodPaciente IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_DECISAO IN (SELECT COD_DECISAO FROM DECISOES WHERE COD_PACIENTE = @CodPaciente) ")
            oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
        End If

        If Filtro.CodChamado IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_DECISAO IN (SELECT COD_DECISAO FROM DECISOES WHERE COD_LOCAL IN (SELECT COD_LOCAL FROM LOCAIS WHERE COD_CHAMADO = @CodChamado)) ")
            oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
        End If

    End Sub

    ''' <summary>
    ''' Returns the shared column list and FROM clause, aliased P and ending in a space, with no
    ''' WHERE. CarregaDR reads these columns by name, so every column it maps must appear here.
    ''' CarregaPessoasDentro sorts by position (6 = NOME_PESSOA, 5 = FUNCAO), so inserting or
    ''' reordering columns here changes that sort.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As New System.Text.StringBuilder

        sb.Append("SELECT	BASE ")
        sb.Append("	,COD_DECISAO ")
        sb.Append("	,COD_INFO_EQUIPE ")
        sb.Append("	,EQUIPE ")
        sb.Append("	,FUNCAO ")
        sb.Append("	,NOME_PESSOA ")
        sb.Append("	,PLACA_VEICULO ")
        sb.Append("	,DATAHORA ")
        sb.Append("	,COD_USUARIO ")
        sb.Append("	,NUM_REGISTRO ")
        sb.Append("	,ORGAO_EMISSOR ")
        ' Cast to INT so it fits _Tstamp as Nullable(Of Integer); Salva compares the row's stamp cast
        ' to INT for the concurrency check.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	INFO_EQUIPES P ")

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Copies one reader row into obj's fields by column name. Each NULL becomes String.Empty for
    ''' text columns and Nothing for numeric and date columns, so a loaded object holds no null
    ''' strings; Salva reverses this by writing NULL for empty strings. The reader must come from a
    ''' query built on SqlSelect, since a missing column such as TSTAMP makes Item throw.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOInfoEquipe)

        If oDR.Item("BASE") IsNot System.DBNull.Value Then
            obj._Base = CType(oDR.Item("BASE"), String)
        Else
            obj._Base = String.Empty
        End If

        If oDR.Item("COD_DECISAO") IsNot System.DBNull.Value Then
            obj._CodDecisao = CType(oDR.Item("COD_DECISAO"), Nullable(Of Integer))
        Else
            obj._CodDecisao = Nothing
        End If

        If oDR.Item("COD_INFO_EQUIPE") IsNot System.DBNull.Value Then
            obj._CodInfoEquipe = CType(oDR.Item("COD_INFO_EQUIPE"), Nullable(Of Integer))
        Else
            obj._CodInfoEquipe = Nothing
        End If

        If oDR.Item("EQUIPE") IsNot System.DBNull.Value Then
            obj._Equipe = CType(oDR.Item("EQUIPE"), String)
        Else
            obj._Equipe = String.Empty
        End If

        If oDR.Item("FUNCAO") IsNot System.DBNull.Value Then
            obj._Funcao = CType(oDR.Item("FUNCAO"), String)
        Else
            obj._Funcao = String.Empty
        End If

        If oDR.Item("NOME_PESSOA") IsNot System.DBNull.Value Then
            obj._NomePessoa = CType(oDR.Item("NOME_PESSOA"), String)
        Else
            obj._NomePessoa = String.Empty
        End If

        If oDR.Item("PLACA_VEICULO") IsNot System.DBNull.Value Then
            obj._Placa = CType(oDR.Item("PLACA_VEICULO"), String)
        Else
            obj._Placa = String.Empty
        End If

        If oDR.Item("TSTAMP") IsNot System.DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Nullable(Of Integer))
        Else
            obj._Tstamp = Nothing
        End If

        If oDR.Item("DATAHORA") IsNot System.DBNull.Value Then
            obj._Datahora = CType(oDR.Item("DATAHORA"), Nullable(Of Date))
        Else
            obj._Datahora = Nothing
        End If

        If oDR.Item("COD_USUARIO") IsNot System.DBNull.Value Then
            obj._CodUsuario = CType(oDR.Item("COD_USUARIO"), Nullable(Of Integer))
        Else
            obj._CodUsuario = Nothing
        End If

        If oDR.Item("NUM_REGISTRO") IsNot System.DBNull.Value Then
            obj._NumRegistro = CType(oDR.Item("NUM_REGISTRO"), String)
        Else
            obj._NumRegistro = String.Empty
        End If

        If oDR.Item("ORGAO_EMISSOR") IsNot System.DBNull.Value Then
            obj._OrgaoEmissor = CType(oDR.Item("ORGAO_EMISSOR"), String)
        Else
            obj._OrgaoEmissor = String.Empty
        End If


    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Salva um registro no banco de dados
    ''' </summary>
    ''' <param name="obj">Objeto a ser salvo</param>
    ''' <param name="Trans">transação</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub Salva(ByRef obj As BOInfoEquipe, Optional ByVal Trans As Object = Nothing)

        ' Chooses INSERT when the object has no key or SaveAs is set, otherwise UPDATE, and binds
        ' every column as a parameter. After a plain insert it reads the new key back with SELECT
        ' @@IDENTITY on the same command and transaction. Without Trans it opens its own
        ' connection and transaction, committing on success and rolling back on any failure; with
        ' Trans it only executes on it and leaves commit or rollback to the caller. obj is updated
        ' in place with its new key and TSTAMP.
        Dim bNew As Boolean
        Dim conn As SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim bExternalTrans As Boolean


        If Trans Is Nothing Then

            bExternalTrans = False

            Try
                conn = DBControl.GetDBConnection(obj.CurrentDB) 'caso não haja passagem de transação, usa conexão do RW.
            Catch oExc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPESSingular")), oExc)
            End Try

        Else

            bExternalTrans = True
            conn = CType(Trans.Connection, SqlConnection)

        End If

        Try
            'Inicia transacao 
            If bExternalTrans = False Then
                ' BeginTransaction sits inside the Try, so a failure to start it is wrapped and
                ' the connection is still released by Finally. Trans then stays Nothing, which the
                ' Catch blocks check before rolling back.
                Trans = conn.BeginTransaction()
            End If

            Using oCmd As New SqlCommand

                oCmd.Connection = conn
                oCmd.Transaction = CType(Trans, SqlTransaction)
                sb = New System.Text.StringBuilder

                ' Examples: key Nothing gives an insert whose identity is read back; key 7 with
                ' SaveAs gives an insert under key 7; key 7 without SaveAs gives an update of row
                ' 7.
                If obj._CodInfoEquipe Is Nothing Or (obj.SaveAs And obj._CodInfoEquipe IsNot Nothing) Then
                    bNew = True
                    sb.Append("INSERT INTO INFO_EQUIPES( ")
                    sb.Append("	BASE ")
                    sb.Append("	,COD_DECISAO ")
                    sb.Append("	,EQUIPE ")
                    sb.Append("	,FUNCAO ")
                    sb.Append("	,NOME_PESSOA ")
                    sb.Append("	,PLACA_VEICULO ")
                    sb.Append("	,COD_USUARIO ")
                    sb.Append("	,NUM_REGISTRO ")
                    sb.Append("	,ORGAO_EMISSOR ")
                    sb.Append("	,DATAHORA ")
                    sb.Append(") VALUES ( ")
                    sb.Append("	@BASE ")
                    sb.Append("	,@COD_DECISAO ")
                    sb.Append("	,@EQUIPE ")
                    sb.Append("	,@FUNCAO ")
                    sb.Append("	,@NOME_PESSOA ")
                    sb.Append("	,@PLACA_VEICULO ")
                    sb.Append("	,@COD_USUARIO ")
                    sb.Append("	,@NUM_REGISTRO ")
                    sb.Append("	,@ORGAO_EMISSOR ")
                    ' A plain insert stamps DATAHORA with the server clock; a SaveAs copy keeps
                    ' the caller's obj._Datahora, sent as NULL when it is Nothing.
                    If obj.SaveAs Then
                        sb.Append("	,@DATAHORA ")
                    Else
                        sb.Append("	,GETDATE() ")
                    End If
                    sb.Append(") ")
                    ' SaveAs with a key inserts under the existing COD_INFO_EQUIPE (with no key
                    ' it stays a plain insert). Both column lists are
                    ' patched to add it right after COD_DECISAO, and bNew is cleared so no
                    ' identity is read back. The Replace calls depend on ",COD_DECISAO" and
                    ' ",@COD_DECISAO" each appearing once, in the column list and the values list,
                    ' so they must run after both lists are complete.
                    If obj.SaveAs AndAlso obj._CodInfoEquipe IsNot Nothing Then
                        bNew = False
                        sb.Replace(",COD_DECISAO", ",COD_DECISAO ,COD_INFO_EQUIPE ")
                        sb.Replace(",@COD_DECISAO", ",@COD_DECISAO ,@COD_INFO_EQUIPE ")
                    End If
                Else
                    sb.Append("UPDATE INFO_EQUIPES SET ")
                    sb.Append("	BASE = @BASE ")
                    sb.Append("	,COD_DECISAO = @COD_DECISAO ")
                    sb.Append("	,EQUIPE = @EQUIPE ")
                    sb.Append("	,FUNCAO = @FUNCAO ")
                    sb.Append("	,NOME_PESSOA = @NOME_PESSOA ")
                    sb.Append("	,PLACA_VEICULO = @PLACA_VEICULO ")
                    sb.Append("	,COD_USUARIO = @COD_USUARIO ")
                    sb.Append("	,NUM_REGISTRO = @NUM_REGISTRO ")
                    sb.Append("	,ORGAO_EMISSOR = @ORGAO_EMISSOR ")
                    sb.Append("	,DATAHORA = GETDATE() ")
                    sb.Append("WHERE	COD_INFO_EQUIPE = @COD_INFO_EQUIPE ")
                    oCmd.Parameters.AddWithValue("@COD_INFO_EQUIPE", obj._CodInfoEquipe.Value)
                    ' Optimistic concurrency: the update matches only while the row's TSTAMP still
                    ' equals the value read at load time. SqlSelect returned it cast to INT, so the
                    ' row's stamp is cast to INT here. If another save changed the row in between,
                    ' no row is updated and the zero-count check below raises WDadoAlteradoM.
                    sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                    oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                End If

                ' Only the SaveAs insert reaches this with a key, because the update branch is
                ' taken only when SaveAs is off; so @COD_INFO_EQUIPE is never added twice.
                If obj.SaveAs And obj._CodInfoEquipe IsNot Nothing Then
                    oCmd.Parameters.AddWithValue("@COD_INFO_EQUIPE", obj._CodInfoEquipe.Value)
                End If

                ' Empty strings and Nothing values are added with an explicit SqlDbType and
                ' DBNull.Value. A field cleared to String.Empty is therefore stored as NULL, and
                ' CarregaDR turns it back into String.Empty on the next load.
                If obj._Base <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@BASE", obj._Base)
                Else
                    oCmd.Parameters.Add("@BASE", SqlDbType.VarChar)
                    oCmd.Parameters("@BASE").Value = DBNull.Value
                End If

                If obj._CodDecisao IsNot Nothing Then
                    oCmd.Parameters.AddWithValue("@COD_DECISAO", obj._CodDecisao.Value)
                Else
                    oCmd.Parameters.Add("@COD_DECISAO", SqlDbType.Int)
                    oCmd.Parameters("@COD_DECISAO").Value = DBNull.Value
                End If

                If obj._Equipe <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@EQUIPE", obj._Equipe)
                Else
                    oCmd.Parameters.Add("@EQUIPE", SqlDbType.VarChar)
                    oCmd.Parameters("@EQUIPE").Value = DBNull.Value
                End If

                If obj._Funcao <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@FUNCAO", obj._Funcao)
                Else
                    oCmd.Parameters.Add("@FUNCAO", SqlDbType.VarChar)
                    oCmd.Parameters("@FUNCAO").Value = DBNull.Value
                End If

                If obj._NomePessoa <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@NOME_PESSOA", obj._NomePessoa)
                Else
                    oCmd.Parameters.Add("@NOME_PESSOA", SqlDbType.VarChar)
                    oCmd.Parameters("@NOME_PESSOA").Value = DBNull.Value
                End If

                If obj._Placa <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@PLACA_VEICULO", obj._Placa)
                Else
                    oCmd.Parameters.Add("@PLACA_VEICULO", SqlDbType.VarChar)
                    oCmd.Parameters("@PLACA_VEICULO").Value = DBNull.Value
                End If

                If obj._CodUsuario IsNot Nothing Then
                    oCmd.Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                Else
                    oCmd.Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                    oCmd.Parameters("@COD_USUARIO").Value = DBNull.Value
                End If

                If obj._NumRegistro <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@NUM_REGISTRO", obj._NumRegistro)
                Else
                    oCmd.Parameters.Add("@NUM_REGISTRO", SqlDbType.VarChar)
                    oCmd.Parameters("@NUM_REGISTRO").Value = DBNull.Value
                End If

                If obj._OrgaoEmissor <> String.Empty Then
                    oCmd.Parameters.AddWithValue("@ORGAO_EMISSOR", obj._OrgaoEmissor)
                Else
                    oCmd.Parameters.Add("@ORGAO_EMISSOR", SqlDbType.VarChar)
                    oCmd.Parameters("@ORGAO_EMISSOR").Value = DBNull.Value
                End If

                If obj._Datahora IsNot Nothing Then
                    oCmd.Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
                Else
                    oCmd.Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                    oCmd.Parameters("@DATAHORA").Value = DBNull.Value
                End If

                oCmd.CommandText = sb.ToString()

                ' Zero rows affected is treated as a concurrent change: for an update it means the
                ' key no longer exists or TSTAMP no longer matches. A transaction opened here is
                ' rolled back and disposed, and Exit Try skips the identity and stamp reads; the
                ' held oExcept is thrown at the end, after Finally releases the connection. With
                ' an external transaction nothing is rolled back here and the caller must handle
                ' it.
                If oCmd.ExecuteNonQuery() = 0 Then
                    oExcept = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabINFO_EQUIPESSingular")))
                    If bExternalTrans = False Then
                        'Roolback das atualizacoes
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If

                If bNew Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' Parameters are cleared first so the insert parameters are not sent with this
                    ' query. @@IDENTITY gives the last identity value produced in the session,
                    ' which is why it runs on the same connection and transaction right after the
                    ' INSERT.
                    obj._CodInfoEquipe = CInt(oCmd.ExecuteScalar())
                End If

                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM INFO_EQUIPES WHERE COD_INFO_EQUIPE = @COD_INFO_EQUIPE"
                    oCmd.Parameters.AddWithValue("@COD_INFO_EQUIPE", obj._CodInfoEquipe.Value)
                    obj._Tstamp = CInt(oCmd.ExecuteScalar())
                End If
            End Using

            ' Commita Transacao
            If bExternalTrans = False Then
                ' Commits only a transaction opened here; an external one stays open for the
                ' caller.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' ex.Number is compared with SQL_CHAVE_DUPLICADA and SQL_CHAVE_INDICE_DUPLICADA; for
            ' either one the message is built from the keys for the COD_DECISAO, FUNCAO and
            ' NOME_PESSOA columns as the values that must not repeat.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                'PK ou constraint
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabINFO_EQUIPESSingular"), String.Format("{0} {1},{2},{3}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmInfosEquipesColCOD_DECISAO"), ML.Valor("frmInfosEquipesColFUNCAO"), ML.Valor("frmInfosEquipesColNOME_PESSOA"))), ex)
            Else
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINFO_EQUIPESSingular")), ex)
            End If
            'Roolback das atualizacoes
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection becomes Nothing once the transaction has been
                ' completed or rolled back by the server, so the test avoids a second Rollback
                ' that would throw and hide the original error.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from Catch still runs Finally, which resets a failed new object's key and
            ' releases the connection before the exception leaves the method.
            Throw oExcept
        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabINFO_EQUIPESSingular")), ex)
            'Roolback das atualizacoes
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExcept
        Finally
            ' After a failed plain insert, a key taken from @@IDENTITY and any stamp are cleared
            ' so obj still counts as new and a retry inserts again; an update or a SaveAs keeps
            ' its key. bNew is False on updates because it is set only in the insert branch.
            If bNew AndAlso Not obj.SaveAs AndAlso oExcept IsNot Nothing Then obj._CodInfoEquipe = Nothing : obj._Tstamp = Nothing
            If bExternalTrans = False Then
                DBControl.ReleaseDBConnection(conn)
            End If
        End Try

        ' Reached only from the zero-rows path, since both Catch blocks throw on their own.
        If Not oExcept Is Nothing Then
            Throw oExcept
        End If
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Remove um registro da tabela INFO_EQUIPES
    ''' </summary>
    ''' <param name="obj">     Objeto a ser removido</param>
    ''' <param name="Trans">   Transação</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub Remove(ByRef obj As BOInfoEquipe, Optional ByVal Trans As Object = Nothing)

        ' Deletes the row whose key is obj._CodInfoEquipe, in its own transaction when none is
        ' given. The affected-row count is not checked, so removing a row that is already gone
        ' completes without error. A Nothing key makes Value throw inside the Try, which is
        ' reported as a removal error. obj itself is not changed.
        Dim conn As SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then

            bExternalTrans = False

            Try
                conn = DBControl.GetDBConnection(obj.CurrentDB) 'caso não haja passagem de transação, usa conexão do RW.
            Catch oExc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPESSingular")), oExc)
            End Try

        Else

            bExternalTrans = True
            conn = CType(Trans.Connection, SqlConnection)

        End If

        Try
            'Inicia transacao 
            If bExternalTrans = False Then
                Trans = conn.BeginTransaction()
            End If

            Using oCmd As New SqlCommand

                oCmd.Connection = conn

                oCmd.Transaction = CType(Trans, SqlTransaction)

                sb = New System.Text.StringBuilder
                sb.Append("DELETE FROM INFO_EQUIPES ")
                sb.Append("WHERE	COD_INFO_EQUIPE = @COD_INFO_EQUIPE ")

                oCmd.Parameters.AddWithValue("@COD_INFO_EQUIPE", obj._CodInfoEquipe.Value)

                oCmd.CommandText = sb.ToString()
                oCmd.ExecuteNonQuery()

            End Using

            'Commit das atualizacoes
            If bExternalTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' ex.Number equal to SQL_POSSUI_DEPENDENCIAS selects the WErroDependenciaM message
            ' instead of the generic removal message; both paths roll back a transaction opened
            ' here.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabINFO_EQUIPESSingular")), ex)
            Else
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINFO_EQUIPESSingular")), ex)
            End If
            'Roolback das atualizacoes
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabINFO_EQUIPESSingular")), ex)
            'Roolback das atualizacoes
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Unlike Salva, release and throw happen after the Try, so the connection is released on
        ' both success and failure before the held error is thrown.
        If bExternalTrans = False Then
            DBControl.ReleaseDBConnection(conn)
        End If

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

    End Sub

    ''' <summary>
    ''' Returns every INFO_EQUIPES row of one decision whose EQUIPE equals EquipeNome exactly (no
    ''' LIKE), mapped through CarregaDR and sorted by person name, then role. Without a transaction
    ''' it always reads the Producao database. No match yields an empty list, never Nothing. Trans
    ''' is typed SqlTransaction here, so its Connection needs no cast.
    ''' </summary>
    Public Shared Function CarregaPessoasDentro(ByVal CodDecisao As Integer, ByVal EquipeNome As String, Optional ByVal Trans As SqlTransaction = Nothing) As Generic.List(Of BOInfoEquipe)

        Dim conn As SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDr As SqlDataReader = Nothing
        Dim lst As New Generic.List(Of BOInfoEquipe)

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(eDatabases.Producao) 'caso não haja passagem de transação, usa conexão do RW.
            Catch oExc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPESSingular")), oExc)
            End Try
        Else
            conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)
                sb.Append("WHERE    COD_DECISAO = @CodDecisao ")
                sb.Append("AND    EQUIPE = @Equipe ")
                sb.Append("ORDER BY 6, 5 ")

                oCmd.Parameters.AddWithValue("@CodDecisao", CodDecisao)
                oCmd.Parameters.AddWithValue("@Equipe", EquipeNome)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = conn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDr = oCmd.ExecuteReader()

                While oDr.Read()
                    Dim o As New BOInfoEquipe
                    CarregaDR(oDr, o)
                    lst.Add(o)
                End While

                oDr.Close()
                oDr = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDr)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINFO_EQUIPESPlural")), ex)
        End Try

        'Fecha a conexão
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(conn)

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        Return lst

    End Function

    ''' <summary>
    ''' Clears tv and rebuilds it as one root node with a child per person. With a non-zero
    ''' CodDecisao the people come from INFO_EQUIPES rows of that decision; with CodDecisao = 0 they
    ''' are the members of team CodEquipe from INTEGRANTES and PESSOAS. Both queries return the same
    ''' four positions the loop reads: 0 node name, 1 node text, 2 INFO_EQUIPES key or NULL, 3 role.
    ''' </summary>
    Public Shared Sub CarregaTreeDentro(ByVal tv As System.Windows.Forms.TreeView, _
                                        ByVal CodDecisao As Integer, ByVal CodEquipe As Integer, Optional ByVal Trans As SqlTransaction = Nothing)

        Dim conn As SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDr As SqlDataReader = Nothing
        Dim Node, NodeEquipe As System.Windows.Forms.TreeNode

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(eDatabases.Producao) 'caso não haja passagem de transação, usa conexão do RW.
            Catch oExc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPESSingular")), oExc)
            End Try
        Else
            conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                If CodDecisao <> 0 Then
                    sb.Append("SELECT	")
                    ' ISNULL falls back to the bare name when FUNCAO is NULL, because
                    ' concatenating NULL yields NULL: name N with role F shows "N (F)", and with
                    ' no role just "N". ORDER BY 2 sorts by this display text.
                    sb.Append(" P.NOME_PESSOA as NOME, ISNULL(P.NOME_PESSOA + ' (' + FUNCAO + ')', P.NOME_PESSOA) as FUNCAO, P.COD_INFO_EQUIPE, P.FUNCAO ")
                    sb.Append("FROM	INFO_EQUIPES AS P ")
                    sb.Append("WHERE    P.COD_DECISAO = @CodDecisao ")
                    sb.Append("ORDER BY 2 ")
                    oCmd.Parameters.AddWithValue("@CodDecisao", CodDecisao)
                Else
                    ' NULL in the key position means team members get no Tag; COD_FP fills the
                    ' role position as a number, which the loop uses directly as the image index.
                    sb.Append("SELECT	P.NOME, P.NOME, NULL, P.COD_FP AS FUNCAO ")
                    sb.Append(" FROM	INTEGRANTES AS I INNER JOIN PESSOAS P ON P.COD_PESSOA=I.COD_PESSOA ")
                    sb.Append("   WHERE(I.COD_EQUIPE = @CodEquipe) ")
                    sb.Append("ORDER BY 1")
                    oCmd.Parameters.AddWithValue("@CodEquipe", CodEquipe)
                End If
                oCmd.CommandText = sb.ToString
                oCmd.Connection = conn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDr = oCmd.ExecuteReader()

                ' The tree is cleared only after ExecuteReader succeeds, so a failing query leaves
                ' the old nodes in place.
                tv.Nodes.Clear()
                NodeEquipe = New System.Windows.Forms.TreeNode(ML.Valor("WIntegrantes"))
                tv.Nodes.Add(NodeEquipe)

                While oDr.Read()
                    Node = New System.Windows.Forms.TreeNode(CType(oDr.Item(1), String))
                    Node.Name = CType(oDr.Item(0), String)
                    ' Both branches pick the image by professional role code. For a decision the
                    ' code is looked up from the role name; for a team it is read from column 3
                    ' (COD_FP).
                    If CodDecisao <> 0 Then
                        'Caso seja a equipe de decisao preenche o ícone do integrante com a função do combo
                        Dim BOFP As New BOFuncaoProfissional
                        If oDr.Item(3) IsNot System.DBNull.Value AndAlso BOFP.CarregaAK2(CType(oDr.Item(3), String), Nothing, eDatabases.Producao) Then
                            Node.ImageIndex = BOFP.CodFp.Value
                            Node.SelectedImageIndex = Node.ImageIndex
                        End If
                    Else
                        'Ele checa linha a linha o código da função para trazer a imagem de acordo
                        Node.ImageIndex = CInt(oDr.Item(3))
                        Node.SelectedImageIndex = Node.ImageIndex
                    End If
                    'Coloca a chave de INFO_EQUIPES em Tag para ser usada depois no menu de contexto
                    If oDr.Item(2) IsNot System.DBNull.Value Then
                        Node.Tag = CInt(oDr.Item(2))
                    End If
                    NodeEquipe.Nodes.Add(Node)
                End While

                oDr.Close()
                oDr = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDr)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINFO_EQUIPESPlural")), ex)
        End Try

        'Fecha a conexão
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(conn)

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

    End Sub

    ''' <summary>
    ''' Fills tv with people not yet listed for decision CodDecisao, grouped under bold team nodes.
    ''' A person is left out when PESSOAS.NOME appears as NOME_PESSOA in that decision's
    ''' INFO_EQUIPES rows, so the match is by name, not by code. FiltroFuncao restricts the list to
    ''' one role code; without it only roles with INTEGRANTE = 1 are listed. FiltroNomePessoa is
    ''' applied with LIKE as given.
    ''' </summary>
    Public Shared Sub CarregaTreeFora(ByVal tv As System.Windows.Forms.TreeView, _
                                      ByVal CodDecisao As Integer, _
                                      ByVal CodEquipe As Integer, _
                                      ByVal FiltroNomePessoa As String, _
                                      ByVal FiltroFuncao As System.Nullable(Of Integer), _
                                      Optional ByVal Trans As SqlTransaction = Nothing)

        Dim conn As SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDr As SqlDataReader = Nothing
        Dim Node, NodeEquipeAnt As System.Windows.Forms.TreeNode
        Dim CodEqAnt, CodEq As Nullable(Of Integer)

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(eDatabases.Producao) 'caso não haja passagem de transação, usa conexão do RW.
            Catch oExc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPESSingular")), oExc)
            End Try
        Else
            conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                sb = New System.Text.StringBuilder
                sb.Append("SELECT	DISTINCT ")
                sb.Append(" P.COD_PESSOA, P.NOME, P.COD_FP AS FUNCAO, I.COD_EQUIPE, E.NOME, FP.NOME_CURTO AS NOMEFUNCAO ")
                sb.Append("FROM PESSOAS P ")
                ' The LEFT JOINs keep people with no team, whose team columns come back NULL.
                ' Because the team code is in the DISTINCT list, a person in two teams yields two
                ' rows and appears under both team nodes.
                sb.Append(" LEFT OUTER JOIN INTEGRANTES I   ON P.COD_PESSOA = I.COD_PESSOA ")
                sb.Append(" LEFT OUTER JOIN EQUIPES E       ON I.COD_EQUIPE = E.COD_EQUIPE ")
                sb.Append(" LEFT OUTER JOIN FUNCOES_PROFISSIONAIS FP  ON FP.COD_FP = P.COD_FP ")
                sb.Append("WHERE    P.NOME NOT IN ( ")
                sb.Append("         SELECT  I2.NOME_PESSOA ")
                sb.Append("         FROM    INFO_EQUIPES I2 ")
                ' IS NOT NULL is needed: if the subquery returned any NULL, NOT IN would be
                ' unknown for every person and no rows would be listed.
                sb.Append("         WHERE   I2.COD_DECISAO = @CodDecisao AND I2.NOME_PESSOA IS NOT NULL ) ")
                If FiltroFuncao IsNot Nothing Then
                    sb.AppendFormat("AND  P.COD_FP = {0} ", FiltroFuncao.Value.ToString)
                Else
                    ' Filtering FP.INTEGRANTE in WHERE also drops people with no matching
                    ' FUNCOES_PROFISSIONAIS row, since the outer-joined column is NULL for them.
                    sb.Append("AND  FP.INTEGRANTE = 1 ")
                End If
                If FiltroNomePessoa <> String.Empty Then
                    sb.Append(" AND P.NOME LIKE @FiltroNome ")
                    oCmd.Parameters.AddWithValue("@FiltroNome", FiltroNomePessoa)
                End If
                ' Sorts by team code, then person name. SQL Server puts NULL team codes first, so
                ' all team-less people arrive before any team and land under the initial node
                ' created below.
                sb.Append("ORDER BY 4,2 ")

                oCmd.Parameters.AddWithValue("@CodDecisao", CodDecisao)
                oCmd.Parameters.AddWithValue("@CodEquipe", CodEquipe)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = conn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDr = oCmd.ExecuteReader()

                tv.Nodes.Clear()
                CodEqAnt = Nothing
                ' This initial node, with an empty Name and no Tag, holds the people without a
                ' team; it is added even when no such person exists.
                NodeEquipeAnt = New System.Windows.Forms.TreeNode(ML.Valor("WSemEquipe"))
                NodeEquipeAnt.Name = String.Empty
                tv.Nodes.Add(NodeEquipeAnt)

                While oDr.Read()
                    ' Node text joins the person name and the short role name, so name N with role
                    ' S shows "N (S)". Name holds COD_PESSOA as text and ImageIndex the role code.
                    Node = New System.Windows.Forms.TreeNode(String.Format("{0} ({1})", oDr.Item(1), oDr.Item(5)))
                    Node.Name = CType(oDr.Item(0), String)
                    Node.ImageIndex = CInt(oDr.Item(2))
                    Node.SelectedImageIndex = Node.ImageIndex
                    If oDr.Item(3) Is System.DBNull.Value Then
                        CodEq = Nothing
                    Else
                        CodEq = CInt(oDr.Item(3))
                    End If
                    ' A new team node starts when the row moves from no team to a team, or from
                    ' one team code to another. Because NULLs sort first, a change from a team
                    ' back to no team does not occur, and team-less rows stay under the initial
                    ' node. Example: team codes NULL, NULL, 3, 3, 5 give the initial node with two
                    ' people, then nodes for team 3 with two and team 5 with one.
                    If (CodEq IsNot Nothing) <> (CodEqAnt IsNot Nothing) Then
                        'caso o nó atual seja uma equipe diferente da anterior
                        CodEqAnt = CodEq
                        NodeEquipeAnt = New System.Windows.Forms.TreeNode(CType(oDr.Item(4), String))
                        NodeEquipeAnt.Name = CType(oDr.Item(3), String)
                        NodeEquipeAnt.Tag = CInt(oDr.Item(3))
                        ' Team nodes are drawn bold in the font family and size from Estilo; Tag
                        ' carries the team code as Integer and Name the same code as text.
                        Dim font As New System.Drawing.Font(New System.Drawing.FontFamily(Estilo.sFont), Estilo.FontSize, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
                        NodeEquipeAnt.NodeFont = font
                        tv.Nodes.Add(NodeEquipeAnt)
                    ElseIf CodEq IsNot Nothing Then
                        'caso ambos tenham decisão, verifica se há troca de equipes
                        If CodEq.Value <> CodEqAnt.Value Then
                            'caso seja um nó de equipe diferente
                            CodEqAnt = CodEq
                            NodeEquipeAnt = New System.Windows.Forms.TreeNode(CType(oDr.Item(4), String))
                            NodeEquipeAnt.Name = CType(oDr.Item(3), String)
                            NodeEquipeAnt.Tag = CInt(oDr.Item(3))
                            Dim font As New System.Drawing.Font(New System.Drawing.FontFamily(Estilo.sFont), Estilo.FontSize, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
                            NodeEquipeAnt.NodeFont = font
                            tv.Nodes.Add(NodeEquipeAnt)
                        End If
                    End If
                    'Adiciona ao nó de equipe atual
                    NodeEquipeAnt.Nodes.Add(Node)

                End While

                oDr.Close()
                oDr = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDr)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINFO_EQUIPESPlural")), ex)
        End Try

        'Fecha a conexão
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(conn)

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

    End Sub

    ''' <summary>
    ''' Returns a DataTable of distinct rows for the filter, adding COD_EQUIPE from DECISOES; the
    ''' INNER JOIN drops INFO_EQUIPES rows whose decision has no DECISOES row. Unlike CarregaArray,
    ''' nMaxReg becomes TOP n in the SQL, applied to the distinct rows sorted by person name
    ''' (position 2). Column names in the table come from the select list, including the NOME alias.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroInfoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As System.Data.DataTable

        Dim conn As SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim dt As New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                conn = DBControl.GetDBConnection(UseDB)
            Catch oExc As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINTEGRANTESSingular")), oExc)
            End Try
        Else
            conn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                sb = New System.Text.StringBuilder

                sb.Append("SELECT DISTINCT ")
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("P.COD_INFO_EQUIPE, P.NOME_PESSOA as NOME, P.FUNCAO, D.COD_EQUIPE, P.COD_DECISAO, P.PLACA_VEICULO, P.EQUIPE, P.ORGAO_EMISSOR, P.NUM_REGISTRO ")
                sb.Append(" FROM	INFO_EQUIPES P ")
                sb.Append(" INNER JOIN	DECISOES D ON D.COD_DECISAO = P.COD_DECISAO ")

                ' MontaFiltros must run after the FROM and JOIN and before ORDER BY, because it
                ' appends its WHERE clause to whatever text sb already holds. Its P. prefixes also
                ' keep COD_DECISAO from clashing with D.COD_DECISAO.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                sb.Append("ORDER BY 2 ")

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = conn

                If Not Trans Is Nothing Then
                    oCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dt = New System.Data.DataTable

                Dim da As New SqlClient.SqlDataAdapter(oCmd)
                ' Fill reads every matching row into dt. On failure the error is held and thrown
                ' after the connection is released, so a partly filled table is never returned.
                da.Fill(dt)
                da.Dispose()

            End Using

        Catch ex As Exception
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINTEGRANTESPlural")), ex)
        End Try

        'Fecha a conexão
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(conn)

        If Not oExcept Is Nothing Then
            Throw oExcept
        End If

        Return dt

    End Function

End Class
