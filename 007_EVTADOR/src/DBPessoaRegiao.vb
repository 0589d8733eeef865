' Reads and writes rows of the PESSOAS_REGIOES table, which links a person code to a region code
' under its own key, COD_PESSOA_REGIAO. Single-row loads, array loads and list loads share
' SqlSelect, MontaFiltros and CarregaDR, and fill either a BOPessoaRegiao or the Items of a list
' control. SalvaListaCodPessoa and SalvaListaCodRegiao sync a whole list by calling the list
' loaders, CarregaAK1, Salva and Remove inside one transaction they own. Every public method takes
' an optional late-bound Trans, which Option Strict Off allows. When Trans is given, the method
' runs on Trans.Connection and leaves that connection and transaction to the caller.
Option Strict Off
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports TeldeRex

Public Class DBPessoaRegiao

    Friend BOPessoaRegiao As Object

#Region "Métodos Públicos Shared"

#Region "CarregaObjeto"

    ''' <summary>
    ''' Loads one row by COD_PESSOA_REGIAO into obj and returns True when a row was found. When no
    ''' row matches, obj is left as it was and the result is False.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOPessoaRegiao, ByVal CodPessoaRegiao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim odr As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' Without a transaction, a connection is opened on obj.CurrentDB and a failure there is
        ' thrown at once. With a transaction, its connection is reused so the read sees the
        ' transaction's own uncommitted changes.
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            sql = New StringBuilder
            sql.Append(SqlSelect())
            sql.Append("WHERE  COD_PESSOA_REGIAO = @COD_PESSOA_REGIAO ")
            Using oCmd As New SqlCommand(sql.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_PESSOA_REGIAO", CodPessoaRegiao)
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                ' Only the first row is read; COD_PESSOA_REGIAO is expected to match at most one.
                odr = oCmd.ExecuteReader()
                If odr.Read() Then
                    bRet = True
                    CarregaDR(odr, obj)
                End If
                odr.Close()
            End Using

        Catch ex As Exception
            ' A query or read error is kept in objException instead of thrown, so the connection
            ' below is still released before the error reaches the caller.
            Call FechaDataReader(odr)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
        End Try

        ' Only a connection opened here is released; a connection that came from Trans belongs to
        ' the caller.
        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If objException IsNot Nothing Then
            Throw objException
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Looks up by the person/region pair. A code of Nothing makes .Value throw, and that is
    ''' wrapped as a load error. The connection is opened on obj.CurrentDB.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOPessoaRegiao, ByVal CodPessoa As Integer?, ByVal CodRegiao As Integer?, Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim odr As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect())
                sql.Append("WHERE  COD_PESSOA = @COD_PESSOA ")
                oCmd.Parameters.AddWithValue("@COD_PESSOA", CodPessoa.Value)
                sql.Append("AND  COD_REGIAO = @COD_REGIAO ")
                oCmd.Parameters.AddWithValue("@COD_REGIAO", CodRegiao.Value)
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                odr = oCmd.ExecuteReader()
                If odr.Read() Then
                    bRet = True
                    CarregaDR(odr, obj)
                End If
                odr.Close()
                ' Clearing odr after a clean Close leaves FechaDataReader nothing to close if a
                ' later step in this block fails.
                odr = Nothing
            End Using
        Catch ex As Exception
            Call FechaDataReader(odr)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If objException IsNot Nothing Then
            Throw objException
        End If

        Return bRet
    End Function

#End Region

