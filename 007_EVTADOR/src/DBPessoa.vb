' Reads and writes people in the PESSOAS table and in a copy of that table under UserDW, through
' shared methods that fill BOPessoa objects. Queries start from SqlSelect, gain conditions from
' MontaFiltros, and CarregaDR copies each row into a BOPessoa. Salva and Remove write through
' ParametrosSqlCommand, and Salva then replaces the person's shift preferences through
' SalvarPreferencias. Methods with an optional Trans use that transaction's connection when one is
' given and leave its lifetime to the caller. When Trans is Nothing they open their own
' connection, and for writes their own transaction, and finish and release it themselves. Failures
' are wrapped in ApplicationException, mostly with messages looked up through ML.Valor.
Imports System.Data.SqlClient
Imports System.Text
Imports SAPHPBO
Imports SAPHPBO.DBControl
Imports SAPHPBO.eDatabases
Imports SAPHPBO.eTripletoF
Imports TeldeRex
Imports TeldeRex.ML
Imports SyleNia
Imports SAPHPBO.MyExtensions


Public Class DBPessoa
    Friend BOPessoa As Object

#Region "Carrega"

    ''' <summary>
    ''' Loads every person that matches Filtro into an array. The SQL is SqlSelect followed by
    ''' whatever MontaFiltros appends, and CarregaDR fills a new BOPessoa for each row. No rows
    ''' gives a zero-length array, not Nothing. Without Trans the connection always comes from the
    ''' Producao database, not from any object's CurrentDB. A failure is kept in ex1 and thrown only
    ''' after the method's own connection has been handed to ReleaseDBConnection, so the connection
    ''' is returned on both paths.
    ''' </summary>
    Public Shared Function CarregaArray(Filtro As FiltroPessoa, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOPessoa()
        Dim Conn As SqlConnection = Nothing
        Dim SqlAux As StringBuilder
        Dim ex1 As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim wh As Boolean = False
        Dim oAL As New ArrayList
        Dim obj As BOPessoa

        ' Trans is late-bound as Object, so any object exposing Connection works here. When it is
        ' given, this method neither opens nor releases a connection.
        If Trans Is Nothing Then
            Try
                Conn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Turno: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Conn = Trans.Connection
        End If
        Try
            Dim oCmd As New SqlCommand
            Try
                SqlAux = New StringBuilder
                SqlAux.Append(SqlSelect())
                ' wh starts False, so the first condition that MontaFiltros adds opens with WHERE
                ' and every later one with AND. With a Nothing filter no WHERE is written and the
                ' whole table is read.
                MontaFiltros(Filtro, SqlAux, oCmd, wh)
                oCmd.CommandText = SqlAux.ToString
                oCmd.Connection = Conn
                ' SqlClient requires a command on a connection with a pending local transaction to
                ' carry that transaction. Otherwise ExecuteReader throws, so this line must stay
                ' whenever Trans is passed.
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                DR = oCmd.ExecuteReader
                While DR.Read
                    obj = New BOPessoa
                    CarregaDR(DR, obj)
                    oAL.Add(obj)
                End While
                ' The reader is closed and cleared before the Finally disposes the command. A
                ' later failure then passes Nothing, not a finished reader, to FechaDataReader.
                DR.Close()
                DR = Nothing
            Finally
                If oCmd IsNot Nothing Then CType(oCmd, IDisposable).Dispose()
            End Try
        Catch ex As Exception
            ' Reached when building, executing or reading fails. Any reader left open is handed to
            ' FechaDataReader before the error is wrapped, so the connection can be released
            ' below.
            FechaDataReader(DR)
            ex1 = New ApplicationException("Erro durante a carga do array de Turno. ", ex)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(Conn)
        If ex1 IsNot Nothing Then Throw ex1
        ' ToArray with the element type builds a typed BOPessoa array from the untyped ArrayList.
        ' The CType cannot fail because only BOPessoa objects were added.
        Return CType(oAL.ToArray(GetType(BOPessoa)), BOPessoa())
    End Function
    ''' <summary>
    ''' Loads all BOEscalaRegraEntidade rows with obj.CodPessoa inside the given transaction and
    ''' removes them one at a time with the same trans. When the person has no rules the loop body
    ''' never runs. obj is ByRef but is not reassigned.
    ''' </summary>
    Public Shared Sub RemoveRegras(ByRef obj As BOPessoa, trans As Object)
        Dim Index As Integer

        Dim lstRegras = BOEscalaRegraEntidade.CarregaArray(New FiltroEscalaRegraEntidade With {.CodPessoa = obj.CodPessoa}, 0, trans)

        For Index = 0 To lstRegras.Length - 1
            lstRegras(Index).Remove(trans)
        Next

    End Sub

    ''' <summary>
    ''' Saves each entry of obj.Regras with trans, in list order. Rows already stored are not
    ''' removed here, so calling RemoveRegras first in the same transaction turns the pair into a
    ''' full replacement of the person's rules.
    ''' </summary>
    Public Shared Sub SalvaRegras(ByRef obj As BOPessoa, trans As Object)
        Dim Index As Integer
        For Index = 0 To obj.Regras.Count - 1
            obj.Regras(Index).Salva(trans)
        Next

    End Sub


    ''' <summary>
    ''' Looks a person up by primary key and fills obj in place. It returns True only when a row was
    ''' found. When no row matches, obj keeps every value it had and the result is False. The
    ''' connection comes from obj.CurrentDB rather than a fixed database, so the object decides
    ''' where it is loaded from.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOPessoa, CodPessoa As Integer, Optional Trans As Object = Nothing) As Boolean
        Dim Conn As SqlConnection = Nothing
        Dim SqlAux As StringBuilder
        Dim ex1 As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOASSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If
        Try
            SqlAux = New StringBuilder
            SqlAux.Append(SqlSelect())
            ' SqlSelect ends at FROM PESSOAS P with no condition, so the WHERE is written here
            ' directly instead of through MontaFiltros.
            SqlAux.Append("WHERE  COD_PESSOA = @COD_PESSOA ")
            ' Using disposes the command even when ExecuteReader or CarregaDR throws. The reader
            ' itself is dealt with by FechaDataReader in the Catch.
            Using oCmd As New SqlCommand(SqlAux.ToString(), Conn)
                oCmd.Parameters.AddWithValue("@COD_PESSOA", CodPessoa)

                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                DR = oCmd.ExecuteReader
                ' Only the first row is read. COD_PESSOA is the key, so at most one is expected.
                If DR.Read Then
                    bAchou = True
                    CarregaDR(DR, obj)
                End If
                DR.Close()
            End Using
        Catch ex As Exception
            FechaDataReader(DR)
            ex1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabPESSOASSingular")), ex)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(Conn)
        If ex1 IsNot Nothing Then Throw ex1
        Carrega = bAchou
    End Function

    ''' <summary>
    ''' Finds a person by exact name, optionally narrowed to one COD_FP, and fills obj from the
    ''' first row read. No return type is declared, so the result is a Boolean boxed as Object. When
    ''' Funcao is Nothing and several people share the name, no ORDER BY fixes which row fills obj.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOPessoa, Funcao As Integer?, Nome As String, Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim SqlAux As StringBuilder
        Dim Ex1 As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOASSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If
        Try
            Dim oCmd As New SqlCommand
            Try
                SqlAux = New StringBuilder
                SqlAux.Append(SqlSelect())
                ' The name is compared with =, not LIKE, so wildcard characters in Nome are
                ' matched literally. This differs from the Nome condition in MontaFiltros.
                SqlAux.Append("WHERE  ")
                SqlAux.Append(" NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)

                ' With Funcao given, the lookup becomes the pair of function and name. That is the
                ' pair named in the duplicate-key message raised by Salva.
                If Funcao.HasValue Then
                    SqlAux.Append("AND  COD_FP = @COD_FP ")
                    oCmd.Parameters.AddWithValue("@COD_FP", Funcao.Value)
                End If


                oCmd.CommandText = SqlAux.ToString()
                oCmd.Connection = Conn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                DR = oCmd.ExecuteReader

                If DR.Read Then
                    bAchou = True
                    CarregaDR(DR, obj)
                End If
                DR.Close()
                DR = Nothing
            Finally
                If oCmd IsNot Nothing Then CType(oCmd, IDisposable).Dispose()
            End Try
        Catch ex As Exception
            FechaDataReader(DR)
            Ex1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabPESSOASSingular")), ex)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(Conn)
        If Ex1 IsNot Nothing Then Throw Ex1
        Return bAchou
    End Function

    ''' <summary>
    ''' Finds a person by exact NUM_REGISTRO and fills obj from the first row read. As in
    ''' CarregaAK1, the undeclared return type makes the result a boxed Boolean. obj is left
    ''' untouched when nothing matches.
    ''' </summary>
    Public Shared Function CarregaAK2(ByRef obj As BOPessoa, NumRegistro As String, Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim SqlAux As StringBuilder
        Dim Ex1 As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bAchou As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOASSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If
        Try
            Dim oCmd As New SqlCommand
            Try
                SqlAux = New StringBuilder
                SqlAux.Append(SqlSelect())

                SqlAux.Append("WHERE  NUM_REGISTRO = @NUM_REGISTRO ")
                oCmd.Parameters.AddWithValue("@NUM_REGISTRO", NumRegistro)

                oCmd.CommandText = SqlAux.ToString()
                oCmd.Connection = Conn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                DR = oCmd.ExecuteReader
                If DR.Read Then
                    bAchou = True
                    CarregaDR(DR, obj)
                End If
                DR.Close()
                DR = Nothing
            Finally
                If oCmd IsNot Nothing Then CType(oCmd, IDisposable).Dispose()
            End Try
        Catch ex As Exception
            FechaDataReader(DR)
            Ex1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabPESSOASSingular")), ex)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(Conn)
        If Ex1 IsNot Nothing Then Throw Ex1
        Return bAchou
    End Function

    ''' <summary>
    ''' Writes the PESO of every given person in one transaction of its own on the Producao
    ''' database. All updates commit together, or none do. An update that matches no row does not
    ''' stop the loop and raises no error. It takes no Trans, so it cannot join a caller's
    ''' transaction.
    ''' </summary>
    Public Shared Sub SalvarPesos(Pessoas As BOPessoa())
        Dim Conn As SqlConnection = Nothing
        Dim SqlAux As StringBuilder
        Dim ex1 As ApplicationException = Nothing
        Dim lIndex As Integer
        Dim Trans As SqlTransaction

        Try
            Conn = GetDBConnection(eDatabases.Producao)
            Trans = Conn.BeginTransaction
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOASSingular")), ex)
        End Try

        Try
            ' LBound/UBound walk the whole array. An empty array has UBound -1, so no update runs
            ' and an empty transaction is committed. A Nothing array makes UBound throw inside the
            ' Try, and that error is wrapped like any other.
            For lIndex = LBound(Pessoas) To UBound(Pessoas)
                Dim cmd As New SqlCommand
                ' A fresh command per person keeps parameters from piling up. The Finally disposes
                ' each one even when its update throws.
                Try
                    SqlAux = New StringBuilder
                    SqlAux.Append("UPDATE PESSOAS SET PESO=@PESO WHERE COD_PESSOA=@COD_PESSOA")
                    cmd.CommandText = SqlAux.ToString()
                    cmd.Connection = Conn
                    cmd.Transaction = Trans

                    cmd.Parameters.AddWithValue("@COD_PESSOA", Pessoas(lIndex).CodPessoa)
                    cmd.Parameters.AddWithValue("@PESO", Pessoas(lIndex).Peso)
                    cmd.ExecuteNonQuery()
                Finally
                    If cmd IsNot Nothing Then CType(cmd, IDisposable).Dispose()
                End Try
            Next

            ' Commit comes only after every update succeeded, so the first failure leaves the
            ' table as it was once the Catch rolls back.
            Trans.Commit()

            ReleaseDBConnection(Conn)
        Catch ex As Exception
            ex1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabPESSOASPlural")), ex)
            ' The rollback is wrapped on its own so that a failure while rolling back cannot
            ' replace the original error already stored in ex1.
            Try
                Trans.Rollback()
            Catch
            End Try
            Trans.Dispose()
            ReleaseDBConnection(Conn)
        End Try
        If ex1 IsNot Nothing Then Throw ex1

    End Sub

    ''' <summary>
    ''' Returns the next free weight: one more than the highest PESO among the people matched by
    ''' Filtro. It reads the table and writes nothing. For matched weights 3 and 7 it returns 8.
    ''' When nothing matches, or every matched PESO is NULL, MAX yields NULL and the result is 1.
    ''' </summary>
    Public Shared Function SetPeso(Filtro As FiltroPessoa, Optional Trans As Object = Nothing) As Integer
        Dim Conn As SqlConnection = Nothing
        Dim SqlAux As StringBuilder
        Dim ex1 As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim oAL As New ArrayList
        Dim obj As BOPessoa
        Dim nPeso As Integer
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Turno: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Conn = Trans.Connection
        End If
        Try
            Dim oCmd As New SqlCommand
            Try
                SqlAux = New StringBuilder

                SqlAux.Append("Select (Max(Peso) + 1) as Peso ")
                ' MontaFiltros writes its conditions against alias P, and this FROM supplies that
                ' alias (written p), so any filter field can be combined with the aggregate.
                SqlAux.Append("From Pessoas p ")

                MontaFiltros(Filtro, SqlAux, oCmd, bWhere)
                oCmd.CommandText = SqlAux.ToString
                oCmd.Connection = Conn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                DR = oCmd.ExecuteReader
                ' An aggregate without GROUP BY yields exactly one row even when no person
                ' matches, so the NULL branch, not a missing row, is what covers the empty case.
                If DR.Read Then
                    If DR(0) IsNot DBNull.Value Then
                        ' DR(0) arrives as a boxed number. Integer.Parse receives it through VB's
                        ' implicit conversion to String.
                        nPeso = Integer.Parse(DR(0))
                    Else
                        nPeso = 1
                    End If

                End If
                DR.Close()
                DR = Nothing
            Finally
                If oCmd IsNot Nothing Then CType(oCmd, IDisposable).Dispose()
            End Try
        Catch ex As Exception
            FechaDataReader(DR)
            ex1 = New ApplicationException("Erro durante a carga do array de Turno. ", ex)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(Conn)
        If ex1 IsNot Nothing Then Throw ex1
        Return nPeso
    End Function

    ''' <summary>
    ''' Fills the list control oList with people shown as "name - function", each valued by
    ''' COD_PESSOA. People whose codes sit in oExceptionList are skipped. Both lists are late-bound
    ''' and only need an Items collection. The inner join to FUNCOES_PROFISSIONAIS drops anyone
    ''' whose COD_FP has no matching function.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroPessoa, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
        Dim conn As SqlConnection = Nothing
        Dim wh As Boolean = False
        Dim SqlAux As StringBuilder
        Dim ExAux As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                conn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOASSingular")), ex)
            End Try
        Else
            conn = Trans.Connection
        End If
        Try
            Dim oCmd As New SqlCommand
            Try
                SqlAux = New StringBuilder
                SqlAux.Append("SELECT	")
                ' TOP is written only for a positive nMaxReg, so the default 0 means no limit.
                If nMaxReg > 0 Then
                    SqlAux.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                SqlAux.Append("COD_PESSOA, P.NOME, FP.NOME AS FUNCAO ")
                SqlAux.Append("FROM	PESSOAS AS P ")

                SqlAux.Append("INNER JOIN FUNCOES_PROFISSIONAIS FP ON P.COD_FP = FP.COD_FP ")

                ' The join is already written before the filters are appended, and MontaFiltros
                ' refers to alias P, which PESSOAS AS P provides.
                MontaFiltros(Filtro, SqlAux, oCmd, wh)
                ' The exclusion is joined the same way as MontaFiltros' conditions. wh tells
                ' whether a WHERE exists yet, so the clause opens with WHERE or AND accordingly.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not wh Then
                        SqlAux.Append(" WHERE ")
                        wh = True
                    Else
                        SqlAux.Append(" AND ")
                    End If
                    SqlAux.Append(" COD_PESSOA NOT IN ( ")
                    Dim sbList As New StringBuilder
                    Dim nExcecao As Integer = 0
                    ' Each excluded value gets its own numbered parameter. With three items the
                    ' clause reads COD_PESSOA NOT IN ( @ExcPessoa0,@ExcPessoa1,@ExcPessoa2 ), and
                    ' the comma is written only before the second and later names.
                    For Each li As ListItem In oExceptionList.Items
                        If sbList.Length > 0 Then sbList.Append(",")
                        sbList.AppendFormat("@ExcPessoa{0}", nExcecao)
                        oCmd.Parameters.AddWithValue("@ExcPessoa" & nExcecao.ToString, li.Value)
                        nExcecao += 1
                    Next
                    SqlAux.Append(sbList.ToString)
                    SqlAux.Append(" ) ")

                End If

                ' ORDER BY 2 sorts on the second selected column, P.NOME. It is appended after
                ' every condition because nothing may follow it in this statement.
                SqlAux.Append("ORDER BY 2 ")
                oCmd.CommandText = SqlAux.ToString
                oCmd.Connection = conn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                DR = oCmd.ExecuteReader
                ' The list is cleared only after the query has executed. If connecting or
                ' executing fails, the items already shown stay as they were.
                oList.Items.Clear()
                While DR.Read
                    ' Column 1 is the person's name and column 2 the function name for the text.
                    ' Column 0, COD_PESSOA, becomes the item value.
                    oList.Items.Add(New SyleNia.ListItem(String.Format("{0} - {1}", DR(1), DR(2)), DR(0)))
                End While
                DR.Close()
                DR = Nothing
            Finally
                If oCmd IsNot Nothing Then CType(oCmd, IDisposable).Dispose()
            End Try
        Catch ex As Exception
            FechaDataReader(DR)
            ExAux = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabPESSOASPlural")), ex)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(conn)
        If ExAux IsNot Nothing Then Throw ExAux
    End Sub

    ''' <summary>
    ''' Lists active people whose name does not appear in INFO_EQUIPES for CodDecisao. Each tuple
    ''' holds COD_PESSOA, NOME and the function's NOME_CURTO. The values are turned into String by
    ''' implicit conversion. Team columns are selected but left out of the tuples, so they only
    ''' affect ordering and duplicates.
    ''' </summary>
    Public Shared Function CarregaPessoasForaInfoEquipe(CodDecisao As Integer, FiltroNomePessoa As String, FiltroFuncao As Integer?, Optional Trans As SqlTransaction = Nothing) As List(Of Tuple(Of String, String, String))
        Dim Conn As SqlConnection = Nothing
        Dim SqlAux As StringBuilder
        Dim ex1 As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim retorno As New List(Of Tuple(Of String, String, String))

        If Trans Is Nothing Then
            Try
                Conn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabINFO_EQUIPESSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Dim oCmd As New SqlCommand

            Try
                SqlAux = New StringBuilder
                ' DISTINCT collapses identical rows only. A person who belongs to two teams yields
                ' two rows that differ in COD_EQUIPE and E.NOME, and therefore appears twice in
                ' the returned list.
                SqlAux.Append("SELECT	DISTINCT ")
                SqlAux.Append(" P.COD_PESSOA, P.NOME, P.COD_FP AS FUNCAO, I.COD_EQUIPE, E.NOME, FP.NOME_CURTO AS NOMEFUNCAO ")
                SqlAux.Append("FROM PESSOAS P ")
                SqlAux.Append(" LEFT OUTER JOIN INTEGRANTES I   ON P.COD_PESSOA = I.COD_PESSOA ")
                SqlAux.Append(" LEFT OUTER JOIN EQUIPES E       ON I.COD_EQUIPE = E.COD_EQUIPE ")
                SqlAux.Append(" LEFT OUTER JOIN FUNCOES_PROFISSIONAIS FP  ON FP.COD_FP = P.COD_FP ")
                SqlAux.Append("WHERE    P.ATIVO = 1 ")
                ' Exclusion is by name, not by code, so every person sharing a name listed for the
                ' decision is left out. Under SQL NOT IN semantics, a NULL NOME_PESSOA in the
                ' subquery makes the condition unknown for every row, and then nothing is
                ' returned.
                SqlAux.Append(" AND     P.NOME NOT IN ( ")
                SqlAux.Append("         SELECT  I2.NOME_PESSOA ")
                SqlAux.Append("         FROM    INFO_EQUIPES I2 ")
                SqlAux.Append("         WHERE   I2.COD_DECISAO = @CodDecisao ) ")
                ' A given function narrows to that exact COD_FP. Without one, only people whose
                ' function has INTEGRANTE = 1 qualify. Through the left join, that also drops
                ' people with no function row.
                If FiltroFuncao.HasValue Then
                    SqlAux.AppendFormat("AND  P.COD_FP = {0} ", FiltroFuncao.Value.ToString)
                Else
                    SqlAux.Append("AND  FP.INTEGRANTE = 1 ")
                End If
                ' An empty pattern or "%%" adds no name condition. In VB a Nothing string equals
                ' String.Empty, so Nothing skips it too. Otherwise the value is used with LIKE as
                ' given, so the caller supplies its own wildcards.
                If Not (FiltroNomePessoa = String.Empty Or FiltroNomePessoa = "%%") Then
                    SqlAux.Append(" AND P.NOME LIKE @FiltroNome ")
                    oCmd.Parameters.AddWithValue("@FiltroNome", FiltroNomePessoa)
                End If
                ' Sorts by team code and then by person name. SQL Server sorts NULLs first in
                ' ascending order, so people with no team come before all teams.
                SqlAux.Append("ORDER BY 4,2 ")
                oCmd.Parameters.AddWithValue("@CodDecisao", CodDecisao)
                oCmd.CommandText = SqlAux.ToString

                oCmd.Connection = Conn
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                DR = oCmd.ExecuteReader

                Dim tItem As Tuple(Of String, String, String)
                While DR.Read
                    tItem = New Tuple(Of String, String, String)(DR(0), DR(1), DR(5))
                    retorno.Add(tItem)
                End While
                DR.Close()
                DR = Nothing
            Finally
                If oCmd IsNot Nothing Then CType(oCmd, IDisposable).Dispose()
            End Try
        Catch ex As Exception
            FechaDataReader(DR)
            ex1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabINFO_EQUIPESPlural")), ex)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(Conn)
        If ex1 IsNot Nothing Then Throw ex1

        Return retorno
    End Function

    ''' <summary>
    ''' Appends one condition for each filled field of Filtro. The first condition written opens
    ''' with WHERE and every later one with AND. bWhere is ByRef, so the caller learns whether a
    ''' WHERE exists and can continue the clause. Every condition names alias P, so the query's FROM
    ''' must alias PESSOAS as P. String fields match with LIKE, and each parameter name is fixed, so
    ''' this should run once per command.
    ''' </summary>
    Protected Shared Sub MontaFiltros(Filtro As FiltroPessoa, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' A Nothing filter adds nothing and leaves bWhere as it was.
        If Filtro IsNot Nothing Then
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

            ' String fields are skipped when empty. VB's <> treats Nothing as equal to
            ' String.Empty, so an unset string field adds no condition either.
            If Filtro.Celular <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CELULAR LIKE @Celular ")
                oCmd.Parameters.AddWithValue("@Celular", Filtro.Celular)
            End If

            If Filtro.CodBairro.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO = @CodBairro ")
                oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro.Value)
            End If
            If Filtro.CodBairroI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO >= @CodBairroI ")
                oCmd.Parameters.AddWithValue("@CodBairroI", Filtro.CodBairroI.Value)
            End If

            If Filtro.CodBairroF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAIRRO <= @CodBairroF ")
                oCmd.Parameters.AddWithValue("@CodBairroF", Filtro.CodBairroF.Value)
            End If

            If Filtro.CodCentral.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL = @CodCentral ")
                oCmd.Parameters.AddWithValue("@CodCentral", Filtro.CodCentral.Value)
            End If

            If Filtro.CodCentralI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL >= @CodCentralI ")
                oCmd.Parameters.AddWithValue("@CodCentralI", Filtro.CodCentralI.Value)
            End If

            If Filtro.CodCentralF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CENTRAL <= @CodCentralF ")
                oCmd.Parameters.AddWithValue("@CodCentralF", Filtro.CodCentralF.Value)
            End If

            If Filtro.CodPessoa.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA = @CodPessoa ")
                oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
            End If
            If Filtro.CodPessoaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA >= @CodPessoaI ")
                oCmd.Parameters.AddWithValue("@CodPessoaI", Filtro.CodPessoaI.Value)
            End If

            If Filtro.CodPessoaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA <= @CodPessoaF ")
                oCmd.Parameters.AddWithValue("@CodPessoaF", Filtro.CodPessoaF.Value)
            End If

            If Filtro.Endereco <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ENDERECO LIKE @Endereco ")
                oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
            End If

            If Filtro.CodFP.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_FP = @CODFP ")
                oCmd.Parameters.AddWithValue("@CODFP", Filtro.CodFP.Value)
            End If

            If Filtro.CodFPI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_FP >= @CODFPI ")
                oCmd.Parameters.AddWithValue("@CODFPI", Filtro.CodFPI.Value)
            End If

            If Filtro.CodFPF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_FP <= @CODFPF ")
                oCmd.Parameters.AddWithValue("@CODFPF", Filtro.CodFPF.Value)
            End If

            ' The codes are written into the SQL as text, not as parameters. For CodFPs 3 and 5
            ' the loop builds " P.COD_FP IN (  3,  5, ". Removing the last two characters drops
            ' the trailing ", ", and " ) " closes the list.
            If Filtro.CodFPs IsNot Nothing AndAlso Filtro.CodFPs.Count > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_FP IN ( ")
                For Each item In Filtro.CodFPs
                    sb.AppendFormat(" {0}, ", item.ToString)
                Next
                sb.Remove(sb.Length - 2, 2)
                sb.Append(" ) ")
            End If

            ' LIKE means the caller controls matching. "Ana%" finds names that start with Ana, and
            ' a value without wildcards matches the whole name only.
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

            If Filtro.Telefone <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TELEFONE LIKE @Telefone ")
                oCmd.Parameters.AddWithValue("@Telefone", Filtro.Telefone)
            End If

            If Filtro.UfEmissor <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.UF_EMISSOR LIKE @UfEmissor ")
                oCmd.Parameters.AddWithValue("@UfEmissor", Filtro.UfEmissor)
            End If

            If Filtro.Email <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.EMAIL LIKE @Email ")
                oCmd.Parameters.AddWithValue("@Email", Filtro.Email)
            End If

            If Filtro.GerarEscalas.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.GERAR_ESCALAS = @GerarEscalas ")
                oCmd.Parameters.AddWithValue("@GerarEscalas", Filtro.GerarEscalas.Value)
            End If

            ' City is reached through the person's neighbourhood, BAIRROS to CIDADES, in a
            ' subquery correlated on COD_PESSOA. A person with no COD_BAIRRO therefore never
            ' matches a city.
            If Filtro.CodCidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PESSOA IN ( ")
                sb.Append("	SELECT P1.COD_PESSOA FROM PESSOAS P1 INNER JOIN BAIRROS B ON B.COD_BAIRRO = P1.COD_BAIRRO INNER JOIN CIDADES C ON C.COD_CIDADE = B.COD_CIDADE ")
                sb.Append("	WHERE P1.COD_PESSOA = P.COD_PESSOA AND C.COD_CIDADE = @CodCidade) ")
                oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
            End If

            ' Only HasValue is tested, so True and False both add the same IS NOT NULL condition.
            ' No parameter is bound for it.
            If Filtro.PesoNotNull.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PESO IS NOT NULL ")
            End If
            If Filtro.Peso.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PESO = @PESO ")
                oCmd.Parameters.AddWithValue("@PESO", Filtro.Peso.Value)
            End If

            ' The stamp is compared after the same INT cast that SqlSelect uses, so a value taken
            ' from a loaded _Tstamp selects rows whose stamp is strictly greater.
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

            ' ListaCodFP is a comma-separated string. Blank pieces are skipped and each remaining
            ' piece is trimmed and bound as its own parameter. For "3, ,7" the result is P.COD_FP
            ' IN (@ListaCodFP0,@ListaCodFP1) with the values "3" and "7".
            If Not String.IsNullOrWhiteSpace(Filtro.ListaCodFP) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                Dim sbCodFP As New StringBuilder
                Dim nCodFP As Integer = 0
                For Each codFP As String In Filtro.ListaCodFP.Split(","c)
                    If codFP.Trim <> String.Empty Then
                        If sbCodFP.Length > 0 Then sbCodFP.Append(",")
                        sbCodFP.AppendFormat("@ListaCodFP{0}", nCodFP)
                        oCmd.Parameters.AddWithValue("@ListaCodFP" & nCodFP.ToString, codFP.Trim)
                        nCodFP += 1
                    End If
                Next
                sb.AppendFormat("	P.COD_FP IN ({0})", sbCodFP.ToString)
            End If

            ' True keeps people who have a USUARIOS row. False writes NOT before the subquery and
            ' keeps people who have none.
            If Filtro.UsuarioVinculado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                If Not Filtro.UsuarioVinculado Then
                    sb.Append(" NOT ")
                End If
                sb.AppendFormat("	P.COD_PESSOA IN (SELECT U.COD_PESSOA FROM USUARIOS U WHERE U.COD_PESSOA = P.COD_PESSOA) ")
            End If

            ' One flag adds two conditions: the person has no PESSOAS_SERVICOS row, and the person
            ' has at least one active user in USUARIOS.
            If Filtro.SemServicoVinculado Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" P.COD_PESSOA NOT IN (SELECT PS.COD_PESSOA FROM PESSOAS_SERVICOS PS WHERE PS.COD_PESSOA = P.COD_PESSOA) ")
                sb.AppendFormat(" AND P.COD_PESSOA IN (SELECT U.COD_PESSOA FROM USUARIOS U WHERE U.COD_PESSOA = P.COD_PESSOA AND U.ATIVO = 1) ")
            End If
            ' Same pattern as SemServicoVinculado, but for PESSOAS_REGIOES: no region linked, and
            ' an active user present.
            If Filtro.SemRegiaoVinculada Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" P.COD_PESSOA NOT IN (SELECT PR.COD_PESSOA FROM PESSOAS_REGIOES PR WHERE PR.COD_PESSOA = P.COD_PESSOA ) ")
                sb.AppendFormat(" AND P.COD_PESSOA IN (SELECT U.COD_PESSOA FROM USUARIOS U WHERE U.COD_PESSOA = P.COD_PESSOA AND U.ATIVO = 1) ")
            End If

            ' Keeps people who have at least one PESSOAS_REGIOES row but whose count of joined
            ' region rows is below the number of regions that have at least one REGIOES_LOCAIS
            ' row. For example, with 5 such regions, a person linked to 3 is kept and one linked
            ' to all 5 is not. The inner alias p is a separate PESSOAS reference and is not
            ' correlated to the outer P.
            If Filtro.SemTodasRegioesCadastradasAtivas Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' AppendFormat with no arguments appends the text unchanged, as Append would, as
                ' long as the text contains no braces.
                sb.AppendFormat(" P.COD_PESSOA IN (SELECT p.COD_PESSOA ")
                sb.AppendFormat("                  FROM REGIOES r ")
                sb.AppendFormat("                  INNER JOIN REGIOES rl on rl.COD_REGIAO = r.COD_REGIAO ")
                sb.AppendFormat("                  INNER JOIN PESSOAS_REGIOES pr on pr.COD_REGIAO = r.COD_REGIAO ")
                sb.AppendFormat("                  INNER JOIN PESSOAS p on p.COD_PESSOA = pr.COD_PESSOA ")
                sb.AppendFormat("                  GROUP BY p.COD_PESSOA ")
                sb.AppendFormat("                  HAVING COUNT(*) < ")
                sb.AppendFormat("                                    ( ")
                sb.AppendFormat("                                         SELECT COUNT(*) ")
                sb.AppendFormat("                                         FROM ")
                sb.AppendFormat("                                             ( ")
                sb.AppendFormat("                                               SELECT r.COD_REGIAO ")
                sb.AppendFormat("                                               FROM REGIOES r ")
                sb.AppendFormat("                                               INNER JOIN REGIOES_LOCAIS rl on r.COD_REGIAO = rl.COD_REGIAO ")
                sb.AppendFormat("                                               GROUP BY r.COD_REGIAO ")
                sb.AppendFormat("                                             ) x ")
                sb.AppendFormat("                                    ) ")
                sb.AppendFormat("                 ) ")
            End If

            ' Same literal IN-list building as CodFPs: every code is written as " n, " and the
            ' final ", " is removed before the list is closed.
            If Filtro.ListaCodPessoa IsNot Nothing AndAlso Filtro.ListaCodPessoa.Count > 0 Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(" P.COD_PESSOA IN ( ")
                For Each item In Filtro.ListaCodPessoa
                    sb.AppendFormat(" {0}, ", item.ToString)
                Next
                sb.Remove(sb.Length - 2, 2)
                sb.Append(" ) ")
            End If

        End If
    End Sub

    ''' <summary>
    ''' CarregaDR reads these columns by name, so every column it reads must stay here. TSTAMP is
    ''' cast to INT to fit the Integer? field, and Salva casts the column alike when comparing. MontaFiltros
    ''' requires the alias P.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        ' The statement ends at the FROM with no condition. Carrega, CarregaAK1 and CarregaAK2
        ' append their own WHERE, while CarregaArray lets MontaFiltros choose between WHERE and
        ' AND.
        Dim sb As New StringBuilder
        sb.Append("SELECT	CELULAR ")
        sb.Append("	,COD_BAIRRO ")
        sb.Append("	,COD_CENTRAL ")
        sb.Append("	,COD_PESSOA ")
        sb.Append("	,ENDERECO ")
        sb.Append("	,COD_FP ")
        sb.Append("	,NOME ")
        sb.Append("	,NUM_REGISTRO ")
        sb.Append("	,NUMERAL ")
        sb.Append("	,ORGAO_EMISSOR ")
        sb.Append("	,TELEFONE ")
        sb.Append("	,EMAIL ")
        sb.Append("	,GERAR_ESCALAS ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("	,UF_EMISSOR ")
        sb.Append("	,PESO ")
        sb.Append(" ,ATIVO ")
        sb.Append("FROM	PESSOAS P ")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Copies one reader row straight into BOPessoa's backing fields. NULL text columns become
    ''' String.Empty, and NULL numeric and bit columns become Nothing. ParametrosSqlCommand writes
    ''' String.Empty back as NULL, so a load followed by Salva keeps NULLs but also stores an empty
    ''' string as NULL. Any column read here must be selected by SqlSelect, or Item throws.
    ''' </summary>
    Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOPessoa)

        If oDR.Item("CELULAR") IsNot DBNull.Value Then
            obj._Celular = CType(oDR.Item("CELULAR"), String)
        Else
            obj._Celular = String.Empty
        End If

        If oDR.Item("COD_BAIRRO") IsNot DBNull.Value Then
            ' The boxed database integer converts directly to Integer?. A NULL never reaches this
            ' CType because of the DBNull test.
            obj._CodBairro = CType(oDR.Item("COD_BAIRRO"), Integer?)
        Else
            obj._CodBairro = Nothing
        End If

        If oDR.Item("COD_CENTRAL") IsNot DBNull.Value Then
            obj._CodCentral = CType(oDR.Item("COD_CENTRAL"), Integer?)
        Else
            obj._CodCentral = Nothing
        End If

        If oDR.Item("COD_PESSOA") IsNot DBNull.Value Then
            obj._CodPessoa = CType(oDR.Item("COD_PESSOA"), Integer?)
        Else
            obj._CodPessoa = Nothing
        End If

        If oDR.Item("ENDERECO") IsNot DBNull.Value Then
            obj._Endereco = CType(oDR.Item("ENDERECO"), String)
        Else
            obj._Endereco = String.Empty
        End If

        If oDR.Item("COD_FP") IsNot DBNull.Value Then
            obj._CodFP = CType(oDR.Item("COD_FP"), Integer?)
        Else
            obj._CodFP = Nothing
        End If

        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR.Item("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If

        If oDR.Item("NUM_REGISTRO") IsNot DBNull.Value Then
            obj._NumRegistro = CType(oDR.Item("NUM_REGISTRO"), String)
        Else
            obj._NumRegistro = String.Empty
        End If

        If oDR.Item("NUMERAL") IsNot DBNull.Value Then
            obj._Numeral = CType(oDR.Item("NUMERAL"), String)
        Else
            obj._Numeral = String.Empty
        End If

        If oDR.Item("ORGAO_EMISSOR") IsNot DBNull.Value Then
            obj._OrgaoEmissor = CType(oDR.Item("ORGAO_EMISSOR"), String)
        Else
            obj._OrgaoEmissor = String.Empty
        End If

        If oDR.Item("TELEFONE") IsNot DBNull.Value Then
            obj._Telefone = CType(oDR.Item("TELEFONE"), String)
        Else
            obj._Telefone = String.Empty
        End If

        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

        If oDR.Item("UF_EMISSOR") IsNot DBNull.Value Then
            obj._UfEmissor = CType(oDR.Item("UF_EMISSOR"), String)
        Else
            obj._UfEmissor = String.Empty
        End If

        If oDR.Item("EMAIL") IsNot DBNull.Value Then
            obj._Email = CType(oDR.Item("EMAIL"), String)
        Else
            obj._Email = String.Empty
        End If

        If oDR.Item("GERAR_ESCALAS") IsNot DBNull.Value Then
            obj._GerarEscalas = CType(oDR.Item("GERAR_ESCALAS"), Boolean?)
        Else
            obj._GerarEscalas = Nothing
        End If

        If oDR.Item("PESO") IsNot DBNull.Value Then
            ' PESO is assigned without a CType, relying on VB's implicit conversion from the boxed
            ' value to the field's type.
            obj._Peso = oDR.Item("PESO")
        Else
            obj._Peso = Nothing
        End If

        If oDR.Item("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = CType(oDR.Item("ATIVO"), Boolean?)
        Else
            obj._Ativo = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Replaces all of a person's shift preferences. It deletes every
    ''' TURNOS_PREFERENCIA_PROFISSIONAIS row for obj.CodPessoa and then inserts one row per array
    ''' element, all in one transaction. An empty array leaves the person with no preferences. obj
    ''' must already have its key, which Salva assigns before calling this.
    ''' </summary>
    Public Shared Sub SalvarPreferencias(ByRef obj As BOPessoa, PreferenciaProfissional() As BOTurnoPreferenciaProfissional, Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim SqlAux As StringBuilder
        Dim ex1 As ApplicationException = Nothing
        Dim sPK As String
        Dim bInTrans As Boolean
        Dim lIndex As Integer

        If Trans Is Nothing Then
            bInTrans = False
            Try
                Conn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOASSingular")), ex)
            End Try
        Else
            bInTrans = True
            Conn = Trans.Connection
        End If
        Try
            ' With no caller transaction, one is opened here so the delete and every insert commit
            ' or roll back together.
            If Not bInTrans Then Trans = Conn.BeginTransaction()

            Using cmd As New SqlCommand
                With cmd
                    .Connection = Conn
                    .Transaction = Trans

                    SqlAux = New StringBuilder
                    SqlAux.Append("DELETE FROM TURNOS_PREFERENCIA_PROFISSIONAIS WHERE COD_PESSOA = @COD_PESSOA ")

                    ' The delete goes through the CodPessoa property, while the inserts below read
                    ' the _CodPessoa field.
                    .Parameters.AddWithValue("@COD_PESSOA", obj.CodPessoa)

                    .CommandText = SqlAux.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            ' A Nothing array makes UBound throw inside the Try. That error is wrapped as a write
            ' error, and the delete above is rolled back with the method's own transaction.
            For lIndex = LBound(PreferenciaProfissional) To UBound(PreferenciaProfissional)
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = Conn
                        .Transaction = Trans

                        SqlAux = New StringBuilder
                        SqlAux.Append("INSERT INTO TURNOS_PREFERENCIA_PROFISSIONAIS( ")
                        SqlAux.Append("	COD_PESSOA, ")
                        SqlAux.Append("	COD_TURNO, ")
                        SqlAux.Append("	PESO, ")
                        SqlAux.Append("	DIA_SEMANA, ")
                        SqlAux.Append("	COM_DESCANSO, ")
                        SqlAux.Append("	TIPO_LOTACAO, ")
                        SqlAux.Append("	LOTACAO_COD_CENTRAL, ")
                        SqlAux.Append("	LOTACAO_COD_EQUIPE, ")
                        SqlAux.Append("	LOTACAO_COD_BASE, ")
                        SqlAux.Append("	LOTACAO_COD_HOSP, ")
                        SqlAux.Append("	LOTACAO_COD_TURNOS_HORARIOS ")
                        SqlAux.Append(") VALUES ( ")
                        SqlAux.Append("	 @COD_PESSOA ")
                        SqlAux.Append("	,@COD_TURNO ")
                        SqlAux.Append("	,@PESO ")
                        SqlAux.Append("	,@DIA_SEMANA ")
                        SqlAux.Append("	,@COM_DESCANSO ")
                        SqlAux.Append("	,@TIPO_LOTACAO ")
                        SqlAux.Append("	,@LOTACAO_COD_CENTRAL ")
                        SqlAux.Append("	,@LOTACAO_COD_EQUIPE ")
                        SqlAux.Append("	,@LOTACAO_COD_BASE ")
                        SqlAux.Append("	,@LOTACAO_COD_HOSP ")
                        SqlAux.Append("	,@LOTACAO_COD_TURNOS_HORARIOS) ")

                        ' Each insert gets a fresh command, so parameter names do not collide
                        ' between iterations.
                        .Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa)

                        ' A parameter whose Value is Nothing counts as not supplied in SqlClient
                        ' and makes the insert fail. Every absent value is therefore bound as a
                        ' typed DBNull instead.
                        If PreferenciaProfissional(lIndex).CodTurno IsNot Nothing Then
                            .Parameters.AddWithValue("@COD_TURNO", PreferenciaProfissional(lIndex).CodTurno)
                        Else
                            .Parameters.Add("@COD_TURNO", SqlDbType.Int)
                            .Parameters("@COD_TURNO").Value = DBNull.Value
                        End If

                        If PreferenciaProfissional(lIndex).Peso IsNot Nothing Then
                            .Parameters.AddWithValue("@PESO", PreferenciaProfissional(lIndex).Peso)
                        Else
                            .Parameters.Add("@PESO", SqlDbType.VarChar)
                            .Parameters("@PESO").Value = DBNull.Value
                        End If

                        If PreferenciaProfissional(lIndex).DiaSemana IsNot Nothing Then
                            .Parameters.AddWithValue("@DIA_SEMANA", PreferenciaProfissional(lIndex).DiaSemana)
                        Else
                            .Parameters.Add("@DIA_SEMANA", SqlDbType.VarChar)
                            .Parameters("@DIA_SEMANA").Value = DBNull.Value
                        End If

                        If PreferenciaProfissional(lIndex).ComDescanso IsNot Nothing Then
                            .Parameters.AddWithValue("@COM_DESCANSO", PreferenciaProfissional(lIndex).ComDescanso)
                        Else
                            .Parameters.Add("@COM_DESCANSO", SqlDbType.VarChar)
                            .Parameters("@COM_DESCANSO").Value = DBNull.Value
                        End If

                        If PreferenciaProfissional(lIndex).TipoLotacao IsNot Nothing Then
                            .Parameters.AddWithValue("@TIPO_LOTACAO", PreferenciaProfissional(lIndex).TipoLotacao)
                        Else
                            .Parameters.Add("@TIPO_LOTACAO", SqlDbType.VarChar)
                            .Parameters("@TIPO_LOTACAO").Value = DBNull.Value
                        End If

                        If PreferenciaProfissional(lIndex).LotacaoCodCentral IsNot Nothing Then
                            .Parameters.AddWithValue("@LOTACAO_COD_CENTRAL", PreferenciaProfissional(lIndex).LotacaoCodCentral)
                        Else
                            .Parameters.Add("@LOTACAO_COD_CENTRAL", SqlDbType.VarChar)
                            .Parameters("@LOTACAO_COD_CENTRAL").Value = DBNull.Value
                        End If

                        If PreferenciaProfissional(lIndex).LotacaoCodEquipe IsNot Nothing Then
                            .Parameters.AddWithValue("@LOTACAO_COD_EQUIPE", PreferenciaProfissional(lIndex).LotacaoCodEquipe)
                        Else
                            .Parameters.Add("@LOTACAO_COD_EQUIPE", SqlDbType.VarChar)
                            .Parameters("@LOTACAO_COD_EQUIPE").Value = DBNull.Value
                        End If

                        If PreferenciaProfissional(lIndex).LotacaoCodBase IsNot Nothing Then
                            .Parameters.AddWithValue("@LOTACAO_COD_BASE", PreferenciaProfissional(lIndex).LotacaoCodBase)
                        Else
                            .Parameters.Add("@LOTACAO_COD_BASE", SqlDbType.VarChar)
                            .Parameters("@LOTACAO_COD_BASE").Value = DBNull.Value
                        End If

                        If PreferenciaProfissional(lIndex).LotacaoCodHosp IsNot Nothing Then
                            .Parameters.AddWithValue("@LOTACAO_COD_HOSP", PreferenciaProfissional(lIndex).LotacaoCodHosp)
                        Else
                            .Parameters.Add("@LOTACAO_COD_HOSP", SqlDbType.VarChar)
                            .Parameters("@LOTACAO_COD_HOSP").Value = DBNull.Value
                        End If

                        If PreferenciaProfissional(lIndex).LotacaoCodTurnosHorarios IsNot Nothing Then
                            .Parameters.AddWithValue("@LOTACAO_COD_TURNOS_HORARIOS", PreferenciaProfissional(lIndex).LotacaoCodTurnosHorarios)
                        Else
                            .Parameters.Add("@LOTACAO_COD_TURNOS_HORARIOS", SqlDbType.VarChar)
                            .Parameters("@LOTACAO_COD_TURNOS_HORARIOS").Value = DBNull.Value
                        End If

                        .CommandText = SqlAux.ToString
                        ' An insert that affects no row is reported as WDadoAlteradoF. Exit Try
                        ' skips the remaining inserts and the commit. The Finally still releases
                        ' an own connection, and the throw after the Try raises the error. Inside
                        ' a caller's transaction nothing is rolled back here.
                        If .ExecuteNonQuery = 0 Then
                            ex1 = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabPESSOASSingular")))
                            If Not bInTrans Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
                            Exit Try
                        End If
                    End With
                End Using
            Next
            If Not bInTrans Then Trans.Commit() : Trans.Dispose() : Trans = Nothing
        Catch sqlex As SqlClient.SqlException
            ' Both duplicate-key error numbers map to the same message, which names the function
            ' and name columns as the pair that cannot repeat.
            If sqlex.Number = SQL_CHAVE_DUPLICADA Or sqlex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex1 = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabPESSOASSingular"),
                                             $"{ML.Valor("WNaoPodeHaverRepeticaoEntre")} {ML.Valor("frmPessoasColFUNCAO")},{ML.Valor("frmPessoasColNOME")}."), sqlex)
            Else
                ex1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabPESSOASSingular")), sqlex)
            End If
            ' SqlTransaction.Connection becomes Nothing once a transaction has been committed or
            ' rolled back. This check avoids a second rollback after the Exit Try path or a commit
            ' has already finished it.
            If Not bInTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            ' Throwing here still runs the Finally, so an own connection is released before the
            ' error leaves the method.
            Throw ex1
        Catch exc As Exception
            ex1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabPESSOASSingular")), exc)
            If Not bInTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            Throw ex1
        Finally
            If Not bInTrans Then ReleaseDBConnection(Conn)
        End Try
        ' Reached only after Exit Try, because both Catch blocks throw on their own.
        If ex1 IsNot Nothing Then Throw ex1
    End Sub

    ''' <summary>
    ''' Inserts or updates the person in PESSOAS and mirrors the same values into the UserDW copy,
    ''' all in one transaction. On update, a stamp mismatch raises WDadoAlteradoF. When Ativo is
    ''' False on an update, the person's user is deactivated. After the write, the stored TSTAMP is
    ''' read back into obj. Preferences are replaced when an array is given. If an insert fails,
    ''' obj's key and stamp are cleared again.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOPessoa, PreferenciaProfissional() As BOTurnoPreferenciaProfissional, Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim SqlAux As StringBuilder
        Dim ex1 As ApplicationException = Nothing
        Dim sPK As String
        Dim bInTrans As Boolean
        Dim bInsProfissional As Boolean
        If Trans Is Nothing Then
            bInTrans = False
            Try
                Conn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOASSingular")), ex)
            End Try
        Else
            bInTrans = True
            Conn = Trans.Connection
        End If
        Try
            If Not bInTrans Then Trans = Conn.BeginTransaction()
            Using cmd As New SqlCommand
                With cmd
                    .Connection = Conn
                    .Transaction = Trans
                    ' With XACT_ABORT ON, SQL Server rolls back the whole transaction on a runtime
                    ' error. SQL Server requires this for data changes inside a transaction that
                    ' reach a linked server, as the mirror writes below do.
                    If DBControl.UtilizarLinkServer Then
                        ' SQLS2005 LINK SERVER
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If
                    SqlAux = New StringBuilder
                    ' A person with no key is new. The flag set here decides the
                    ' insert-versus-update branches below and the cleanup in the Finally.
                    If Not obj._CodPessoa.HasValue Then
                        bInsProfissional = True
                        SqlAux.Append("INSERT INTO PESSOAS( ")
                        SqlAux.Append("	 CELULAR ")
                        SqlAux.Append("	,COD_BAIRRO ")
                        SqlAux.Append("	,COD_CENTRAL ")
                        SqlAux.Append("	,COD_FP ")
                        SqlAux.Append("	,ENDERECO ")
                        SqlAux.Append("	,NOME ")
                        SqlAux.Append("	,NUM_REGISTRO ")
                        SqlAux.Append("	,NUMERAL ")
                        SqlAux.Append("	,ORGAO_EMISSOR ")
                        SqlAux.Append("	,TELEFONE ")
                        SqlAux.Append("	,EMAIL")
                        SqlAux.Append("	,PESO ")
                        SqlAux.Append("	,GERAR_ESCALAS ")
                        SqlAux.Append("	,UF_EMISSOR ")
                        SqlAux.Append("	,ATIVO ")
                        SqlAux.Append(") VALUES ( ")
                        SqlAux.Append("	 @CELULAR ")
                        SqlAux.Append("	,@COD_BAIRRO ")
                        SqlAux.Append("	,@COD_CENTRAL ")
                        SqlAux.Append("	,@COD_FP ")
                        SqlAux.Append("	,@ENDERECO ")
                        SqlAux.Append("	,@NOME ")
                        SqlAux.Append("	,@NUM_REGISTRO ")
                        SqlAux.Append("	,@NUMERAL ")
                        SqlAux.Append("	,@ORGAO_EMISSOR ")
                        SqlAux.Append("	,@TELEFONE ")
                        SqlAux.Append("	,@EMAIL ")
                        SqlAux.Append("	,@PESO ")
                        SqlAux.Append("	,@GERAR_ESCALAS ")
                        SqlAux.Append("	,@UF_EMISSOR ")
                        SqlAux.Append("	,@ATIVO ")
                        SqlAux.Append(") ")
                    Else
                        SqlAux.Append("UPDATE PESSOAS SET ")
                        SqlAux.Append("	CELULAR = @CELULAR ")
                        SqlAux.Append("	,COD_BAIRRO = @COD_BAIRRO ")
                        SqlAux.Append("	,COD_CENTRAL = @COD_CENTRAL ")
                        SqlAux.Append("	,COD_FP = @COD_FP ")
                        SqlAux.Append("	,ENDERECO = @ENDERECO ")
                        SqlAux.Append("	,NOME = @NOME ")
                        SqlAux.Append("	,NUM_REGISTRO = @NUM_REGISTRO ")
                        SqlAux.Append("	,NUMERAL = @NUMERAL ")
                        SqlAux.Append("	,ORGAO_EMISSOR = @ORGAO_EMISSOR ")
                        SqlAux.Append("	,TELEFONE = @TELEFONE ")
                        SqlAux.Append("	,EMAIL = @EMAIL ")
                        SqlAux.Append("	,GERAR_ESCALAS = @GERAR_ESCALAS ")
                        SqlAux.Append("	,PESO = @PESO ")
                        SqlAux.Append("	,UF_EMISSOR = @UF_EMISSOR ")
                        SqlAux.Append("	,ATIVO = @ATIVO ")
                        SqlAux.Append("WHERE	COD_PESSOA = @COD_PESSOA ")
                        ' Optimistic concurrency. The row is updated only while its stamp still
                        ' equals the one read into _Tstamp. That stamp is held as the INT that
                        ' SqlSelect produces, and the column is cast the same way here. If another
                        ' save changed the row, or the row was removed, nothing matches and the
                        ' zero-count check below reports WDadoAlteradoF.
                        SqlAux.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' The helper adds @COD_PESSOA only when the key has a value. The update gets
                    ' it for its WHERE, and the insert SQL does not reference it.
                    ParametrosSqlCommand(cmd, obj)

                    .CommandText = SqlAux.ToString
                    ' Exit Try skips the mirror write, the stamp read and the preferences. Only an
                    ' own transaction is rolled back here, and the error is thrown after the
                    ' Finally.
                    If .ExecuteNonQuery = 0 Then
                        ex1 = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabPESSOASSingular")))
                        If Not bInTrans Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
                        Exit Try
                    End If

                    ' SQLS2005 LINK SERVER
                    Dim xDest As String
                    ' Not on a Boolean? keeps Nothing as Nothing. Ativo = False gives inativo =
                    ' True, so on an update the person's user, found through CarregaAK2 by
                    ' COD_PESSOA, is set inactive and saved in Trans. Ativo = Nothing enters the
                    ' outer If but fails HasValue. Ativo = True skips both. A new person never
                    ' reaches the user step.
                    Dim inativo As Boolean? = Not obj._Ativo
                    If Not inativo.HasValue OrElse inativo Then
                        If Not bInsProfissional AndAlso inativo.HasValue Then
                            Dim newUser As New BOUsuario
                            If newUser.CarregaAK2(obj._CodPessoa.Value, Nothing) Then
                                newUser.Ativo = False
                                newUser.Salva(Trans)
                            End If
                        End If
                    End If

                    ' Only the prefix of the mirror table changes. Through the linked server it is
                    ' qualified with SAPH_Historico, and otherwise it is addressed directly under
                    ' UserDW.
                    If DBControl.UtilizarLinkServer Then
                        xDest = $"SAPH_Historico.{UserDW}.dbo.PESSOAS"
                    Else
                        xDest = $"{UserDW}.dbo.PESSOAS"
                    End If
                    SqlAux = New StringBuilder
                    If bInsProfissional Then
                        ' Parameters are cleared so that SELECT @@IDENTITY runs bare. It returns
                        ' the last identity value generated on this connection, which becomes the
                        ' new person's key.
                        .Parameters.Clear()
                        .CommandText = "SELECT @@IDENTITY"
                        obj._CodPessoa = CType(.ExecuteScalar(), Integer)

                        ' The mirror insert writes COD_PESSOA explicitly, so the copy carries the
                        ' same key that PESSOAS just generated.
                        SqlAux.Append($"INSERT INTO {xDest}(CELULAR, COD_BAIRRO, COD_CENTRAL, COD_PESSOA, ENDERECO, NOME, NUM_REGISTRO, NUMERAL, ORGAO_EMISSOR, TELEFONE, UF_EMISSOR, COD_FP, EMAIL, GERAR_ESCALAS, PESO, ATIVO ")
                        SqlAux.Append(") VALUES ( ")
                        SqlAux.Append("	 @CELULAR ")
                        SqlAux.Append("	,@COD_BAIRRO ")
                        SqlAux.Append("	,@COD_CENTRAL ")
                        SqlAux.Append("	,@COD_PESSOA ")
                        SqlAux.Append("	,@ENDERECO ")
                        SqlAux.Append("	,@NOME ")
                        SqlAux.Append("	,@NUM_REGISTRO ")
                        SqlAux.Append("	,@NUMERAL ")
                        SqlAux.Append("	,@ORGAO_EMISSOR ")
                        SqlAux.Append("	,@TELEFONE ")
                        SqlAux.Append("	,@UF_EMISSOR ")
                        SqlAux.Append("	,@COD_FP ")
                        SqlAux.Append("	,@EMAIL ")
                        SqlAux.Append("	,@GERAR_ESCALAS ")
                        SqlAux.Append("	,@PESO ")
                        SqlAux.Append("	,@ATIVO ")
                        SqlAux.Append(") ")
                    Else
                        ' The update's parameters, @TSTAMP among them, are cleared so that
                        ' ParametrosSqlCommand below builds one fresh set for the mirror
                        ' statement.
                        .Parameters.Clear()
                        SqlAux.Append($"UPDATE {xDest} SET ")
                        SqlAux.Append("	CELULAR = @CELULAR ")
                        SqlAux.Append("	,COD_BAIRRO = @COD_BAIRRO ")
                        SqlAux.Append("	,COD_CENTRAL = @COD_CENTRAL ")
                        SqlAux.Append("	,COD_FP = @COD_FP ")
                        SqlAux.Append("	,ENDERECO = @ENDERECO ")
                        SqlAux.Append("	,NOME = @NOME ")
                        SqlAux.Append("	,NUM_REGISTRO = @NUM_REGISTRO ")
                        SqlAux.Append("	,NUMERAL = @NUMERAL ")
                        SqlAux.Append("	,ORGAO_EMISSOR = @ORGAO_EMISSOR ")
                        SqlAux.Append("	,TELEFONE = @TELEFONE ")
                        SqlAux.Append("	,EMAIL = @EMAIL ")
                        SqlAux.Append("	,GERAR_ESCALAS = @GERAR_ESCALAS ")
                        SqlAux.Append("	,PESO = @PESO ")
                        SqlAux.Append("	,UF_EMISSOR = @UF_EMISSOR ")
                        SqlAux.Append("	,ATIVO = @ATIVO ")
                        SqlAux.Append("WHERE	COD_PESSOA = @COD_PESSOA ")
                    End If

                    ' Now _CodPessoa always has a value, so this second call also binds
                    ' @COD_PESSOA, which both mirror branches need.
                    ParametrosSqlCommand(cmd, obj)

                    .CommandText = SqlAux.ToString
                    ' A mirror update that matches no row, because the copy lacks the person,
                    ' stops the save and undoes an own transaction before anything is committed.
                    If .ExecuteNonQuery = 0 Then
                        ex1 = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabBASESSingular")))
                        If Not bInTrans Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
                        Exit Try
                    End If

                    ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                    ' current value.
                    .Parameters.Clear()
                    .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PESSOAS WHERE COD_PESSOA = @COD_PESSOA"
                    .Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa.Value)
                    ' The stamp is stored as INT, the form the concurrency check in the update
                    ' compares against.
                    obj._Tstamp = CInt(.ExecuteScalar())

                End With
            End Using

            ' Preferences go through the same Trans and commit or roll back with the person.
            ' Nothing leaves existing preferences untouched, while an empty array clears them.
            If PreferenciaProfissional IsNot Nothing Then
                SalvarPreferencias(obj, PreferenciaProfissional, Trans)
            End If
            If Not bInTrans Then Trans.Commit() : Trans.Dispose() : Trans = Nothing
        Catch sqlex As SqlClient.SqlException
            If sqlex.Number = SQL_CHAVE_DUPLICADA Or sqlex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex1 = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabPESSOASSingular"),
                                             $"{ML.Valor("WNaoPodeHaverRepeticaoEntre")} {ML.Valor("frmPessoasColFUNCAO")},{ML.Valor("frmPessoasColNOME")}."), sqlex)
            Else
                ex1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabPESSOASSingular")), sqlex)
            End If
            If Not bInTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            Throw ex1
        Catch exc As Exception
            ex1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabPESSOASSingular")), exc)
            If Not bInTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            Throw ex1
        Finally
            ' After a failed insert the object is put back to its unsaved state, so a retry takes
            ' the insert path again instead of updating a key that was rolled back. Updates keep
            ' their key.
            If bInsProfissional AndAlso ex1 IsNot Nothing Then obj._CodPessoa = Nothing : obj._Tstamp = Nothing
            If Not bInTrans Then ReleaseDBConnection(Conn)
        End Try
        If ex1 IsNot Nothing Then Throw ex1
    End Sub


    ''' <summary>
    ''' Deletes the person from PESSOAS and then from the UserDW copy in one transaction, keyed by
    ''' _CodPessoa, which must have a value. Errors are not thrown inside the Catch blocks. They are
    ''' kept in ex1 and thrown after an own connection is released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOPessoa, Optional Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim SqlAux As StringBuilder
        Dim ex1 As ApplicationException = Nothing
        Dim sPK As String
        Dim bInTrans As Boolean

        If Trans Is Nothing Then
            bInTrans = False
            Try
                Conn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOASSingular")), ex)
            End Try
        Else
            bInTrans = True
            Conn = Trans.Connection
        End If
        Try
            If Not bInTrans Then Trans = Conn.BeginTransaction()
            Using cmd As New SqlCommand
                With cmd
                    .Connection = Conn
                    .Transaction = Trans
                    ' SQLS2005 LINK SERVER
                    If DBControl.UtilizarLinkServer Then
                        .CommandText = "SET XACT_ABORT ON"
                        .ExecuteNonQuery()
                    End If

                    SqlAux = New StringBuilder
                    SqlAux.Append("DELETE FROM PESSOAS ")
                    SqlAux.Append("WHERE	COD_PESSOA = @COD_PESSOA ")

                    .Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa.Value)

                    .CommandText = SqlAux.ToString
                    ' The affected-row count is not checked, so removing a key that no longer
                    ' exists raises no error.
                    .ExecuteNonQuery()

                    ' Apaga de PESSOAS DW
                    SqlAux = New StringBuilder
                    If DBControl.UtilizarLinkServer Then
                        ' The key is written into the statement text as an integer, and the mirror
                        ' delete reuses the same command and transaction as the first delete.
                        SqlAux.Append($"DELETE FROM {"SAPH_Historico." + UserDW + ".dbo.PESSOAS"} WHERE COD_PESSOA = {obj._CodPessoa.Value} ")
                    Else
                        SqlAux.Append($"DELETE FROM {UserDW + ".dbo.PESSOAS"} WHERE COD_PESSOA = {obj._CodPessoa.Value} ")
                    End If
                    .CommandText = SqlAux.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bInTrans Then Trans.Commit() : Trans.Dispose() : Trans = Nothing
        Catch sqlex As SqlClient.SqlException
            ' SQL_POSSUI_DEPENDENCIAS gets its own message, so a person still referenced elsewhere
            ' is reported apart from other removal errors.
            If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex1 = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabPESSOASSingular")), sqlex)
            Else
                ex1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPESSOASSingular")), sqlex)
            End If
            If Not bInTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
        Catch exc As Exception
            ex1 = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPESSOASSingular")), exc)
            If Not bInTrans AndAlso Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
        End Try
        If Not bInTrans Then ReleaseDBConnection(Conn)
        If ex1 IsNot Nothing Then Throw ex1
    End Sub

    ''' <summary>
    ''' Binds one parameter per PESSOAS column from obj's fields. Absent values are bound as typed
    ''' DBNull, because a parameter left at Nothing is treated as not supplied. The PESSOAS
    ''' statements and the mirror statements use the same parameter names, so one call serves all
    ''' four. Each call adds parameters, so the command must be cleared between uses.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, obj As BOPessoa)
        With oCmd

            ' Bound only for existing rows. Insert statements never mention @COD_PESSOA until the
            ' new key is known.
            If obj._CodPessoa.HasValue Then
                .Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa.Value)
            End If

            ' Both String.Empty and Nothing compare equal to String.Empty in VB, so either one is
            ' stored as NULL.
            If obj._Celular <> String.Empty Then
                .Parameters.AddWithValue("@CELULAR", obj._Celular)
            Else
                .Parameters.Add("@CELULAR", SqlDbType.VarChar)
                .Parameters("@CELULAR").Value = DBNull.Value
            End If
            If obj._CodBairro.HasValue Then
                .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
            Else
                .Parameters.Add("@COD_BAIRRO", SqlDbType.Int)
                .Parameters("@COD_BAIRRO").Value = DBNull.Value
            End If
            ' PESO is typed Int when NULL, matching the other numeric columns. Text columns use
            ' VarChar and flags use Bit.
            If obj._Peso.HasValue Then
                .Parameters.AddWithValue("@PESO", obj._Peso.Value)
            Else
                .Parameters.Add("@PESO", SqlDbType.Int)
                .Parameters("@PESO").Value = DBNull.Value
            End If
            If obj._CodCentral.HasValue Then
                .Parameters.AddWithValue("@COD_CENTRAL", obj._CodCentral.Value)
            Else
                .Parameters.Add("@COD_CENTRAL", SqlDbType.Int)
                .Parameters("@COD_CENTRAL").Value = DBNull.Value
            End If

            If obj._CodFP.HasValue Then
                .Parameters.AddWithValue("@COD_FP", obj._CodFP.Value)
            Else
                .Parameters.Add("@COD_FP", SqlDbType.Int)
                .Parameters("@COD_FP").Value = DBNull.Value
            End If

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

            If obj._NumRegistro <> String.Empty Then
                .Parameters.AddWithValue("@NUM_REGISTRO", obj._NumRegistro)
            Else
                .Parameters.Add("@NUM_REGISTRO", SqlDbType.VarChar)
                .Parameters("@NUM_REGISTRO").Value = DBNull.Value
            End If

            If obj._Numeral <> String.Empty Then
                .Parameters.AddWithValue("@NUMERAL", obj._Numeral)
            Else
                .Parameters.Add("@NUMERAL", SqlDbType.VarChar)
                .Parameters("@NUMERAL").Value = DBNull.Value
            End If

            If obj._OrgaoEmissor <> String.Empty Then
                .Parameters.AddWithValue("@ORGAO_EMISSOR", obj._OrgaoEmissor)
            Else
                .Parameters.Add("@ORGAO_EMISSOR", SqlDbType.VarChar)
                .Parameters("@ORGAO_EMISSOR").Value = DBNull.Value
            End If

            If obj._Telefone <> String.Empty Then
                .Parameters.AddWithValue("@TELEFONE", obj._Telefone)
            Else
                .Parameters.Add("@TELEFONE", SqlDbType.VarChar)
                .Parameters("@TELEFONE").Value = DBNull.Value
            End If

            If obj._Email <> String.Empty Then
                .Parameters.AddWithValue("@EMAIL", obj._Email)
            Else
                .Parameters.Add("@EMAIL", SqlDbType.VarChar)
                .Parameters("@EMAIL").Value = DBNull.Value
            End If

            If obj._GerarEscalas.HasValue Then
                .Parameters.AddWithValue("@GERAR_ESCALAS", obj._GerarEscalas.Value)
            Else
                .Parameters.Add("@GERAR_ESCALAS", SqlDbType.Bit)
                .Parameters("@GERAR_ESCALAS").Value = DBNull.Value
            End If

            If obj._UfEmissor <> String.Empty Then
                .Parameters.AddWithValue("@UF_EMISSOR", obj._UfEmissor)
            Else
                .Parameters.Add("@UF_EMISSOR", SqlDbType.VarChar)
                .Parameters("@UF_EMISSOR").Value = DBNull.Value
            End If

            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If
        End With
    End Sub


#End Region

End Class