#Region "Carrega Array"

    ''' <summary>
    ''' Returns every row that passes Filtro as a BOPessoaRegiao array, at most nMaxReg rows when
    ''' nMaxReg is above zero. No matching rows gives a zero-length array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroPessoaRegiao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOPessoaRegiao()
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim odr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alItens As New ArrayList
        Dim obj As BOPessoaRegiao

        If Trans Is Nothing Then
            Try
                ' With no object to take CurrentDB from, this loader always opens on
                ' eDatabases.Producao.
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Pessoa Região: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect())
                ' Replace runs before MontaFiltros adds any text, so it touches only the SELECT
                ' keyword from SqlSelect. For example, nMaxReg = 10 turns it into "SELECT TOP 10"
                ' followed by a tab and COD_PESSOA.
                If nMaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' bWhere starts False here, so the first filter writes WHERE.
                MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                odr = oCmd.ExecuteReader()
                ' Each row gets a new object, so no array element shares state with another.
                While odr.Read()
                    obj = New BOPessoaRegiao
                    CarregaDR(odr, obj)
                    alItens.Add(obj)
                End While
                odr.Close()
                odr = Nothing
            End Using
        Catch ex As Exception
            Call FechaDataReader(odr)
            objException = New ApplicationException("Erro durante a carga do array de Pessoas regioes . ", ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If objException IsNot Nothing Then
            Throw objException
        End If

        ' ToArray with the element type gives a typed BOPessoaRegiao() array instead of an Object
        ' array.
        Return alItens.ToArray(GetType(BOPessoaRegiao))
    End Function

#End Region

#Region "CarregaLista"

    ''' <summary>
    ''' Fills oList with the rows that pass Filtro. Any key already present in oExceptionList is
    ''' left out, which suits a picker that must not offer entries already chosen. Each item shows
    ''' "person - region" as text and carries COD_PESSOA_REGIAO as its value.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroPessoaRegiao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim odr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                ' TOP has to sit between SELECT and the column list, so the SELECT is built by
                ' hand here instead of taken from SqlSelect.
                sql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' The text column is built in SQL by casting both codes to VARCHAR(11), which is
                ' wide enough for any Int value with its sign. Person 12 and region 3 give "12 -
                ' 3".
                sql.Append("COD_PESSOA_REGIAO, CAST(COD_PESSOA AS VARCHAR(11)) + ' - ' + CAST(COD_REGIAO AS VARCHAR(11)) ")
                ' The alias P lets the P.-qualified conditions from MontaFiltros resolve against
                ' this table.
                sql.Append("FROM" & vbTab & "PESSOAS_REGIOES AS P ")

                MontaFiltros(Filtro, sql, oCmd, bWhere)
                ' MontaFiltros is called first and may already have written WHERE, so bWhere
                ' decides whether the exclusion opens the clause or joins it with AND.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If

                    sql.Append(" COD_PESSOA_REGIAO NOT IN ( ")
                    Dim oItens As New StringBuilder
                    Dim nItem As Integer = 0
                    ' Each excluded value goes in as its own parameter, numbered from zero. Three
                    ' items give "NOT IN ( @Excecao0,@Excecao1,@Excecao2 )". An empty exception
                    ' list adds no clause at all, since an empty IN list is not valid SQL.
                    For Each itm As SyleNia.ListItem In oExceptionList.Items
                        If oItens.Length > 0 Then
                            oItens.Append(",")
                        End If
                        oItens.Append("@Excecao" & nItem.ToString)
                        oCmd.Parameters.AddWithValue("@Excecao" & nItem.ToString, itm.Value)
                        nItem += 1
                    Next
                    sql.Append(oItens.ToString)
                    sql.Append(" ) ")
                End If

                ' Column 2 is the built text, so the sort is by string, not by number. "10 - 3"
                ' comes before "9 - 1".
                sql.Append("ORDER BY 2 ")
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                odr = oCmd.ExecuteReader
                ' The list is cleared only after ExecuteReader succeeds, so a failing query leaves
                ' the old items in place. A failure during the read loop leaves the items loaded
                ' up to that point.
                oList.Items.Clear()
                While odr.Read
                    oList.Items.Add(New SyleNia.ListItem(CStr(odr(1)), CStr(odr(0))))
                End While
                odr.Close()
                odr = Nothing
            End Using
        Catch ex As Exception
            Call FechaDataReader(odr)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabPESSOAS_REGIOESPlural")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If objException IsNot Nothing Then
            Throw objException
        End If
    End Sub
    ''' <summary>
    ''' Lists regions from REGIOES joined with CENTRAIS. With Dentro True it lists the regions
    ''' linked to CodPessoa in PESSOAS_REGIOES; with Dentro False it lists the regions not linked to
    ''' it. Item values are COD_REGIAO, which SalvaListaCodPessoa depends on.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodPessoa(ByVal oList As Object, ByVal CodPessoa As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroPessoaRegiao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim odr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' The item text is the central's name, a backslash, then the region's name. For
                ' example, central "Norte" and region "Sul" show as "Norte\Sul".
                sql.Append("P.COD_REGIAO, C.NOME + '\' + P.NOME, P.NOME ")
                sql.Append("FROM" & vbTab & "REGIOES P ")
                sql.Append(" INNER JOIN CENTRAIS C ON P.COD_CENTRAL = C.COD_CENTRAL ")
                ' In the linked case the join can return one row per PESSOAS_REGIOES row for the
                ' region. The person condition is added after the filters, below.
                If Dentro Then
                    sql.Append(" INNER JOIN PESSOAS_REGIOES F    ON P.COD_REGIAO = F.COD_REGIAO ")
                Else
                    ' In the unlinked case the subquery already opens WHERE, so bWhere is set and
                    ' any filter from MontaFiltros is joined with AND.
                    sql.Append(" WHERE   P.COD_REGIAO NOT IN ( ")
                    sql.Append("     SELECT  COD_REGIAO ")
                    sql.Append("     FROM    PESSOAS_REGIOES ")
                    sql.Append("     WHERE   COD_PESSOA = @CodPessoa ")
                    sql.Append(" ) ")
                    oCmd.Parameters.AddWithValue("@CodPessoa", CodPessoa)
                    bWhere = True
                End If

                MontaFiltros(Filtro, sql, oCmd, bWhere)
                ' The join condition on the person is appended after the filters. bWhere decides
                ' whether it opens the WHERE or extends it.
                If Dentro Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    sql.Append(vbTab & "F.COD_PESSOA = @CodPessoa ")
                    oCmd.Parameters.AddWithValue("@CodPessoa", CodPessoa)
                End If


                ' This sorts by the central-and-region text, so regions of the same central appear
                ' together.
                sql.Append("ORDER BY 2 ")
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                odr = oCmd.ExecuteReader
                oList.Items.Clear()
                While odr.Read
                    ' odr(1) is the display text and odr(0), COD_REGIAO, is stored as the item's
                    ' value string.
                    oList.Items.Add(New SyleNia.ListItem(CStr(odr(1)), CStr(odr(0))))
                End While
                odr.Close()
                odr = Nothing
            End Using
        Catch ex As Exception
            Call FechaDataReader(odr)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabPESSOAS_REGIOESPlural")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If objException IsNot Nothing Then
            Throw objException
        End If
    End Sub
    ''' <summary>
    ''' Works like CarregaListaFKCodPessoa with the roles swapped. It lists people, joined to their
    ''' professional function, who are (Dentro True) or are not (Dentro False) linked to CodRegiao.
    ''' Item values are COD_PESSOA.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodRegiao(ByVal oList As Object, ByVal CodRegiao As Integer?, ByVal Dentro As Boolean, ByVal Filtro As FiltroPessoaRegiao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim odr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then
                    sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' Column 2 is P.NOME, so the ORDER BY 2 below sorts by person name. Column 4 is
                ' the function's short name, shown next to it.
                sql.Append(" P.COD_PESSOA, P.NOME, P.COD_FP as FUNCAO, FP.NOME_CURTO AS NOMEFUNCAO ")
                sql.Append("FROM" & vbTab & "PESSOAS P ")
                sql.Append(" INNER JOIN FUNCOES_PROFISSIONAIS FP ON FP.COD_FP = P.COD_FP ")
                If Dentro Then
                    sql.Append(" INNER JOIN PESSOAS_REGIOES F    ON P.COD_PESSOA = F.COD_PESSOA ")
                Else
                    sql.Append(" WHERE   P.COD_PESSOA NOT IN ( ")
                    sql.Append("     SELECT  COD_PESSOA ")
                    sql.Append("     FROM    PESSOAS_REGIOES ")
                    sql.Append("     WHERE   COD_REGIAO = @CodRegiao ")
                    sql.Append(" ) ")
                    oCmd.Parameters.AddWithValue("@CodRegiao", CodRegiao)
                    bWhere = True
                End If

                MontaFiltros(Filtro, sql, oCmd, bWhere)
                If Dentro Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    sql.Append(vbTab & "F.COD_REGIAO = @CodRegiaoDentro ")
                    ' The separate name @CodRegiaoDentro keeps this parameter apart from the
                    ' @CodRegiao that MontaFiltros adds when Filtro.CodRegiao has a value.
                    oCmd.Parameters.AddWithValue("@CodRegiaoDentro", CodRegiao)
                End If

                sql.Append("ORDER BY 2 ")
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                odr = oCmd.ExecuteReader
                oList.Items.Clear()
                While odr.Read
                    ' Text is the person's name, " - ", then the function's short name. A person
                    ' "Ana" in function "ENG" shows as "Ana - ENG".
                    oList.Items.Add(New SyleNia.ListItem(String.Format("{0} - {1}", odr(1), odr(3)), CStr(odr(0))))
                End While
                odr.Close()
                odr = Nothing
            End Using
        Catch ex As Exception
            Call FechaDataReader(odr)
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabPESSOAS_REGIOESPlural")), ex)
        End Try

        If Trans Is Nothing Then
            ReleaseDBConnection(oConn)
        End If

        If objException IsNot Nothing Then
            Throw objException
        End If
    End Sub

#End Region

#End Region

#Region "Métodos Internos Shared"

#Region "MontaFiltros"
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroPessoaRegiao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            ' Each block writes WHERE if none exists yet, otherwise AND. For example, CodPessoaI =
            ' 10 and CodPessoaF = 20 with bWhere False produce "WHERE P.COD_PESSOA >= @CodPessoaI
            ' AND P.COD_PESSOA <= @CodPessoaF".
            If Filtro.CodPessoa.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PESSOA = @CodPessoa ")
                oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa.Value)
            End If
            If Filtro.CodPessoaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PESSOA >= @CodPessoaI ")
                oCmd.Parameters.AddWithValue("@CodPessoaI", Filtro.CodPessoaI.Value)
            End If
            If Filtro.CodPessoaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PESSOA <= @CodPessoaF ")
                oCmd.Parameters.AddWithValue("@CodPessoaF", Filtro.CodPessoaF.Value)
            End If
            If Filtro.CodPessoaRegiao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PESSOA_REGIAO = @CodPessoaRegiao ")
                oCmd.Parameters.AddWithValue("@CodPessoaRegiao", Filtro.CodPessoaRegiao.Value)
            End If
            If Filtro.CodPessoaRegiaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PESSOA_REGIAO >= @CodPessoaRegiaoI ")
                oCmd.Parameters.AddWithValue("@CodPessoaRegiaoI", Filtro.CodPessoaRegiaoI.Value)
            End If
            If Filtro.CodPessoaRegiaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_PESSOA_REGIAO <= @CodPessoaRegiaoF ")
                oCmd.Parameters.AddWithValue("@CodPessoaRegiaoF", Filtro.CodPessoaRegiaoF.Value)
            End If
            If Filtro.CodRegiao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_REGIAO = @CodRegiao ")
                oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao.Value)
            End If
            If Filtro.CodRegiaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_REGIAO >= @CodRegiaoI ")
                oCmd.Parameters.AddWithValue("@CodRegiaoI", Filtro.CodRegiaoI.Value)
            End If
            If Filtro.CodRegiaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_REGIAO <= @CodRegiaoF ")
                oCmd.Parameters.AddWithValue("@CodRegiaoF", Filtro.CodRegiaoF.Value)
            End If

        End If
    End Sub
#End Region

#Region "SqlSelect"
    ''' <summary>
    ''' Builds the shared SELECT for the single-row and array loads. It ends in a trailing space so
    ''' callers can append WHERE directly. The table is aliased P to match the conditions
    ''' MontaFiltros writes.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sql As New StringBuilder
        sql.Append("SELECT" & vbTab & "COD_PESSOA ")
        sql.Append(vbTab & ",COD_PESSOA_REGIAO ")
        sql.Append(vbTab & ",COD_REGIAO ")
        sql.Append("FROM" & vbTab & "PESSOAS_REGIOES P ")
        Return sql.ToString
    End Function
#End Region

#Region "CarregaObjeto"
    ''' <summary>
    ''' Copies the three columns into obj's backing fields, turning DBNull into Nothing. Columns are
    ''' read by name, so the column order in SqlSelect does not matter here.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOPessoaRegiao)
        If oDR("COD_PESSOA") IsNot DBNull.Value Then
            obj._CodPessoa = CType(oDR("COD_PESSOA"), Integer?)
        Else
            obj._CodPessoa = Nothing
        End If
        If oDR("COD_PESSOA_REGIAO") IsNot DBNull.Value Then
            obj._CodPessoaRegiao = CType(oDR("COD_PESSOA_REGIAO"), Integer?)
        Else
            obj._CodPessoaRegiao = Nothing
        End If
        If oDR("COD_REGIAO") IsNot DBNull.Value Then
            obj._CodRegiao = CType(oDR("COD_REGIAO"), Integer?)
        Else
            obj._CodRegiao = Nothing
        End If
    End Sub
#End Region

#End Region

#Region "Persistência Shared"

    ''' <summary>
    ''' Makes the person's stored regions match the region codes held as item values in oList. It
    ''' inserts the codes that are new, deletes the ones that were dropped, and leaves the shared
    ''' codes untouched. All of this runs in one transaction, so any failure rolls the whole sync
    ''' back.
    ''' </summary>
    Public Shared Sub SalvaListaCodPessoa(ByVal oList As Object, ByVal CodPessoa As Integer?)
        Dim oConn As SqlConnection = Nothing
        Dim objException As ApplicationException = Nothing
        ' The ListBox only collects the items that the list loader adds; it is never shown.
        Dim oListVelha As New ListBox
        Dim oTrans As SqlTransaction = Nothing
        Dim oFilho As BOPessoaRegiao

        Try
            oConn = GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
        End Try

        Try
            ' The transaction is opened here and passed to every call below, so the read of the
            ' current state and all changes see each other.
            oTrans = oConn.BeginTransaction
            ' Passing Dentro True reads the regions currently linked to the person, each item's
            ' value being COD_REGIAO.
            CarregaListaFKCodPessoa(oListVelha, CodPessoa, True, Nothing, 0, oTrans)

            Dim listItens As New ArrayList
            For Each itm As SyleNia.ListItem In oListVelha.Items
                listItens.Add(CInt(itm.Value))
            Next
            listItens.Sort()
            ' Both code lists are sorted so they can be compared in a single merge pass. CInt
            ' throws on a value that is not numeric, which rolls the transaction back.
            Dim aVelhos As Integer() = listItens.ToArray(GetType(Integer))

            listItens = New ArrayList
            For Each itm As SyleNia.ListItem In oList.Items
                listItens.Add(CInt(itm.Value))
            Next
            listItens.Sort()
            Dim aNovos As Integer() = listItens.ToArray(GetType(Integer))

            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim bEncontrado As Boolean = False
            ' Merge walk over the new codes (i) and the old codes (j). For example, old [2,5,7]
            ' and new [5,8] give: 2 < 5, so 2 is removed; 5 matches and is kept; 7 < 8, so 7 is
            ' removed; 8 is not found, so it is inserted.
            While i < aNovos.Length
                bEncontrado = False

                ' The inner loop stops on a match or on an old code greater than the current new
                ' code. Exit While leaves j unchanged there, so that old code is tested against
                ' the next new code. A code repeated in the new list matches only once, and its
                ' second copy reaches the insert below.
                While Not bEncontrado And j < aVelhos.Length
                    If aNovos(i) < aVelhos(j) Then
                        Exit While
                    ElseIf aNovos(i) = aVelhos(j) Then
                        bEncontrado = True
                    Else
                        ' An old code below the current new code cannot match any later new code,
                        ' since both arrays are sorted, so its row is deleted. CarregaAK1 finds
                        ' the row's own key from the person and region pair before Remove.
                        oFilho = New BOPessoaRegiao
                        If oFilho.CarregaAK1(CodPessoa, aVelhos(j), oTrans) Then
                            oFilho.Remove(oTrans)
                        End If
                    End If
                    j += 1
                End While

                ' No old code matched, so a new row is created. Its empty key makes Salva insert
                ' it.
                If Not bEncontrado Then
                    oFilho = New BOPessoaRegiao
                    oFilho.CodPessoa = CodPessoa
                    oFilho.CodRegiao = aNovos(i)
                    oFilho.Salva(oTrans)
                End If

                i += 1
            End While

            ' Any old codes left after the last new code were dropped from the list and are
            ' deleted.
            While j < aVelhos.Length
                oFilho = New BOPessoaRegiao
                If oFilho.CarregaAK1(CodPessoa, aVelhos(j), oTrans) Then
                    oFilho.Remove(oTrans)
                End If
                j += 1
            End While

            ' The commit is reached only when every insert and delete succeeded.
            oTrans.Commit()

        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaF"), ML.Valor("TabPESSOAS_REGIOESPlural")), ex)
            If oTrans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction has already completed,
                ' so Rollback is called only while it is still live.
                If oTrans.Connection IsNot Nothing Then oTrans.Rollback()
                oTrans.Dispose()
                oTrans = Nothing
            End If
        Finally
            ' The connection was opened here, so it is always released here, on success or
            ' failure.
            ReleaseDBConnection(oConn)
        End Try

        If objException IsNot Nothing Then
            Throw objException
        End If
    End Sub

    ''' <summary>
    ''' Mirrors SalvaListaCodPessoa for one region. It makes the region's stored people match the
    ''' person codes held as item values in oList, using the same sorted merge inside one
    ''' transaction.
    ''' </summary>
    Public Shared Sub SalvaListaCodRegiao(ByVal oList As Object, ByVal CodRegiao As Integer?)
        Dim oConn As SqlConnection = Nothing
        Dim objException As ApplicationException = Nothing
        Dim oListVelha As New ListBox
        Dim oTrans As SqlTransaction = Nothing
        Dim oFilho As BOPessoaRegiao

        Try
            oConn = GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
        End Try

        Try
            oTrans = oConn.BeginTransaction
            ' With Dentro True this reads the people currently linked to the region, each item's
            ' value being COD_PESSOA.
            CarregaListaFKCodRegiao(oListVelha, CodRegiao, True, Nothing, 0, oTrans)

            Dim listItens As New ArrayList
            For Each itm As SyleNia.ListItem In oListVelha.Items
                listItens.Add(CInt(itm.Value))
            Next
            listItens.Sort()
            Dim aVelhos As Integer() = listItens.ToArray(GetType(Integer))

            listItens = New ArrayList
            For Each itm As SyleNia.ListItem In oList.Items
                listItens.Add(CInt(itm.Value))
            Next
            listItens.Sort()
            Dim aNovos As Integer() = listItens.ToArray(GetType(Integer))

            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim bEncontrado As Boolean = False
            While i < aNovos.Length
                bEncontrado = False

                While Not bEncontrado And j < aVelhos.Length
                    If aNovos(i) < aVelhos(j) Then
                        Exit While
                    ElseIf aNovos(i) = aVelhos(j) Then
                        bEncontrado = True
                    Else
                        oFilho = New BOPessoaRegiao
                        ' CarregaAK1 takes the person first, so the old person code comes first
                        ' here and the fixed region second.
                        If oFilho.CarregaAK1(aVelhos(j), CodRegiao, oTrans) Then
                            oFilho.Remove(oTrans)
                        End If
                    End If
                    j += 1
                End While

                If Not bEncontrado Then
                    oFilho = New BOPessoaRegiao
                    oFilho.CodRegiao = CodRegiao
                    oFilho.CodPessoa = aNovos(i)
                    oFilho.Salva(oTrans)
                End If

                i += 1
            End While

            While j < aVelhos.Length
                oFilho = New BOPessoaRegiao
                If oFilho.CarregaAK1(aVelhos(j), CodRegiao, oTrans) Then
                    oFilho.Remove(oTrans)
                End If
                j += 1
            End While

            oTrans.Commit()

        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaF"), ML.Valor("TabPESSOAS_REGIOESPlural")), ex)
            If oTrans IsNot Nothing Then
                If oTrans.Connection IsNot Nothing Then oTrans.Rollback()
                oTrans.Dispose()
                oTrans = Nothing
            End If
        Finally
            ReleaseDBConnection(oConn)
        End Try

        If objException IsNot Nothing Then
            Throw objException
        End If
    End Sub

    ''' <summary>
    ''' Inserts when _CodPessoaRegiao is Nothing and stores the new key back into obj; otherwise
    ''' it updates that row. bTransExterna is True when the caller passed Trans. In that case
    ''' this method never commits, rolls back or releases the connection.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOPessoaRegiao, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim bTransExterna As Boolean
        Dim bCampoChave As Boolean

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
            End Try
        Else
            bTransExterna = True
            oConn = Trans.Connection
        End If

        Try
            ' Without a caller's transaction, one is started here so the write and the identity
            ' read below run together.
            If Not bTransExterna Then
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                sql = New StringBuilder
                With oCmd
                    ' An empty key means the row was never stored, so an INSERT is built.
                    ' Otherwise an UPDATE is built that targets the existing key.
                    If obj._CodPessoaRegiao Is Nothing Then
                        bCampoChave = True
                        sql.Append("INSERT INTO PESSOAS_REGIOES( ")
                        sql.Append(vbTab & "COD_PESSOA ")
                        sql.Append(vbTab & ",COD_REGIAO ")
                        sql.Append(") VALUES ( ")
                        sql.Append(vbTab & "@COD_PESSOA ")
                        sql.Append(vbTab & ",@COD_REGIAO ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE PESSOAS_REGIOES SET ")
                        sql.Append(vbTab & "COD_PESSOA = @COD_PESSOA ")
                        sql.Append(vbTab & ",COD_REGIAO = @COD_REGIAO ")
                        sql.Append("WHERE" & vbTab & "COD_PESSOA_REGIAO = @COD_PESSOA_REGIAO ")
                        .Parameters.AddWithValue("@COD_PESSOA_REGIAO", obj._CodPessoaRegiao.Value)
                    End If

                    ' A Nothing code is sent as a typed Int parameter set to DBNull. AddWithValue
                    ' cannot infer a SQL type from DBNull alone.
                    If obj._CodPessoa IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa.Value)
                    Else
                        .Parameters.Add("@COD_PESSOA", SqlDbType.Int)
                        .Parameters("@COD_PESSOA").Value = DBNull.Value
                    End If

                    If obj._CodRegiao IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_REGIAO", obj._CodRegiao.Value)
                    Else
                        .Parameters.Add("@COD_REGIAO", SqlDbType.Int)
                        .Parameters("@COD_REGIAO").Value = DBNull.Value
                    End If

                    .CommandText = sql.ToString

                    ' Zero affected rows, which an UPDATE gives when no row has the key, is
                    ' reported with the WDadoAlteradoF message. Only a transaction started here is
                    ' rolled back.
                    If .ExecuteNonQuery = 0 Then
                        objException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabPESSOAS_REGIOESSingular")))
                        If Not bTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the commit and goes to Finally. The error built above is
                        ' then thrown by the check at the end of the method.
                        Exit Try
                    End If
                End With
                If bCampoChave Then
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction right after the
                    ' INSERT, so it returns the identity value that insert generated in this
                    ' session.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodPessoaRegiao = CInt(oCmd.ExecuteScalar())
                End If
            End Using
            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' These two error numbers produce an "already registered" message that names the
            ' person and region columns, which must not repeat together. Any other SQL error gets
            ' the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                objException = New ApplicationException( _
                    String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabPESSOAS_REGIOESSingular"), _
                        String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                        ML.Valor("frmPessoasRegioesColCOD_PESSOA"), _
                        ML.Valor("frmPessoasRegioesColCOD_REGIAO"))), ex)
            Else
                objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Finally still runs after this throw, so the connection is released and an insert's
            ' key is cleared.
            Throw objException
        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw objException
        Finally
            ' When an insert fails, the key is reset to Nothing, so a retry inserts again instead
            ' of updating a key that was never committed.
            If bCampoChave AndAlso objException IsNot Nothing Then obj._CodPessoaRegiao = Nothing
            If Not bTransExterna Then
                ReleaseDBConnection(oConn)
            End If
        End Try

        ' Only the zero-rows path reaches this point with an error, since both catch blocks throw
        ' on their own.
        If objException IsNot Nothing Then
            Throw objException
        End If
    End Sub

#End Region

#Region "Remoção Shared"
    ''' <summary>
    ''' Deletes the row whose key is obj._CodPessoaRegiao. Without Trans it opens a connection on
    ''' obj.CurrentDB and runs in its own transaction; with Trans it uses the caller's transaction
    ''' and leaves commit and rollback to the caller. An empty key makes .Value throw, which is
    ''' reported as a removal error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOPessoaRegiao, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim objException As ApplicationException = Nothing
        Dim bTransExterna As Boolean

        If Trans Is Nothing Then
            bTransExterna = False
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
            End Try
        Else
            bTransExterna = True
            oConn = Trans.Connection
        End If

        Try
            If Not bTransExterna Then
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                With oCmd
                    sql = New StringBuilder
                    sql.Append("DELETE FROM PESSOAS_REGIOES ")
                    sql.Append("WHERE" & vbTab & "COD_PESSOA_REGIAO = @COD_PESSOA_REGIAO ")
                    .Parameters.AddWithValue("@COD_PESSOA_REGIAO", obj._CodPessoaRegiao.Value)
                    .CommandText = sql.ToString

                    ' The number of affected rows is not checked, so deleting a key that no longer
                    ' exists finishes without error.
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bTransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A dependency error gets its own message; every other SQL error gets the generic
            ' removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                objException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
            Else
                objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            objException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPESSOAS_REGIOESSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike Salva, the catch blocks here do not rethrow. The connection this method opened is
        ' released first, and the error is raised after that.
        If Not bTransExterna Then
            ReleaseDBConnection(oConn)
        End If

        If objException IsNot Nothing Then
            Throw objException
        End If
    End Sub

#End Region

End Class
