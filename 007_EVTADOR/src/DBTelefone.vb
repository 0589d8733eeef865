' Reads and writes rows of the TELEFONES table and builds several phone-directory result sets that
' also draw numbers from hospitals, support services, ambulances, teams, team members and people.
' Every public method follows one pattern. It takes a connection from DBControl unless a Trans
' object is passed, in which case it runs on Trans.Connection and leaves that connection to the
' caller. It builds parameterised SQL in a StringBuilder, runs it, and wraps any failure in an
' ApplicationException that is thrown only after an owned connection has been released.
' MontaFiltros and AdicionaParametrosLista turn a FiltroTelefone into WHERE conditions on alias P
' for the filtered loaders. CarregaDR and the CarregaLista overload copy reader rows into
' BOTelefone fields, and Salva writes those fields back with empty strings and missing codes
' stored as NULL.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms
Imports TeldeRex

Public Class DBTelefone
    Friend BOTelefone As Object

    ''' <summary>
    ''' Loads the TELEFONES row whose COD_FONE equals CodFone into obj and returns True, or returns
    ''' False and leaves obj unchanged when no row matches. The database comes from obj.CurrentDB
    ''' when no Trans is given. Any query failure surfaces as an ApplicationException raised after
    ''' the connection has been handled, never as a False return.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTelefone, CodFone As Integer, Optional Trans As Object = Nothing) As Boolean

        Dim dbConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        ' Holds a failure from the query block so it can be thrown after the connection is
        ' released; Nothing means success.
        Dim exProd As ApplicationException = Nothing
        ' Declared outside the Try so the Catch block can still reach a reader that was opened
        ' before the failure.
        Dim oDR As SqlDataReader = Nothing
        Dim ret As Boolean = False

        ' Trans is typed Object, so its members are resolved at run time. Whatever is passed must
        ' expose Connection and must be assignable to SqlCommand.Transaction.
        If Trans Is Nothing Then
            Try
                ' A connection failure is wrapped and thrown at once. No connection exists yet, so
                ' there is nothing to release.
                dbConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTELEFONESSingular")), ex)
            End Try
        Else
            ' With an outer transaction the caller owns the connection; this method never releases
            ' it.
            dbConn = Trans.Connection
        End If

        Try
            sb = New StringBuilder
            ' SqlSelect ends with "FROM TELEFONES P " and has no WHERE, so the key condition can
            ' start with WHERE directly. The trailing spaces in each fragment keep the SQL tokens
            ' apart.
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_FONE = @COD_FONE ")

            Using oCmd As New SqlCommand(sb.ToString, dbConn)

                oCmd.Parameters.AddWithValue("@COD_FONE", CodFone)

                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command is enlisted in it, so the command is attached to
                ' the caller's transaction whenever one is given.
                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader

                ' Only the first row is mapped. If more rows shared the code, the rest would be
                ' ignored.
                If oDR.Read Then
                    ret = True
                    CarregaDR(oDR, obj)
                End If

                ' Closing the reader frees the connection for the next command. This matters when
                ' the connection belongs to a caller's transaction that will issue more statements
                ' on it.
                oDR.Close()

            End Using

        Catch ex As Exception
            ' ExecuteReader may have thrown before oDR was assigned, so DBControl.FechaDataReader
            ' can receive Nothing here.
            DBControl.FechaDataReader(oDR)
            exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTELEFONESSingular")), ex)
        End Try

        ' The release runs on both paths because the Catch stores the error instead of rethrowing.
        ' A connection taken from Trans is left open for its owner.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)

        If exProd IsNot Nothing Then
            Throw exProd
        Else
            Return ret
        End If

    End Function

    ''' <summary>
    ''' Refills oList.Items with one entry per TELEFONES row that passes Filtro, leaving out any
    ''' COD_FONE listed in oExceptionList. Each entry's text is "DDD-NUMERO" and its value is
    ''' COD_FONE. oList and oExceptionList are typed Object and are used late-bound. Both need an
    ''' Items collection, and the exception list's items must be SyleNia.ListItem. Without Trans,
    ''' the query always runs on eDatabases.Producao.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, Filtro As FiltroTelefone, oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)

        Dim dbConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim exProd As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        ' Tracks whether a WHERE has been written. It is shared by reference with MontaFiltros so
        ' the exclusion clause knows whether to start with WHERE or AND.
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTELEFONESSingular")), ex)
            End Try
        Else
            dbConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT" & vbTab)
                ' TOP is added only for a positive nMaxReg. Zero or a negative value returns every
                ' matching row.
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                ' The second column joins the two parts with a dash: DDD 11 and NUMERO 5551234
                ' give "11-5551234". If either part is NULL the joined value is NULL, and
                ' Convert.ToString later turns it into an empty text.
                sb.Append("COD_FONE, CAST(DDD AS VARCHAR(3))+'-'+CAST(NUMERO AS VARCHAR(12)) as NUMERO ")
                ' The alias P is required because every condition that MontaFiltros writes refers
                ' to P.
                sb.Append("FROM" & vbTab & "TELEFONES AS P ")

                ' MontaFiltros appends zero or more conditions, adds their parameters to oCmd, and
                ' leaves bWhere True if it wrote a WHERE.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' AndAlso keeps a Nothing exception list from being dereferenced. An empty list
                ' adds no clause at all.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then

                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' Every code from the exception list becomes its own parameter inside NOT IN,
                    ' so no list value is written into the SQL text.
                    sb.Append(" COD_FONE NOT IN ( ")

                    Dim oRejected As New List(Of String)

                    For Each oLI As SyleNia.ListItem In oExceptionList.Items()
                        ' Convert.ToString turns a Nothing value into an empty string, which
                        ' AdicionaParametrosLista then skips.
                        oRejected.Add(Convert.ToString(oLI.Value))

                    Next

                    ' Produces names such as @CodFoneExc0, @CodFoneExc1 and so on. Values that
                    ' parse as integers are bound as Integer, so they compare numerically with
                    ' COD_FONE.
                    sb.Append(AdicionaParametrosLista(oCmd, "@CodFoneExc", oRejected))

                    sb.Append(" ) ")

                End If

                ' Sorting by column 2 sorts by the formatted text. "11-9999999" therefore comes
                ' before "21-1111111" whatever the COD_FONE values are.
                sb.Append("ORDER BY 2 ")

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = dbConn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader
                ' The list is cleared only after the query has succeeded. A failing query leaves
                ' the previous items in place.
                oList.Items.Clear()
                Do While oDR.Read
                    ' Column 1 (the formatted number) is passed as the first argument and column 0
                    ' (COD_FONE) as the second.
                    oList.Items.Add(New SyleNia.ListItem(Convert.ToString(oDR(1)), oDR(0)))
                Loop

                oDR.Close()
                ' Setting the reference to Nothing after closing means the Catch has no closed
                ' reader to handle if disposal fails.
                oDR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTELEFONESPlural")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)

        If exProd IsNot Nothing Then
            Throw exProd
        End If

    End Sub

    ''' <summary>
    ''' Returns one phone-directory DataTable. Its rows come from a UNION ALL of the sources
    ''' selected by Tipo, and every row has the same columns: TIPO, COD, CIDADE, BAIRRO, NOME,
    ''' TELEFONE, NOMEEQUIPE and ORIGEMTEL. Nome, Telefone and Cidade narrow every source that is
    ''' included, and the whole result is sorted by NOME. UseDB chooses the database only when no
    ''' Trans is given. Every SELECT in the union must keep the same column count and order, because
    ''' UNION ALL matches columns by position.
    ''' </summary>
    Public Shared Function CarregaDTAgendaTelefones(Optional Tipo As BOTelefone.TipoNumero = EVTADOR.BOTelefone.TipoNumero.Todos, Optional Nome As String = Nothing, Optional Telefone As String = "", Optional Cidade As Integer = 0, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, _
                                                               Optional UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim Con As SqlConnection = Nothing
        Dim Str As StringBuilder
        Dim exFinal As ApplicationException = Nothing
        ' This placeholder is replaced by a fresh table just before the fill. An empty table is
        ' returned when nothing matches.
        Dim oDT As New DataTable

        If Trans Is Nothing Then
            Try
                Con = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLIGACOESSingular")), ex)
            End Try
        Else
            Con = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand
                Str = New StringBuilder


                If Tipo = EVTADOR.BOTelefone.TipoNumero.Todos Or Tipo = EVTADOR.BOTelefone.TipoNumero.Hospitais Then
                    Str.Append("SELECT" & vbTab)
                    If nMaxReg > 0 Then Str.AppendFormat("TOP {0} ", nMaxReg.ToString())
                    Str.Append(" 'HOSPITAL' AS TIPO, ")
                    Str.Append(" H.COD_HOSPITAL AS COD, ")
                    Str.Append(" ISNULL(c.nome, '') as CIDADE, ")
                    Str.Append(" ISNULL(b.nome, '') AS BAIRRO,   ")
                    ' A hospital row's NOME is the hospital name, plus the phone's description in
                    ' parentheses when one exists. For example, "Central" with description "Front
                    ' desk" becomes "Central (Front desk)".
                    Str.Append(" h.nome + CASE WHEN t.descricao IS NULL THEN '' ELSE ' (' + t.descricao + ')' END AS NOME, ")
                    ' DDD and number are joined with no separator, so '11' and '5551234' give
                    ' '115551234'. ISNULL keeps a missing DDD from blanking the whole number.
                    Str.Append(" ISNULL(t.ddd, '') + ISNULL(t.numero, '') AS TELEFONE ")
                    Str.Append("    , '' AS NOMEEQUIPE ")
                    ' ORIGEMTEL holds the integer value of the TipoNumero member for this source,
                    ' written into the SQL as a literal. Callers can read it to see which source
                    ' produced a row.
                    Str.Append(String.Format("    , {0} AS ORIGEMTEL ", Integer.Parse(CInt(EVTADOR.BOTelefone.TipoNumero.Hospitais))))
                    Str.Append(" from hospitais h ")
                    Str.Append(" LEFT OUTER join bairros b on h.cod_bairro = b.cod_bairro  ")
                    Str.Append(" LEFT OUTER join cidades c on b.cod_cidade = c.cod_cidade  ")
                    Str.Append(" LEFT OUTER join estados e on e.cod_estado = c.cod_estado  ")
                    Str.Append(" LEFT OUTER join paises p on p.cod_pais = e.cod_pais  ")
                    ' The LEFT join to telefones yields one row per hospital phone. The following
                    ' WHERE t.numero IS NOT NULL drops hospitals that have no phone row.
                    Str.Append(" LEFT OUTER join telefones t on t.COD_HOSPITAL = h.COD_HOSPITAL  ")
                    Str.Append(" WHERE t.numero Is Not NULL ")
                    Str.Append(" AND h.ativo = 1 ")
                    ' Nome takes precedence. When it is not Nothing, the Telefone filter is not
                    ' applied, even if a Telefone is also given. An empty Nome is still used and
                    ' becomes '%%', which matches every non-null name.
                    If Nome IsNot Nothing Then
                        Str.Append(vbTab & "AND H.NOME LIKE @Nome ")
                    ElseIf Not String.IsNullOrEmpty(Telefone) Then
                        ' The search value must equal the joined DDD and number exactly, for
                        ' example "115551234". A value written with a dash or spaces will not
                        ' match.
                        Str.Append(vbTab & "AND    ISNULL(T.DDD,'') + ISNULL(T.NUMERO,'')= @Telefone ")
                    End If
                    ' Cidade 0 means no city filter. When a city is given, hospitals whose bairro
                    ' has no city, or that have no bairro, fall out because b.cod_cidade is NULL
                    ' for them.
                    If Cidade <> 0 Then
                        Str.Append(vbTab & "AND b.cod_cidade = @Cidade ")
                    End If
                End If

                ' The union joiner is written only when several blocks are produced. A
                ' single-source query has no UNION ALL to dangle.
                If Tipo = EVTADOR.BOTelefone.TipoNumero.Todos Then Str.Append(" UNION ALL ")


                ' Support services store the whole phone in one column, SA.telefone, so it is
                ' returned as stored and a Telefone search compares against that single value.
                If Tipo = EVTADOR.BOTelefone.TipoNumero.Todos Or Tipo = EVTADOR.BOTelefone.TipoNumero.Servicos Then

                    Str.Append("SELECT" & vbTab)
                    If nMaxReg > 0 Then Str.AppendFormat("TOP {0} ", nMaxReg.ToString())
                    Str.Append(" 'SERVIÇO DE APOIO' AS TIPO, ")
                    Str.Append(" SA.COD_SERVICO AS COD, ")
                    Str.Append(" ISNULL(c.nome, '') as CIDADE,  ")
                    Str.Append(" ISNULL(b.nome, '') AS BAIRRO,")
                    Str.Append(" SA.nome AS NOME, ")
                    Str.Append(" ISNULL(SA.telefone, '') AS TELEFONE ")
                    Str.Append("    , SA.nome as nomeequipe ")
                    Str.Append(String.Format("    , {0} AS ORIGEMTEL ", Integer.Parse(CInt(EVTADOR.BOTelefone.TipoNumero.Servicos))))
                    Str.Append(" from SERVICOS_APOIO SA ")
                    Str.Append(" LEFT OUTER join bairros b on SA.cod_bairro = b.cod_bairro  ")
                    Str.Append(" LEFT OUTER join cidades c on b.cod_cidade = c.cod_cidade  ")
                    Str.Append(" LEFT OUTER join estados e on e.cod_estado = c.cod_estado  ")
                    Str.Append(" LEFT OUTER join paises p on p.cod_pais = e.cod_pais  ")
                    Str.Append(" WHERE SA.TELEFONE IS NOT NULL ")
                    Str.Append(" AND SA.ativo = 1 ")
                    If Nome IsNot Nothing Then
                        Str.Append(vbTab & "AND SA.NOME LIKE @Nome ")
                    ElseIf Not String.IsNullOrEmpty(Telefone) Then
                        Str.Append(vbTab & " and   Isnull(sa.telefone,'') = @Telefone ")
                    End If
                    If Cidade <> 0 Then
                        Str.Append(vbTab & "AND b.cod_cidade = @Cidade ")
                    End If
                End If

                If Tipo = EVTADOR.BOTelefone.TipoNumero.Todos Then Str.Append(" UNION ALL ")


                ' Ambulances link to a city directly, not through a bairro. So BAIRRO is a literal
                ' empty string, and the city filter uses a.cod_cidade instead of b.cod_cidade.
                If Tipo = EVTADOR.BOTelefone.TipoNumero.Todos Or Tipo = EVTADOR.BOTelefone.TipoNumero.Ambulancias Then

                    Str.Append("SELECT" & vbTab)
                    If nMaxReg > 0 Then Str.AppendFormat("TOP {0} ", nMaxReg.ToString())
                    Str.Append(" 'AMBULANCIA' AS TIPO, ")
                    Str.Append(" A.COD_AMB AS COD,  ")
                    Str.Append(" ISNULL(c.nome, '') as CIDADE,  ")
                    ' The empty literal keeps this SELECT at the same column count as the other
                    ' branches.
                    Str.Append(" '' AS BAIRRO, ")
                    Str.Append(" A.nome AS NOME, ")
                    Str.Append(" ISNULL(A.telefone, '') AS TELEFONE ")
                    Str.Append("    , A.nome as nomeequipe ")
                    Str.Append(String.Format("    , {0} AS ORIGEMTEL ", Integer.Parse(CInt(EVTADOR.BOTelefone.TipoNumero.Ambulancias))))
                    Str.Append(" from AMBULANCIAS A ")
                    Str.Append(" LEFT OUTER join cidades c on A.cod_cidade = c.cod_cidade  ")
                    Str.Append(" LEFT OUTER join estados e on e.cod_estado = c.cod_estado  ")
                    Str.Append(" LEFT OUTER join paises p on p.cod_pais = e.cod_pais  ")
                    Str.Append(" WHERE A.TELEFONE IS NOT NULL ")
                    Str.Append(" AND A.ativo = 1 ")
                    If Nome IsNot Nothing Then
                        Str.Append(vbTab & "AND A.NOME LIKE @Nome ")
                    ElseIf Not String.IsNullOrEmpty(Telefone) Then
                        Str.Append(vbTab & " and  Isnull(a.telefone,'') = @Telefone ")
                    End If
                    If Cidade <> 0 Then
                        Str.Append(vbTab & "AND a.cod_cidade = @Cidade ")
                    End If
                End If


                If Tipo = EVTADOR.BOTelefone.TipoNumero.Todos Then Str.Append(" UNION ALL ")

                ' The team source contributes four SELECTs joined with unconditional UNION ALLs:
                ' the team's own cellphone, the team's TELEFONES rows, and each configured
                ' member's landline and mobile.
                If Tipo = EVTADOR.BOTelefone.TipoNumero.Todos Or Tipo = EVTADOR.BOTelefone.TipoNumero.Equipes Then

                    Str.Append(" SELECT" & vbTab)
                    If nMaxReg > 0 Then Str.AppendFormat("TOP {0} ", nMaxReg.ToString())
                    Str.Append(" 'EQUIPE' AS TIPO, ")
                    Str.Append(" EQ.COD_EQUIPE AS COD, ")
                    Str.Append(" ISNULL(c.nome, '') as CIDADE,  ")
                    Str.Append(" ISNULL(B.NOME, '') AS BAIRRO,  ")
                    Str.Append(" EQ.nome AS NOME, ")
                    ' EQ.CELLPHONE supplies this row's number, so a team with no cellphone still
                    ' appears, with an empty TELEFONE.
                    Str.Append(" ISNULL(EQ.CELLPHONE, '') AS TELEFONE ")
                    Str.Append("    , EQ.nome as nomeequipe ")
                    Str.Append(String.Format("    , {0} AS ORIGEMTEL ", Integer.Parse(CInt(EVTADOR.BOTelefone.TipoNumero.Equipes))))
                    Str.Append(" from EQUIPES EQ ")
                    Str.Append(" LEFT OUTER JOIN BASES ON BASES.COD_BASE = EQ.COD_BASE ")
                    Str.Append(" LEFT OUTER join bairros b on BASES.cod_bairro = b.cod_bairro  ")
                    Str.Append(" LEFT OUTER join cidades c on B.cod_cidade = c.cod_cidade  ")
                    Str.Append(" LEFT OUTER join estados e on e.cod_estado = c.cod_estado  ")
                    Str.Append(" LEFT OUTER join paises p on p.cod_pais = e.cod_pais  ")

                    ' The first team SELECT has no fixed WHERE, unlike the others, so this local
                    ' flag decides whether each condition starts with WHERE or AND. Because Nome
                    ' and Telefone are in an ElseIf, a Cidade condition can be the second
                    ' condition at most.
                    Dim oWhere As Boolean = False

                    If Nome IsNot Nothing Then
                        If Not oWhere Then
                            Str.Append(" WHERE ")
                            oWhere = True
                        Else
                            Str.Append(" AND ")
                        End If
                        Str.Append(vbTab & "EQ.NOME LIKE @Nome ")
                    ElseIf Not String.IsNullOrEmpty(Telefone) Then
                        If Not oWhere Then
                            Str.Append(" WHERE ")
                            oWhere = True
                        Else
                            Str.Append(" AND ")
                        End If
                        Str.Append(vbTab & " Isnull(eq.cellphone,'') =  @Telefone ")
                    End If
                    If Cidade <> 0 Then
                        If Not oWhere Then
                            Str.Append(" WHERE ")
                            oWhere = True
                        Else
                            Str.Append(" AND ")
                        End If
                        Str.Append(vbTab & "b.cod_cidade = @Cidade ")
                    End If


                    ' This joiner is always written because the following team SELECTs belong to
                    ' the same block, whatever Tipo selected.
                    Str.Append(" UNION ALL ")

                    Str.Append("SELECT" & vbTab)
                    If nMaxReg > 0 Then Str.AppendFormat("TOP {0} ", nMaxReg.ToString())
                    Str.Append(" 'EQUIPE' AS TIPO, ")
                    Str.Append(" Eq.COD_EQUIPE AS COD, ")
                    Str.Append(" ISNULL(c.nome, '') as CIDADE, ")
                    Str.Append(" ISNULL(b.nome, '') AS BAIRRO,   ")
                    ' Team phone rows show the team name, plus " - " and the phone description
                    ' when there is one.
                    Str.Append(" eq.nome + CASE WHEN t.descricao is null then '' else ' - ' + t.descricao end as NOME , ")
                    Str.Append(" ISNULL(t.ddd, '') + ISNULL(t.numero, '') AS TELEFONE ")
                    Str.Append("    , EQ.nome as nomeequipe ")
                    ' Rows built from the team's TELEFONES entries carry the literal -1 in
                    ' ORIGEMTEL instead of a TipoNumero value, which sets them apart from the
                    ' team-cellphone rows of the previous SELECT.
                    Str.Append("    , -1 AS ORIGEMTEL ")
                    Str.Append(" from equipes eq ")
                    ' Both joins here are INNER, so a team appears in this SELECT only if it has
                    ' phone rows and a matching base. The cellphone SELECT above uses LEFT joins
                    ' and keeps teams without a base.
                    Str.Append(" INNER join telefones t on t.COD_equipe = eq.COD_equipe  ")
                    Str.Append(" INNER JOIN BASES ON BASES.COD_BASE = EQ.COD_BASE ")
                    Str.Append(" LEFT OUTER join bairros b on BASES.cod_bairro = b.cod_bairro  ")
                    Str.Append(" LEFT OUTER join cidades c on b.cod_cidade = c.cod_cidade  ")
                    Str.Append(" LEFT OUTER join estados e on e.cod_estado = c.cod_estado  ")
                    Str.Append(" LEFT OUTER join paises p on p.cod_pais = e.cod_pais  ")
                    Str.Append(" WHERE t.numero Is Not NULL ")
                    If Nome IsNot Nothing Then
                        Str.Append(vbTab & "AND eq.NOME LIKE @Nome ")
                    ElseIf Not String.IsNullOrEmpty(Telefone) Then
                        Str.Append(vbTab & "AND ISNULL(t.ddd, '') + ISNULL(t.numero, '') = @Telefone ")
                    End If
                    If Cidade <> 0 Then
                        Str.Append(vbTab & "AND b.cod_cidade = @Cidade ")
                    End If

                    Str.Append(" UNION ALL ")

                    Str.Append("SELECT" & vbTab)
                    If nMaxReg > 0 Then Str.AppendFormat("TOP {0} ", nMaxReg.ToString())
                    Str.Append(" 'INTEGRANTE' AS TIPO, ")
                    Str.Append(" Eq.COD_EQUIPE AS COD, ")
                    Str.Append(" ISNULL(c.nome, '') as CIDADE, ")
                    Str.Append(" ISNULL(b.nome, '') AS BAIRRO,   ")
                    ' Member rows are labelled "team - person(short role name)". No ISNULL is
                    ' applied here, so a NULL in any part makes NOME NULL for that row.
                    Str.Append(" eq.nome +  ' - ' + PE.nome + '(' + F.NOME_CURTO + ')'  as NOME , ")
                    Str.Append(" pe.telefone  AS TELEFONE ")
                    Str.Append("    , EQ.nome as nomeequipe ")
                    Str.Append(String.Format("    , {0} AS ORIGEMTEL ", Integer.Parse(CInt(EVTADOR.BOTelefone.TipoNumero.Pessoas))))
                    Str.Append(" from equipes eq ")
                    ' Only integrantes rows whose configuracao is the literal '*' are included.
                    ' Other membership rows produce no member entries.
                    Str.Append(" INNER join integrantes i on i.COD_equipe = eq.COD_equipe  and i.configuracao = '*' ")
                    Str.Append(" INNER join PESSOAS PE on i.COD_pessoa = PE.COD_pessoa ")
                    Str.Append(" INNER join FUNCOES_PROFISSIONAIS F on PE.COD_FP = F.COD_FP ")
                    Str.Append(" LEFT OUTER JOIN BASES ON BASES.COD_BASE = EQ.COD_BASE ")
                    Str.Append(" LEFT OUTER join bairros b on BASES.cod_bairro = b.cod_bairro  ")
                    Str.Append(" LEFT OUTER join cidades c on b.cod_cidade = c.cod_cidade  ")
                    Str.Append(" LEFT OUTER join estados e on e.cod_estado = c.cod_estado  ")
                    Str.Append(" LEFT OUTER join paises p on p.cod_pais = e.cod_pais  ")
                    Str.Append(" WHERE PE.telefone Is Not NULL  ")
                    ' For member rows the Nome filter is matched against the team name, not the
                    ' person's name, so searching for a team also lists its members.
                    If Nome IsNot Nothing Then
                        Str.Append(vbTab & "AND eq.NOME LIKE @Nome ")
                    ElseIf Not String.IsNullOrEmpty(Telefone) Then
                        Str.Append(vbTab & "and pe.telefone = @Telefone ")
                    End If
                    If Cidade <> 0 Then
                        Str.Append(vbTab & "AND b.cod_cidade = @Cidade ")
                    End If

                    Str.Append(" UNION ALL ")

                    Str.Append("SELECT" & vbTab)
                    If nMaxReg > 0 Then Str.AppendFormat("TOP {0} ", nMaxReg.ToString())
                    Str.Append(" 'INTEGRANTE' AS TIPO, ")
                    Str.Append(" Eq.COD_EQUIPE AS COD, ")
                    Str.Append(" ISNULL(c.nome, '') as CIDADE, ")
                    Str.Append(" ISNULL(b.nome, '') AS BAIRRO,   ")
                    Str.Append(" eq.nome +  ' - ' + PE.nome + '(' + F.NOME_CURTO + ')'  as NOME , ")
                    ' This SELECT repeats the previous one, taking the person's mobile instead of
                    ' the landline. A member with both numbers yields two rows.
                    Str.Append(" pe.celular  AS TELEFONE ")
                    Str.Append("    , EQ.nome as nomeequipe ")
                    Str.Append(String.Format("    , {0} AS ORIGEMTEL ", Integer.Parse(CInt(EVTADOR.BOTelefone.TipoNumero.Pessoas))))
                    Str.Append(" from equipes eq ")
                    Str.Append(" INNER join integrantes i on i.COD_equipe = eq.COD_equipe  and i.configuracao = '*' ")
                    Str.Append(" INNER join PESSOAS PE on i.COD_pessoa = PE.COD_pessoa ")
                    Str.Append(" INNER join FUNCOES_PROFISSIONAIS F on PE.COD_FP = F.COD_FP ")
                    Str.Append(" LEFT OUTER JOIN BASES ON BASES.COD_BASE = EQ.COD_BASE ")
                    Str.Append(" LEFT OUTER join bairros b on BASES.cod_bairro = b.cod_bairro  ")
                    Str.Append(" LEFT OUTER join cidades c on b.cod_cidade = c.cod_cidade  ")
                    Str.Append(" LEFT OUTER join estados e on e.cod_estado = c.cod_estado  ")
                    Str.Append(" LEFT OUTER join paises p on p.cod_pais = e.cod_pais  ")
                    Str.Append(" WHERE PE.celular Is Not NULL  ")
                    If Nome IsNot Nothing Then
                        Str.Append(vbTab & "AND eq.NOME LIKE @Nome ")
                    ElseIf Not String.IsNullOrEmpty(Telefone) Then
                        Str.Append(vbTab & "and pe.celular = @Telefone ")
                    End If
                    If Cidade <> 0 Then
                        Str.Append(vbTab & "AND b.cod_cidade = @Cidade ")
                    End If


                End If

                If (Tipo = EVTADOR.BOTelefone.TipoNumero.Todos Or Tipo = EVTADOR.BOTelefone.TipoNumero.Pessoas) And String.IsNullOrEmpty(Telefone) Then

                    If Tipo = EVTADOR.BOTelefone.TipoNumero.Todos Then Str.Append(" UNION ALL ")

                    Str.Append(" SELECT" & vbTab)
                    If nMaxReg > 0 Then Str.AppendFormat("TOP {0} ", nMaxReg.ToString())
                    Str.Append(" 'PESSOA' AS TIPO, ")
                    Str.Append(" PS.COD_PESSOA AS COD, ")
                    Str.Append(" ISNULL(c.nome, '') as CIDADE,  ")
                    Str.Append(" ISNULL(B.NOME, '') AS BAIRRO,  ")
                    Str.Append(" PS.nome AS NOME, ")
                    ' People, like members, give one row for the landline and a second SELECT
                    ' below for the mobile. Both carry the Pessoas value in ORIGEMTEL.
                    Str.Append(" PS.TELEFONE AS TELEFONE  ")
                    Str.Append("    , PS.nome as nomeequipe ")
                    Str.Append(String.Format("    , {0} AS ORIGEMTEL ", Integer.Parse(CInt(EVTADOR.BOTelefone.TipoNumero.Pessoas))))
                    Str.Append(" from PESSOAS PS ")
                    Str.Append(" LEFT OUTER join bairros b on PS.cod_bairro = b.cod_bairro  ")
                    Str.Append(" LEFT OUTER join cidades c on B.cod_cidade = c.cod_cidade  ")
                    Str.Append(" LEFT OUTER join estados e on e.cod_estado = c.cod_estado  ")
                    Str.Append(" LEFT OUTER join paises p on p.cod_pais = e.cod_pais  ")
                    Str.Append(" WHERE PS.TELEFONE IS NOT NULL ")
                    If Nome IsNot Nothing Then
                        Str.Append(vbTab & "AND PS.NOME LIKE @Nome ")
                    ElseIf Not String.IsNullOrEmpty(Telefone) Then
                        Str.Append(vbTab & "and PS.TELEFONE = @Telefone ")
                    End If
                    If Cidade <> 0 Then
                        Str.Append(vbTab & "AND b.cod_cidade = @Cidade ")
                    End If

                    Str.Append(" UNION ALL ")

                    Str.Append(" SELECT" & vbTab)
                    If nMaxReg > 0 Then Str.AppendFormat("TOP {0} ", nMaxReg.ToString())
                    Str.Append(" 'PESSOA' AS TIPO, ")
                    Str.Append(" PS.COD_PESSOA AS COD, ")
                    Str.Append(" ISNULL(c.nome, '') as CIDADE,  ")
                    Str.Append(" ISNULL(B.NOME, '') AS BAIRRO,  ")
                    Str.Append(" PS.nome AS NOME, ")
                    Str.Append(" PS.CELULAR AS TELEFONE  ")
                    Str.Append("    , PS.nome as nomeequipe ")
                    Str.Append(String.Format("    , {0} AS ORIGEMTEL ", Integer.Parse(CInt(EVTADOR.BOTelefone.TipoNumero.Pessoas))))
                    Str.Append(" from PESSOAS PS ")
                    Str.Append(" LEFT OUTER join bairros b on PS.cod_bairro = b.cod_bairro  ")
                    Str.Append(" LEFT OUTER join cidades c on B.cod_cidade = c.cod_cidade  ")
                    Str.Append(" LEFT OUTER join estados e on e.cod_estado = c.cod_estado  ")
                    Str.Append(" LEFT OUTER join paises p on p.cod_pais = e.cod_pais  ")
                    Str.Append(" WHERE PS.CELULAR IS NOT NULL ")
                    If Nome IsNot Nothing Then
                        Str.Append(vbTab & "AND PS.NOME LIKE @Nome ")
                    ElseIf Not String.IsNullOrEmpty(Telefone) Then
                        Str.Append(vbTab & "and PS.CELULAR = @Telefone ")
                    End If
                    If Cidade <> 0 Then
                        Str.Append(vbTab & "AND b.cod_cidade = @Cidade ")
                    End If

                End If

                ' Written after the last SELECT, this ORDER BY sorts the whole combined result by
                ' NOME, not just the final branch.
                Str.Append(" ORDER BY NOME ")

                If Nome IsNot Nothing Then
                    ' The name search becomes a contains pattern with spaces turned into
                    ' wildcards. "santa casa" becomes "%santa%casa%", which matches "Hospital
                    ' Santa Casa" but not "Casa Santa", because the words must appear in the given
                    ' order.
                    Nome = String.Format("%{0}%", Nome)
                    Nome = Replace(Nome, " ", "%")
                    oCmd.Parameters.AddWithValue("@Nome", Nome)
                End If

                ' Parameters are added only under the same conditions that wrote their
                ' placeholders. An @Telefone added while Nome is also set goes unused in the SQL,
                ' which SQL Server accepts.
                If Cidade <> 0 Then
                    oCmd.Parameters.AddWithValue("@Cidade", Cidade)
                End If

                If Not String.IsNullOrEmpty(Telefone) Then
                    oCmd.Parameters.AddWithValue("@Telefone", Telefone)
                End If

                oCmd.CommandText = Str.ToString
                oCmd.Connection = Con

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDT = New DataTable
                Dim oTA As New SqlDataAdapter(oCmd)
                ' Fill builds the table's columns from the result, so their names follow the
                ' aliases of the first SELECT in the union.
                oTA.Fill(oDT)
                oTA.Dispose()
            End Using
        Catch ex As Exception
            ' The failure is recorded and raised only after an owned connection has been released
            ' below.
            exFinal = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabTELEFONESSingular")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Con)
        End If
        If Not exFinal Is Nothing Then
            Throw exFinal
        End If
        Return oDT
    End Function

    ''' <summary>
    ''' Appends one condition on alias P for each Filtro property that is set, adding a matching
    ''' named parameter to oCmd for each. bWhere goes in and out by reference so conditions chain as
    ''' WHERE ... AND ... after any earlier clause. A Nothing Filtro adds nothing. Nullable
    ''' properties count as set when they hold a value. String properties count as set when they
    ''' differ from String.Empty, and VB string comparison treats Nothing as equal to String.Empty,
    ''' so Nothing strings are skipped as well.
    ''' </summary>
    Protected Shared Sub MontaFiltros(Filtro As FiltroTelefone, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            ' Every block below repeats the same WHERE-or-AND choice, so the order of the blocks
            ' sets only the order of the conditions, not their meaning.
            If Filtro.CodBairro IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_BAIRRO = @CodBairro ")
                oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro.Value)
            End If
            If Filtro.CodBairroI IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_BAIRRO >= @CodBairroI ")
                oCmd.Parameters.AddWithValue("@CodBairroI", Filtro.CodBairroI.Value)
            End If
            If Filtro.CodBairroF IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_BAIRRO <= @CodBairroF ")
                oCmd.Parameters.AddWithValue("@CodBairroF", Filtro.CodBairroF.Value)
            End If
            If Filtro.CodCliente <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CLIENTE = @CodCliente ")
                oCmd.Parameters.AddWithValue("@CodCliente", Filtro.CodCliente)
            End If
            If Filtro.CodEquipe IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_EQUIPE = @CodEquipe ")
                oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
            End If
            If Filtro.CodFone IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_FONE = @CodFone ")
                oCmd.Parameters.AddWithValue("@CodFone", Filtro.CodFone.Value)
            End If
            If Filtro.CodFoneI IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_FONE >= @CodFoneI ")
                oCmd.Parameters.AddWithValue("@CodFoneI", Filtro.CodFoneI.Value)
            End If
            If Filtro.CodFoneF IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_FONE <= @CodFoneF ")
                oCmd.Parameters.AddWithValue("@CodFoneF", Filtro.CodFoneF.Value)
            End If
            ' The LIKE filters bind the caller's text unchanged and add no wildcards. A value
            ' without % or _ therefore only matches the same text, so callers wanting partial
            ' matches must include the wildcards themselves.
            If Filtro.Complemento <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COMPLEMENTO LIKE @Complemento ")
                oCmd.Parameters.AddWithValue("@Complemento", Filtro.Complemento)
            End If
            If Filtro.Ddd <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.DDD LIKE @Ddd ")
                oCmd.Parameters.AddWithValue("@Ddd", Filtro.Ddd)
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
            If Filtro.Endereco <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.ENDERECO LIKE @Endereco ")
                oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
            End If
            If Filtro.Numeral <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.NUMERAL LIKE @Numeral ")
                oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
            End If
            If Filtro.Numero <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.NUMERO LIKE @Numero ")
                oCmd.Parameters.AddWithValue("@Numero", Filtro.Numero)
            End If
            If Filtro.TipoTelefone IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.TIPO_TELEFONE = @TipoTelefone ")
                oCmd.Parameters.AddWithValue("@TipoTelefone", Filtro.TipoTelefone.Value)
            End If
            If Filtro.TipoTelefoneI IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.TIPO_TELEFONE >= @TipoTelefoneI ")
                oCmd.Parameters.AddWithValue("@TipoTelefoneI", Filtro.TipoTelefoneI.Value)
            End If
            If Filtro.TipoTelefoneF IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.TIPO_TELEFONE <= @TipoTelefoneF ")
                oCmd.Parameters.AddWithValue("@TipoTelefoneF", Filtro.TipoTelefoneF.Value)
            End If
            If Filtro.Bairro6 <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.BAIRRO6 LIKE @Bairro6 ")
                oCmd.Parameters.AddWithValue("@Bairro6", Filtro.Bairro6)
            End If
            If Filtro.Cidade6 <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.CIDADE6 LIKE @Cidade6 ")
                oCmd.Parameters.AddWithValue("@Cidade6", Filtro.Cidade6)
            End If
            If Filtro.CodHospital IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_HOSPITAL = @CodHospital ")
                oCmd.Parameters.AddWithValue("@CodHospital", Filtro.CodHospital.Value)
            End If
            ' CodSingular filters phones through their client: a phone matches when its
            ' COD_CLIENTE belongs to a CLIENTES row with that COD_SINGULAR. The alias C here is
            ' scoped to the subquery.
            If Filtro.CodSingular IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CLIENTE IN ( ")
                sb.Append(vbTab & "SELECT C.COD_CLIENTE ")
                sb.Append(vbTab & "FROM CLIENTES C ")
                sb.Append(vbTab & "WHERE C.COD_SINGULAR = @COD_SINGULAR) ")
                oCmd.Parameters.AddWithValue("@COD_SINGULAR", Filtro.CodSingular.Value)
            End If
            ' A comma-separated list of singular codes becomes one parameter per entry. For
            ' example, "3, 7" gives @CodSingularLista0 = 3 and @CodSingularLista1 = 7 inside IN
            ' (...).
            If Not String.IsNullOrEmpty(Filtro.sListaCodSingular) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append(vbTab & "P.COD_CLIENTE IN ( ")
                sb.Append(vbTab & "SELECT C.COD_CLIENTE ")
                sb.Append(vbTab & "FROM CLIENTES C ")
                sb.AppendFormat(" WHERE C.COD_SINGULAR IN ({0})) ", AdicionaParametrosLista(oCmd, "@CodSingularLista", Filtro.sListaCodSingular.Split(","c)))
            End If
        End If
    End Sub

    Private Shared Function AdicionaParametrosLista(oCmd As SqlCommand, sPrefixo As String, oValores As IEnumerable(Of String)) As String
        Dim oNomes As New List(Of String)
        For Each sValor As String In oValores
            ' A Nothing entry is treated as empty, and surrounding spaces are removed before the
            ' value is checked or bound.
            Dim s As String = If(sValor, String.Empty).Trim()
            If s.Length = 0 Then Continue For
            Dim sNome As String = sPrefixo & oNomes.Count.ToString()
            Dim n As Integer
            ' Integer-looking values are bound as Integer so they compare numerically with integer
            ' columns. Anything else is bound as text.
            If Integer.TryParse(s, n) Then
                oCmd.Parameters.AddWithValue(sNome, n)
            Else
                ' A value wrapped in single quotes is unwrapped and its doubled quotes are
                ' collapsed. For example, 'O''Neil' is bound as O'Neil, so a list written in
                ' SQL-literal style still binds the plain text.
                If s.Length >= 2 AndAlso s.StartsWith("'") AndAlso s.EndsWith("'") Then s = s.Substring(1, s.Length - 2).Replace("''", "'")
                oCmd.Parameters.AddWithValue(sNome, s)
            End If
            oNomes.Add(sNome)
        Next
        ' When every entry was blank, the literal NULL is returned so that the surrounding
        ' parentheses never end up empty, which would be invalid SQL.
        If oNomes.Count = 0 Then Return "NULL"
        Return String.Join(",", oNomes)
    End Function

    ''' <summary>
    ''' Returns the shared column list and FROM clause used by Carrega, CarregaArray and
    ''' CarregaCache. Its column names must match those that CarregaDR reads. It uses alias P for
    ''' MontaFiltros and has no WHERE, so a filter clause can follow directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT" & vbTab & "COD_BAIRRO ")
        sb.Append(vbTab & ",COD_CLIENTE ")
        sb.Append(vbTab & ",COD_EQUIPE ")
        sb.Append(vbTab & ",COD_FONE ")
        sb.Append(vbTab & ",COMPLEMENTO ")
        sb.Append(vbTab & ",DDD ")
        sb.Append(vbTab & ",DESCRICAO ")
        sb.Append(vbTab & ",ENDERECO ")
        sb.Append(vbTab & ",NUMERAL ")
        sb.Append(vbTab & ",NUMERO ")
        sb.Append(vbTab & ",TIPO_TELEFONE ")
        sb.Append(vbTab & ",BAIRRO6 ")
        sb.Append(vbTab & ",CIDADE6 ")
        sb.Append(vbTab & ",COD_HOSPITAL ")
        sb.Append("FROM" & vbTab & "TELEFONES P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies one reader row into obj's fields. A NULL becomes Nothing for the code and type fields
    ''' and String.Empty for the text fields. Salva turns empty text back into NULL, so a round trip
    ''' keeps empty and NULL equivalent. The reader must contain every column named here; otherwise
    ''' indexing by name throws.
    ''' </summary>
    Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOTelefone)
        If oDR("COD_BAIRRO") IsNot DBNull.Value Then obj._CodBairro = oDR("COD_BAIRRO") Else obj._CodBairro = Nothing
        If oDR("COD_CLIENTE") IsNot DBNull.Value Then obj._CodCliente = oDR("COD_CLIENTE") Else obj._CodCliente = String.Empty
        If oDR("COD_EQUIPE") IsNot DBNull.Value Then obj._CodEquipe = oDR("COD_EQUIPE") Else obj._CodEquipe = Nothing
        If oDR("COD_FONE") IsNot DBNull.Value Then obj._CodFone = oDR("COD_FONE") Else obj._CodFone = Nothing
        If oDR("COMPLEMENTO") IsNot DBNull.Value Then obj._Complemento = oDR("COMPLEMENTO") Else obj._Complemento = String.Empty
        If oDR("DDD") IsNot DBNull.Value Then obj._Ddd = oDR("DDD") Else obj._Ddd = String.Empty
        If oDR("DESCRICAO") IsNot DBNull.Value Then obj._Descricao = oDR("DESCRICAO") Else obj._Descricao = String.Empty
        If oDR("ENDERECO") IsNot DBNull.Value Then obj._Endereco = oDR("ENDERECO") Else obj._Endereco = String.Empty
        If oDR("NUMERAL") IsNot DBNull.Value Then obj._Numeral = oDR("NUMERAL") Else obj._Numeral = String.Empty
        If oDR("NUMERO") IsNot DBNull.Value Then obj._Numero = oDR("NUMERO") Else obj._Numero = String.Empty
        If oDR("TIPO_TELEFONE") IsNot DBNull.Value Then obj._TipoTelefone = oDR("TIPO_TELEFONE") Else obj._TipoTelefone = Nothing
        If oDR("CIDADE6") IsNot DBNull.Value Then obj._Cidade6 = oDR("CIDADE6") Else obj._Cidade6 = String.Empty
        If oDR("BAIRRO6") IsNot DBNull.Value Then obj._Bairro6 = oDR("BAIRRO6") Else obj._Bairro6 = String.Empty
        If oDR("COD_HOSPITAL") IsNot DBNull.Value Then obj._CodHospital = oDR("COD_HOSPITAL") Else obj._CodHospital = Nothing
    End Sub

    ''' <summary>
    ''' Inserts when obj._CodFone is Nothing; otherwise updates the row with that code. After an
    ''' insert, the new identity is written into obj._CodFone. fExternalTrans is True when the caller
    ''' passed Trans. In that case this method never commits, rolls back or releases anything.
    ''' Without Trans, a transaction is begun here and ends before the method returns.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTelefone, Optional ByVal Trans As Object = Nothing)

        ' Tracks whether this call owns the transaction. Only when it does are commit, rollback,
        ' dispose and connection release done here.
        Dim dbConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim exProd As ApplicationException = Nothing
        Dim bInsert As Boolean
        Dim fExternalTrans As Boolean

        If Trans Is Nothing Then
            fExternalTrans = False
            Try
                dbConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTELEFONESSingular")), ex)
            End Try
        Else
            fExternalTrans = True
            dbConn = Trans.Connection
        End If

        Try
            ' The method's own transaction covers both the write and the identity read after an
            ' insert, so they commit or roll back together.
            If (fExternalTrans = False) Then Trans = dbConn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = dbConn
                oCmd.Transaction = Trans
                sb = New StringBuilder

                With oCmd
                    ' A missing code selects the INSERT path. The column list and the value list
                    ' below must stay in the same order, because INSERT matches them by position.
                    If obj._CodFone Is Nothing Then
                        bInsert = True

                        sb.Append("INSERT INTO TELEFONES( ")
                        sb.Append(vbTab & "COD_BAIRRO ")
                        sb.Append(vbTab & ",COD_CLIENTE ")
                        sb.Append(vbTab & ",COD_EQUIPE ")
                        sb.Append(vbTab & ",COMPLEMENTO ")
                        sb.Append(vbTab & ",DDD ")
                        sb.Append(vbTab & ",DESCRICAO ")
                        sb.Append(vbTab & ",ENDERECO ")
                        sb.Append(vbTab & ",NUMERAL ")
                        sb.Append(vbTab & ",NUMERO ")
                        sb.Append(vbTab & ",TIPO_TELEFONE ")
                        sb.Append(vbTab & ",BAIRRO6 ")
                        sb.Append(vbTab & ",CIDADE6 ")
                        sb.Append(vbTab & ",COD_HOSPITAL ")
                        sb.Append(") VALUES ( ")
                        sb.Append(vbTab & "@COD_BAIRRO ")
                        sb.Append(vbTab & ",@COD_CLIENTE ")
                        sb.Append(vbTab & ",@COD_EQUIPE ")
                        sb.Append(vbTab & ",@COMPLEMENTO ")
                        sb.Append(vbTab & ",@DDD ")
                        sb.Append(vbTab & ",@DESCRICAO ")
                        sb.Append(vbTab & ",@ENDERECO ")
                        sb.Append(vbTab & ",@NUMERAL ")
                        sb.Append(vbTab & ",@NUMERO ")
                        sb.Append(vbTab & ",@TIPO_TELEFONE ")
                        sb.Append(vbTab & ",@BAIRRO6 ")
                        sb.Append(vbTab & ",@CIDADE6 ")
                        sb.Append(vbTab & ",@COD_HOSPITAL ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE TELEFONES SET ")
                        sb.Append(vbTab & "COD_BAIRRO = @COD_BAIRRO ")
                        sb.Append(vbTab & ",COD_CLIENTE = @COD_CLIENTE ")
                        sb.Append(vbTab & ",COD_EQUIPE = @COD_EQUIPE ")
                        sb.Append(vbTab & ",COMPLEMENTO = @COMPLEMENTO ")
                        sb.Append(vbTab & ",DDD = @DDD ")
                        sb.Append(vbTab & ",DESCRICAO = @DESCRICAO ")
                        sb.Append(vbTab & ",ENDERECO = @ENDERECO ")
                        sb.Append(vbTab & ",NUMERAL = @NUMERAL ")
                        sb.Append(vbTab & ",NUMERO = @NUMERO ")
                        sb.Append(vbTab & ",TIPO_TELEFONE = @TIPO_TELEFONE ")
                        sb.Append(vbTab & ",BAIRRO6 = @BAIRRO6 ")
                        sb.Append(vbTab & ",CIDADE6 = @CIDADE6 ")
                        sb.Append(vbTab & ",COD_HOSPITAL = @COD_HOSPITAL ")
                        sb.Append("WHERE" & vbTab & "COD_FONE = @COD_FONE ")
                        ' The key parameter is added only on the update path; the INSERT text does
                        ' not reference it.
                        .Parameters.AddWithValue("@COD_FONE", obj._CodFone.Value)
                    End If
                    ' From here each field becomes a parameter. A missing code or an empty text is
                    ' stored as NULL. The NULL parameters get an explicit SqlDbType because
                    ' DBNull.Value carries no type to infer from.
                    If obj._CodBairro IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
                    Else
                        .Parameters.Add("@COD_BAIRRO", SqlDbType.Int)
                        .Parameters("@COD_BAIRRO").Value = DBNull.Value
                    End If
                    ' An empty COD_CLIENTE is written as NULL, not as an empty string. CarregaDR
                    ' maps that NULL back to String.Empty on the next load.
                    If obj._CodCliente <> String.Empty Then
                        .Parameters.AddWithValue("@COD_CLIENTE", obj._CodCliente)
                    Else
                        .Parameters.Add("@COD_CLIENTE", SqlDbType.VarChar)
                        .Parameters("@COD_CLIENTE").Value = DBNull.Value
                    End If
                    If obj._CodEquipe IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
                    Else
                        .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                        .Parameters("@COD_EQUIPE").Value = DBNull.Value
                    End If
                    If obj._Complemento <> String.Empty Then
                        .Parameters.AddWithValue("@COMPLEMENTO", obj._Complemento)
                    Else
                        .Parameters.Add("@COMPLEMENTO", SqlDbType.VarChar)
                        .Parameters("@COMPLEMENTO").Value = DBNull.Value
                    End If
                    If obj._Ddd <> String.Empty Then
                        .Parameters.AddWithValue("@DDD", obj._Ddd)
                    Else
                        .Parameters.Add("@DDD", SqlDbType.VarChar)
                        .Parameters("@DDD").Value = DBNull.Value
                    End If
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If
                    If obj._Endereco <> String.Empty Then
                        .Parameters.AddWithValue("@ENDERECO", obj._Endereco)
                    Else
                        .Parameters.Add("@ENDERECO", SqlDbType.VarChar)
                        .Parameters("@ENDERECO").Value = DBNull.Value
                    End If
                    If obj._Numeral <> String.Empty Then
                        .Parameters.AddWithValue("@NUMERAL", obj._Numeral)
                    Else
                        .Parameters.Add("@NUMERAL", SqlDbType.VarChar)
                        .Parameters("@NUMERAL").Value = DBNull.Value
                    End If
                    If obj._Numero <> String.Empty Then
                        .Parameters.AddWithValue("@NUMERO", obj._Numero)
                    Else
                        .Parameters.Add("@NUMERO", SqlDbType.VarChar)
                        .Parameters("@NUMERO").Value = DBNull.Value
                    End If
                    If obj._TipoTelefone IsNot Nothing Then
                        .Parameters.AddWithValue("@TIPO_TELEFONE", obj._TipoTelefone.Value)
                    Else
                        .Parameters.Add("@TIPO_TELEFONE", SqlDbType.Int)
                        .Parameters("@TIPO_TELEFONE").Value = DBNull.Value
                    End If
                    If obj._Bairro6 <> String.Empty Then
                        .Parameters.AddWithValue("@BAIRRO6", obj._Bairro6)
                    Else
                        .Parameters.Add("@BAIRRO6", SqlDbType.VarChar)
                        .Parameters("@BAIRRO6").Value = DBNull.Value
                    End If
                    If obj._Cidade6 <> String.Empty Then
                        .Parameters.AddWithValue("@CIDADE6", obj._Cidade6)
                    Else
                        .Parameters.Add("@CIDADE6", SqlDbType.VarChar)
                        .Parameters("@CIDADE6").Value = DBNull.Value
                    End If
                    If obj._CodHospital IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value)
                    Else
                        .Parameters.Add("@COD_HOSPITAL", SqlDbType.Int)
                        .Parameters("@COD_HOSPITAL").Value = DBNull.Value
                    End If

                    .CommandText = sb.ToString()

                    ' No affected row means the UPDATE found no row with that code, and the error
                    ' is the "data changed" message. An owned transaction is rolled back here.
                    ' Exit Try then skips the identity read and the commit, the Finally runs, and
                    ' the stored exception is thrown after the Try block.
                    If .ExecuteNonQuery() = 0 Then
                        exProd = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTELEFONESSingular")))
                        If fExternalTrans = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Leaving the Try here lets the Using dispose the command before the
                        ' Finally block runs.
                        Exit Try
                    End If
                End With
                If bInsert Then
                    ' The insert parameters are cleared because the identity query uses none. It
                    ' runs on the same connection and transaction as the insert.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' The new key is copied into obj only after a successful insert. If the commit
                    ' then fails, the Finally below clears it again.
                    obj._CodFone = CInt(oCmd.ExecuteScalar())
                End If
            End Using
            If (fExternalTrans = False) Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Exit Try passes control to the Finally block. On success exProd is Nothing, so
            ' nothing is thrown afterwards.
            Exit Try
        Catch sqlex As SqlException
            ' The two duplicate-key error numbers give the "already registered" message. Every
            ' other SQL error gives the generic save-error message, with the original exception
            ' kept as the inner exception.
            If sqlex.Number = SQL_CHAVE_DUPLICADA Or sqlex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                exProd = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTELEFONESSingular"), String.Empty), sqlex)
            Else
                exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTELEFONESSingular")), sqlex)
            End If
            ' SqlTransaction.Connection is Nothing once a transaction has completed, so Rollback
            ' is attempted only while it is still pending. The transaction is disposed either way.
            If (fExternalTrans = False) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from the Catch still runs the Finally first, so the connection is released
            ' before the caller sees the error.
            Throw exProd
        Catch ex As Exception
            exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTELEFONESSingular")), ex)
            If (fExternalTrans = False) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw exProd
        Finally
            ' After a failed insert, the key is reset so obj again looks new. For example, if the
            ' commit fails after the identity was read, the next Salva inserts again instead of
            ' updating a row that was never committed.
            If bInsert AndAlso exProd IsNot Nothing Then obj._CodFone = Nothing
            ' An owned connection is released on every path, including the "data changed" exit and
            ' both Catch blocks.
            If fExternalTrans = False Then DBControl.ReleaseDBConnection(dbConn)
        End Try
        If exProd IsNot Nothing Then
            Throw exProd
        End If

    End Sub

    ''' <summary>
    ''' Deletes the TELEFONES row whose COD_FONE equals obj._CodFone, inside a transaction of its
    ''' own unless Trans is given. The affected-row count is not checked, so deleting a code that no
    ''' longer exists is not an error. If _CodFone holds no value, reading .Value throws and the
    ''' general Catch wraps that as a removal error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTelefone, Optional ByVal Trans As Object = Nothing)

        Dim dbConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim exProd As ApplicationException = Nothing
        Dim fExternalTrans As Boolean

        If Trans Is Nothing Then
            fExternalTrans = False
            Try
                dbConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTELEFONESSingular")), ex)
            End Try
        Else
            fExternalTrans = True
            dbConn = Trans.Connection
        End If

        Try

            ' As in Salva, a transaction is begun only when the caller did not pass one.
            If (fExternalTrans = False) Then Trans = dbConn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = dbConn
                oCmd.Transaction = Trans
                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM TELEFONES ")
                    sb.Append("WHERE" & vbTab & "COD_FONE = @COD_FONE ")
                    .Parameters.AddWithValue("@COD_FONE", obj._CodFone.Value)

                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()
                End With
            End Using
            If (fExternalTrans = False) Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sqlex As SqlException
            ' The dependency error number gives the "has dependent records" message; every other
            ' SQL error gives the generic removal message. An owned transaction is rolled back in
            ' both cases.
            If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                exProd = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTELEFONESSingular")), sqlex)
            Else
                exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTELEFONESSingular")), sqlex)
            End If
            If (fExternalTrans = False) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTELEFONESSingular")), ex)
            If (fExternalTrans = False) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike Salva, there is no Finally here. The Catches store the error, and the release and
        ' rethrow happen after the Try block, so the connection is released before the caller sees
        ' the exception.
        If fExternalTrans = False Then DBControl.ReleaseDBConnection(dbConn)
        If exProd IsNot Nothing Then Throw exProd

    End Sub


    ''' <summary>
    ''' Deletes one row by the given COD_FONE with the same transaction and error handling as
    ''' Remove, without needing a BOTelefone. UseDB chooses the database only when no Trans is
    ''' given. A code with no row is silently a no-op.
    ''' </summary>
    Public Shared Sub RemovePorCodFone(ByVal CodFone As Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim dbConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim exProd As ApplicationException = Nothing
        Dim fExternalTrans As Boolean

        If Trans Is Nothing Then
            fExternalTrans = False
            Try
                dbConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTELEFONESSingular")), ex)
            End Try
        Else
            fExternalTrans = True
            dbConn = Trans.Connection
        End If

        Try

            If (fExternalTrans = False) Then Trans = dbConn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = dbConn
                oCmd.Transaction = Trans
                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM TELEFONES ")
                    sb.Append("WHERE" & vbTab & "COD_FONE = @COD_FONE ")
                    .Parameters.AddWithValue("@COD_FONE", CodFone)

                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()
                End With
            End Using
            If (fExternalTrans = False) Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sqlex As SqlException
            If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                exProd = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTELEFONESSingular")), sqlex)
            Else
                exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTELEFONESSingular")), sqlex)
            End If
            If (fExternalTrans = False) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTELEFONESSingular")), ex)
            If (fExternalTrans = False) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        If fExternalTrans = False Then DBControl.ReleaseDBConnection(dbConn)
        If exProd IsNot Nothing Then Throw exProd

    End Sub

    ''' <summary>
    ''' Deletes every phone row of one client and returns how many rows were removed. For a client
    ''' with three phones it returns 3; for a client with none it returns 0. Under a caller's
    ''' transaction the count reflects rows that are not yet committed.
    ''' </summary>
    Public Shared Function RemovePorCodCliente(ByVal CodCliente As String, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer

        Dim dbConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim exProd As ApplicationException = Nothing
        Dim fExternalTrans As Boolean
        Dim nRet As Integer = 0

        If Trans Is Nothing Then
            fExternalTrans = False
            Try
                dbConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTELEFONESSingular")), ex)
            End Try
        Else
            fExternalTrans = True
            dbConn = Trans.Connection
        End If

        Try

            If (fExternalTrans = False) Then Trans = dbConn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = dbConn
                oCmd.Transaction = Trans
                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM TELEFONES ")
                    sb.Append("WHERE" & vbTab & "COD_CLIENTE = @COD_CLIENTE ")
                    .Parameters.AddWithValue("@COD_CLIENTE", CodCliente)

                    .CommandText = sb.ToString()
                    ' The count is captured before the commit. If the commit fails, the exception
                    ' is thrown, so the count is never returned for a delete that was rolled back.
                    nRet = .ExecuteNonQuery()
                End With
            End Using
            If (fExternalTrans = False) Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sqlex As SqlException
            If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                exProd = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTELEFONESSingular")), sqlex)
            Else
                exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTELEFONESSingular")), sqlex)
            End If
            If (fExternalTrans = False) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTELEFONESSingular")), ex)
            If (fExternalTrans = False) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        If fExternalTrans = False Then DBControl.ReleaseDBConnection(dbConn)
        If exProd IsNot Nothing Then Throw exProd
        Return nRet

    End Function

    ''' <summary>
    ''' Returns a DataTable of TELEFONES rows that pass Filtro, together with the client name and
    ''' readable bairro and city names. Without Trans it always uses eDatabases.Producao.
    ''' </summary>
    Public Shared Function CarregaDT(Filtro As FiltroTelefone, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable

        Dim dbConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim exProd As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oDT As New DataTable

        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTELEFONESPlural")), ex)
            End Try
        Else
            dbConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString())

                sb.Append("P.COD_FONE, ")
                sb.Append("P.COD_CLIENTE, ")
                sb.Append("P.TIPO_TELEFONE, ")
                sb.Append("P.DDD, ")
                sb.Append("P.NUMERO, ")
                sb.Append("P.ENDERECO, ")
                sb.Append("P.NUMERAL, ")
                sb.Append("P.COMPLEMENTO, ")
                sb.Append("P.COD_BAIRRO, ")
                ' The bairro name comes from BAIRROS when COD_BAIRRO resolves. Otherwise the
                ' free-text BAIRRO6 is used, so a row with no COD_BAIRRO shows its stored text.
                sb.Append("ISNULL((SELECT NOME FROM BAIRROS WHERE COD_BAIRRO = P.COD_BAIRRO), BAIRRO6) AS BAIRRO, ")
                ' The city is found through the row's bairro, falling back to the free-text
                ' CIDADE6 when there is no bairro or the bairro has no city.
                sb.Append("ISNULL((SELECT NOME FROM CIDADES WHERE COD_CIDADE = (SELECT COD_CIDADE FROM BAIRROS WHERE COD_BAIRRO = P.COD_BAIRRO)), CIDADE6) AS CIDADE, ")
                sb.Append("P.DESCRICAO, ")
                sb.Append("C.NOME as CLIENTE ")
                sb.Append(vbTab & ", P.BAIRRO6 ")
                sb.Append(vbTab & ", P.CIDADE6 ")
                sb.Append(" , P.COD_HOSPITAL ")
                ' READPAST makes the query skip rows that are locked by other transactions instead
                ' of waiting for them, so rows being written at that moment can be missing from
                ' the result.
                sb.Append("FROM" & vbTab & "TELEFONES P WITH(READPAST) LEFT OUTER JOIN ")
                sb.Append("     CLIENTES C WITH(READPAST) ON P.COD_CLIENTE=C.COD_CLIENTE ")

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' Column 2 is P.COD_CLIENTE, so rows come back in descending client order and rows
                ' of one client are grouped together.
                sb.Append("ORDER BY 2 DESC ")
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = dbConn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDT = New DataTable
                Dim oTA As New SqlDataAdapter(oCmd)
                oTA.Fill(oDT)
                oTA.Dispose()
            End Using

        Catch ex As Exception
            exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTELEFONESSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)

        If exProd IsNot Nothing Then
            Throw exProd
        Else
            Return oDT
        End If

    End Function

    ''' <summary>
    ''' Runs the same query as CarregaDT but returns one BOTelefone per row, filled by the
    ''' CarregaLista reader overload. The joined BAIRRO, CIDADE and CLIENTE columns are fetched but
    ''' not copied into the objects.
    ''' </summary>
    Public Shared Function CarregaLista(Filtro As FiltroTelefone, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As List(Of BOTelefone)

        Dim dbConn As SqlConnection = Nothing
        Dim oLista As New List(Of BOTelefone)
        Dim sb As StringBuilder
        Dim exProd As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oDR As SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTELEFONESPlural")), ex)
            End Try
        Else
            dbConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString())

                sb.Append("P.COD_FONE, ")
                sb.Append("P.COD_CLIENTE, ")
                sb.Append("P.TIPO_TELEFONE, ")
                sb.Append("P.DDD, ")
                sb.Append("P.NUMERO, ")
                sb.Append("P.ENDERECO, ")
                sb.Append("P.NUMERAL, ")
                sb.Append("P.COMPLEMENTO, ")
                sb.Append("P.COD_BAIRRO, ")
                sb.Append("ISNULL((SELECT NOME FROM BAIRROS WHERE COD_BAIRRO = P.COD_BAIRRO), BAIRRO6) AS BAIRRO, ")
                sb.Append("ISNULL((SELECT NOME FROM CIDADES WHERE COD_CIDADE = (SELECT COD_CIDADE FROM BAIRROS WHERE COD_BAIRRO = P.COD_BAIRRO)), CIDADE6) AS CIDADE, ")
                sb.Append("P.DESCRICAO, ")
                sb.Append("C.NOME as CLIENTE ")
                sb.Append(vbTab & ",BAIRRO6 ")
                sb.Append(vbTab & ",CIDADE6 ")
                sb.Append(" , P.COD_HOSPITAL ")
                sb.Append("FROM" & vbTab & "TELEFONES P WITH(READPAST) LEFT OUTER JOIN ")
                sb.Append("     CLIENTES C WITH(READPAST) ON P.COD_CLIENTE=C.COD_CLIENTE ")

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                sb.Append("ORDER BY 2 DESC ")
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = dbConn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader()
                Do While oDR.Read
                    Dim obj As New BOTelefone()
                    ' This overload resolves to the reader-mapping CarregaLista sub below, not to
                    ' this function, because its arguments are a reader and an object.
                    CarregaLista(oDR, obj)
                    oLista.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTELEFONESSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)

        If exProd IsNot Nothing Then
            Throw exProd
        Else
            Return oLista
        End If

    End Function

    ''' <summary>
    ''' Maps a row from the CarregaLista query the same way CarregaDR does. It does not touch
    ''' _CodEquipe, because that query does not select COD_EQUIPE, so the field keeps whatever value
    ''' a new BOTelefone starts with.
    ''' </summary>
    Protected Shared Sub CarregaLista(oDR As SqlDataReader, ByRef obj As BOTelefone)
        If oDR("COD_BAIRRO") IsNot DBNull.Value Then obj._CodBairro = oDR("COD_BAIRRO") Else obj._CodBairro = Nothing
        If oDR("COD_CLIENTE") IsNot DBNull.Value Then obj._CodCliente = oDR("COD_CLIENTE") Else obj._CodCliente = String.Empty
        If oDR("COD_FONE") IsNot DBNull.Value Then obj._CodFone = oDR("COD_FONE") Else obj._CodFone = Nothing
        If oDR("COMPLEMENTO") IsNot DBNull.Value Then obj._Complemento = oDR("COMPLEMENTO") Else obj._Complemento = String.Empty
        If oDR("DDD") IsNot DBNull.Value Then obj._Ddd = oDR("DDD") Else obj._Ddd = String.Empty
        If oDR("DESCRICAO") IsNot DBNull.Value Then obj._Descricao = oDR("DESCRICAO") Else obj._Descricao = String.Empty
        If oDR("ENDERECO") IsNot DBNull.Value Then obj._Endereco = oDR("ENDERECO") Else obj._Endereco = String.Empty
        If oDR("NUMERAL") IsNot DBNull.Value Then obj._Numeral = oDR("NUMERAL") Else obj._Numeral = String.Empty
        If oDR("NUMERO") IsNot DBNull.Value Then obj._Numero = oDR("NUMERO") Else obj._Numero = String.Empty
        If oDR("TIPO_TELEFONE") IsNot DBNull.Value Then obj._TipoTelefone = oDR("TIPO_TELEFONE") Else obj._TipoTelefone = Nothing
        If oDR("CIDADE6") IsNot DBNull.Value Then obj._Cidade6 = oDR("CIDADE6") Else obj._Cidade6 = String.Empty
        If oDR("BAIRRO6") IsNot DBNull.Value Then obj._Bairro6 = oDR("BAIRRO6") Else obj._Bairro6 = String.Empty
        If oDR("COD_HOSPITAL") IsNot DBNull.Value Then obj._CodHospital = oDR("COD_HOSPITAL") Else obj._CodHospital = Nothing
    End Sub

    ''' <summary>
    ''' Same query and filters as CarregaDT, differing only in the sort order.
    ''' </summary>
    Public Shared Function CarregaDTDuplos(Filtro As FiltroTelefone, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable

        Dim dbConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim exProd As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oDT As New DataTable

        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTELEFONESPlural")), ex)
            End Try
        Else
            dbConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString())

                sb.Append("P.COD_FONE, ")
                sb.Append("P.COD_CLIENTE, ")
                sb.Append("P.TIPO_TELEFONE, ")
                sb.Append("P.DDD, ")
                sb.Append("P.NUMERO, ")
                sb.Append("P.ENDERECO, ")
                sb.Append("P.NUMERAL, ")
                sb.Append("P.COMPLEMENTO, ")
                sb.Append("P.COD_BAIRRO, ")
                sb.Append("ISNULL((SELECT NOME FROM BAIRROS WHERE COD_BAIRRO = P.COD_BAIRRO), BAIRRO6) AS BAIRRO, ")
                sb.Append("ISNULL((SELECT NOME FROM CIDADES WHERE COD_CIDADE = (SELECT COD_CIDADE FROM BAIRROS WHERE COD_BAIRRO = P.COD_BAIRRO)), CIDADE6) AS CIDADE, ")
                sb.Append("P.DESCRICAO, ")
                sb.Append("C.NOME as CLIENTE ")
                sb.Append(vbTab & ", P.BAIRRO6 ")
                sb.Append(vbTab & ", P.CIDADE6 ")
                sb.Append(" , P.COD_HOSPITAL ")
                sb.Append("FROM" & vbTab & "TELEFONES P WITH(READPAST) LEFT OUTER JOIN ")
                sb.Append("     CLIENTES C WITH(READPAST) ON P.COD_CLIENTE=C.COD_CLIENTE ")

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' DESC applies only to column 5. Rows are sorted by COD_CLIENTE ascending and,
                ' within each client, by NUMERO descending, so a client's numbers sit next to each
                ' other.
                sb.Append("ORDER BY 2, 5 DESC ")
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = dbConn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDT = New DataTable
                Dim oTA As New SqlDataAdapter(oCmd)
                oTA.Fill(oDT)
                oTA.Dispose()
            End Using

        Catch ex As Exception
            exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTELEFONESSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)

        If exProd IsNot Nothing Then
            Throw exProd
        Else
            Return oDT
        End If

    End Function

    ''' <summary>
    ''' Looks up who owns a phone number by searching for Filtro.Ddd and Filtro.Numero across
    ''' several sources in one UNION ALL: client phones in TELEFONES, hospital phones, support
    ''' services, team cellphones, team phone rows, and people's landlines and mobiles. nMaxReg and
    ''' the other Filtro fields are not used. The column meanings come from the first SELECT. Later
    ''' branches line up by position, so their own aliases do not matter.
    ''' </summary>
    Public Shared Function CarregaDTTodos(Filtro As FiltroTelefone, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable

        Dim dbConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim exProd As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim oDT As New DataTable

        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTELEFONESPlural")), ex)
            End Try
        Else
            dbConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder

                ' The TOP 10 applies only to this first SELECT, the client phones that are not
                ' attached to a hospital or a team. The other branches are not limited.
                sb.Append(vbTab & "SELECT TOP 10  p.cod_fone," & vbTab & vbTab)
                sb.Append(vbTab & "               p.cod_cliente," & vbTab & vbTab)
                sb.Append(vbTab & "               p.tipo_telefone," & vbTab & vbTab)
                sb.Append(vbTab & "               p.ddd," & vbTab & vbTab)
                sb.Append(vbTab & "               p.numero," & vbTab & vbTab)
                sb.Append(vbTab & "               Upper(p.endereco) AS endereco," & vbTab & vbTab)
                sb.Append(vbTab & "               p.numeral," & vbTab & vbTab)
                sb.Append(vbTab & "               p.complemento," & vbTab & vbTab)
                sb.Append(vbTab & "               p.cod_bairro," & vbTab & vbTab)
                sb.Append(vbTab & "               Isnull((SELECT nome" & vbTab & vbTab)
                sb.Append(vbTab & "                       FROM   cidades" & vbTab & vbTab)
                sb.Append(vbTab & "                       WHERE  cod_cidade = (SELECT cod_cidade" & vbTab & vbTab)
                sb.Append(vbTab & "                                            FROM   bairros" & vbTab & vbTab)
                sb.Append(vbTab & "                                            WHERE  cod_bairro = p.cod_bairro))," & vbTab & vbTab)
                sb.Append(vbTab & "                      cidade6) AS cidade," & vbTab & vbTab)
                sb.Append(vbTab & "               Isnull((SELECT nome" & vbTab & vbTab)
                sb.Append(vbTab & "                       FROM   bairros" & vbTab & vbTab)
                sb.Append(vbTab & "                       WHERE  cod_bairro = p.cod_bairro),bairro6) AS bairro," & vbTab & vbTab)
                sb.Append(vbTab & "               Upper(p.descricao) AS descricao," & vbTab & vbTab)
                sb.Append(vbTab & "               c.nome AS cliente," & vbTab & vbTab)
                sb.Append(vbTab & "               p.cod_hospital" & vbTab & vbTab)
                sb.Append(vbTab & "FROM    telefones p WITH (readpast)" & vbTab & vbTab)
                sb.Append("         LEFT OUTER JOIN clientes c WITH (readpast) ON p.cod_cliente = c.cod_cliente" & vbTab & vbTab)
                sb.Append(vbTab & "WHERE  p.ddd = @Ddd" & vbTab & vbTab)
                sb.Append(vbTab & "       AND p.numero = @Numero" & vbTab & vbTab)
                sb.Append(" and p.COD_HOSPITAL is null ")
                sb.Append(" and p.COD_EQUIPE is null ")
                sb.Append(vbTab & vbTab & "   union all" & vbTab)
                sb.Append(vbTab & vbTab & vbTab)
                ' Hospital rows have a NULL cod_fone and carry their key in cod_hospital. Every
                ' branch after the first reports tipo_telefone as the integer 2.
                sb.Append(vbTab & vbTab & "   SELECT NULL AS cod_fone," & vbTab)
                sb.Append(vbTab & "       '' AS cod_cliente," & vbTab & vbTab)
                sb.Append(vbTab & "       Cast('2' AS INT) AS tipo_telefone," & vbTab & vbTab)
                sb.Append(vbTab & "       ddd," & vbTab & vbTab)
                sb.Append(vbTab & "       numero," & vbTab & vbTab)
                sb.Append(vbTab & "       Upper(h.endereco) AS endereco," & vbTab & vbTab)
                sb.Append(vbTab & "       h.numeral," & vbTab & vbTab)
                sb.Append(vbTab & "       '' AS complemento," & vbTab & vbTab)
                sb.Append(vbTab & "       h.cod_bairro," & vbTab & vbTab)
                sb.Append(vbTab & "       Isnull(c.nome,'') AS cidade," & vbTab & vbTab)
                sb.Append(vbTab & "       Isnull(b.nome,'') AS bairro," & vbTab & vbTab)
                sb.Append(vbTab & "       Upper(h.nome) AS descricao," & vbTab & vbTab)
                sb.Append(vbTab & "       NULL," & vbTab & vbTab)
                sb.Append(vbTab & "       h.cod_hospital AS cod_hospital" & vbTab & vbTab)
                sb.Append(vbTab & "FROM   hospitais h WITH (readpast) ")
                sb.Append(vbTab & "       LEFT OUTER JOIN bairros b WITH (readpast) ON h.cod_bairro = b.cod_bairro" & vbTab & vbTab)
                sb.Append(vbTab & "       LEFT OUTER JOIN cidades c WITH (readpast) ON b.cod_cidade = c.cod_cidade" & vbTab & vbTab)
                sb.Append(vbTab & "       INNER JOIN telefones t WITH (readpast) ON t.cod_hospital = h.cod_hospital" & vbTab & vbTab)
                sb.Append(vbTab & "WHERE  t.ddd = @Ddd" & vbTab & vbTab)
                sb.Append(vbTab & "       AND t.numero = @Numero" & vbTab & vbTab)
                sb.Append(vbTab & "union all" & vbTab & vbTab)
                ' For support services, cod_fone holds the service code. The branches below
                ' likewise put a team or person code in that column, so its meaning depends on
                ' which branch produced the row.
                sb.Append(vbTab & "SELECT sa.cod_servico AS cod_fone," & vbTab & vbTab)
                sb.Append(vbTab & "       '' AS cod_cliente," & vbTab & vbTab)
                sb.Append(vbTab & "       Cast('2' AS INT) AS tipo_telefone," & vbTab & vbTab)
                ' The single stored phone is split by position: the first two characters become
                ' ddd and the next ten become numero. For example, '1155512345' gives ddd '11' and
                ' numero '55512345'.
                sb.Append(vbTab & "       Substring(sa.telefone,1,2) AS ddd," & vbTab & vbTab)
                sb.Append(vbTab & "       Substring(sa.telefone,3,10) AS numero," & vbTab & vbTab)
                sb.Append(vbTab & "       Upper(sa.endereco) AS endereco," & vbTab & vbTab)
                sb.Append(vbTab & "       sa.numeral," & vbTab & vbTab)
                sb.Append(vbTab & "       '' AS complemento," & vbTab & vbTab)
                sb.Append(vbTab & "       sa.cod_bairro," & vbTab & vbTab)
                sb.Append(vbTab & "       Isnull(c.nome,'') AS cidade," & vbTab & vbTab)
                sb.Append(vbTab & "       Isnull(b.nome,'') AS bairro," & vbTab & vbTab)
                sb.Append(vbTab & "       Upper(sa.nome) AS descricao," & vbTab & vbTab)
                sb.Append(vbTab & "       NULL, ")
                sb.Append(vbTab & "       NULL ")
                sb.Append(vbTab & "FROM   servicos_apoio sa" & vbTab & vbTab)
                sb.Append(vbTab & "       LEFT OUTER JOIN bairros b ON sa.cod_bairro = b.cod_bairro" & vbTab & vbTab)
                sb.Append(vbTab & "       LEFT OUTER JOIN cidades c ON b.cod_cidade = c.cod_cidade" & vbTab & vbTab)
                sb.Append(vbTab & "WHERE  sa.telefone IS NOT NULL " & vbTab & vbTab)
                ' Services, team cellphones and people are matched with a contains pattern on
                ' Numero alone, and @Ddd is ignored. For example, Numero '5551234' matches a
                ' stored '115551234'. An empty Numero gives '%%' and matches every non-null phone
                ' in these branches.
                sb.Append(vbTab & "       AND sa.telefone LIKE  '%' + @Numero + '%'" & vbTab & vbTab)
                sb.Append(vbTab & vbTab & "   union all" & vbTab)
                sb.Append(vbTab & "SELECT E.COD_EQUIPE AS COD_FONE," & vbTab & vbTab)
                sb.Append(vbTab & "       '' AS cod_cliente," & vbTab & vbTab)
                sb.Append(vbTab & "       Cast('2' AS INT) AS tipo_telefone," & vbTab & vbTab)
                sb.Append(vbTab & "       Substring(E.CELLPHONE,1,2) AS ddd," & vbTab & vbTab)
                sb.Append(vbTab & "       Substring(E.CELLPHONE,3,10) AS numero," & vbTab & vbTab)
                sb.Append(vbTab & "       null AS endereco," & vbTab & vbTab)
                sb.Append(vbTab & "       null," & vbTab & vbTab)
                sb.Append(vbTab & "       '' AS complemento," & vbTab & vbTab)
                sb.Append(vbTab & "       null as cod_bairro," & vbTab & vbTab)
                ' These two NULLs fill the bairro and city positions, in whatever order they are
                ' labelled here, so the column count matches the first SELECT.
                sb.Append(vbTab & "       null AS bairro," & vbTab & vbTab)
                sb.Append(vbTab & "       null AS cidade," & vbTab & vbTab)
                sb.Append(vbTab & "       Upper(e.nome) AS descricao," & vbTab & vbTab)
                sb.Append(vbTab & "       NULL," & vbTab & vbTab)
                sb.Append(vbTab & "       NULL" & vbTab & vbTab)
                sb.Append(vbTab & "FROM   EQUIPES E ")
                sb.Append(vbTab & "WHERE  E.CELLPHONE IS NOT NULL " & vbTab & vbTab)
                sb.Append(vbTab & "       AND E.CELLPHONE LIKE  '%' + @Numero + '%'" & vbTab & vbTab)
                sb.Append(vbTab & vbTab & "   union all" & vbTab)
                sb.Append(vbTab & vbTab & vbTab)
                sb.Append(vbTab & vbTab & "   SELECT t.cod_fone AS cod_fone," & vbTab)
                sb.Append(vbTab & "       '' AS cod_cliente," & vbTab & vbTab)
                sb.Append(vbTab & "       Cast('2' AS INT) AS tipo_telefone," & vbTab & vbTab)
                sb.Append(vbTab & "       t.ddd," & vbTab & vbTab)
                sb.Append(vbTab & "       t.numero," & vbTab & vbTab)
                sb.Append(vbTab & "       NULL ," & vbTab & vbTab)
                sb.Append(vbTab & "       NULL," & vbTab & vbTab)
                sb.Append(vbTab & "       '' AS complemento," & vbTab & vbTab)
                sb.Append(vbTab & "       null ," & vbTab & vbTab)
                sb.Append(vbTab & "       null ," & vbTab & vbTab)
                sb.Append(vbTab & "       null," & vbTab & vbTab)
                sb.Append(vbTab & "       Upper(e.nome) AS descricao," & vbTab & vbTab)
                sb.Append(vbTab & "       NULL," & vbTab & vbTab)
                sb.Append(vbTab & "       NULL AS cod_hospital" & vbTab & vbTab)
                sb.Append(vbTab & "FROM   equipes e WITH (readpast) ")
                sb.Append(vbTab & "       INNER JOIN telefones t WITH (readpast) ON t.cod_equipe = e.cod_equipe" & vbTab & vbTab)
                ' Rows from TELEFONES must match both DDD and number exactly, unlike the contains
                ' matches used for the single-column phones.
                sb.Append(vbTab & "WHERE  t.ddd = @Ddd" & vbTab & vbTab)
                sb.Append(vbTab & "       AND t.numero = @Numero" & vbTab & vbTab)
                sb.Append(vbTab & vbTab & "   union all" & vbTab)
                sb.Append(vbTab & vbTab & "   SELECT PE.COD_PESSOA AS COD_FONE," & vbTab)
                sb.Append(vbTab & "       '' AS cod_cliente," & vbTab & vbTab)
                sb.Append(vbTab & "       Cast('2' AS INT) AS tipo_telefone," & vbTab & vbTab)
                sb.Append(vbTab & "       Substring(PE.telefone,1,2) AS ddd," & vbTab & vbTab)
                sb.Append(vbTab & "       Substring(PE.telefone,3,10) AS numero," & vbTab & vbTab)
                sb.Append(vbTab & "       Upper(PE.endereco) AS endereco," & vbTab & vbTab)
                sb.Append(vbTab & "       PE.numeral," & vbTab & vbTab)
                sb.Append(vbTab & "       '' AS complemento," & vbTab & vbTab)
                sb.Append(vbTab & "       PE.cod_bairro," & vbTab & vbTab)
                sb.Append(vbTab & "       Isnull(c.nome,'') AS cidade," & vbTab & vbTab)
                sb.Append(vbTab & "       Isnull(b.nome,'') AS bairro," & vbTab & vbTab)
                sb.Append(vbTab & "       Upper(PE.nome) AS descricao," & vbTab & vbTab)
                sb.Append(vbTab & "       NULL," & vbTab & vbTab)
                sb.Append(vbTab & "       NULL" & vbTab & vbTab)
                sb.Append(vbTab & "FROM   PESSOAS PE" & vbTab & vbTab)
                sb.Append(vbTab & "       LEFT OUTER JOIN BAIRROS B ON PE.COD_BAIRRO = B.COD_BAIRRO" & vbTab & vbTab)
                sb.Append(vbTab & "       LEFT OUTER JOIN CIDADES C ON B.COD_CIDADE = C.COD_CIDADE" & vbTab & vbTab)
                sb.Append(vbTab & "WHERE  PE.telefone IS NOT NULL " & vbTab & vbTab)
                sb.Append(vbTab & "       AND PE.telefone LIKE  '%' + @Numero + '%'" & vbTab & vbTab)
                sb.Append(vbTab & "union all" & vbTab & vbTab)
                sb.Append(vbTab & "SELECT pe.cod_pessoa AS cod_fone," & vbTab & vbTab)
                sb.Append(vbTab & "       '' AS cod_cliente," & vbTab & vbTab)
                sb.Append(vbTab & "       Cast('2' AS INT) AS tipo_telefone," & vbTab & vbTab)
                sb.Append(vbTab & "       Substring(pe.celular,1,2) AS ddd," & vbTab & vbTab)
                sb.Append(vbTab & "       Substring(pe.celular,3,10) AS numero," & vbTab & vbTab)
                sb.Append(vbTab & "       Upper(pe.endereco) AS endereco," & vbTab & vbTab)
                sb.Append(vbTab & "       pe.numeral," & vbTab & vbTab)
                sb.Append(vbTab & "       '' AS complemento," & vbTab & vbTab)
                sb.Append(vbTab & "       pe.cod_bairro," & vbTab & vbTab)
                sb.Append(vbTab & "       Isnull(c.nome,'') AS cidade," & vbTab & vbTab)
                sb.Append(vbTab & "       Isnull(b.nome,'') AS bairro," & vbTab & vbTab)
                sb.Append(vbTab & "       Upper(pe.nome) AS descricao," & vbTab & vbTab)
                sb.Append(vbTab & "       NULL," & vbTab & vbTab)
                sb.Append(vbTab & "       NULL" & vbTab & vbTab)
                sb.Append(vbTab & "FROM   pessoas pe" & vbTab & vbTab)
                sb.Append(vbTab & "       LEFT OUTER JOIN bairros b" & vbTab & vbTab)
                sb.Append(vbTab & "         ON pe.cod_bairro = b.cod_bairro" & vbTab & vbTab)
                sb.Append(vbTab & "       LEFT OUTER JOIN cidades c" & vbTab & vbTab)
                sb.Append(vbTab & "         ON b.cod_cidade = c.cod_cidade" & vbTab & vbTab)
                sb.Append(vbTab & "WHERE  pe.celular IS NOT NULL " & vbTab & vbTab)
                sb.Append(vbTab & "       AND pe.celular LIKE '%' + @Numero + '%'" & vbTab & vbTab)

                ' A Nothing Ddd or Numero is bound as an empty string. Filtro itself is
                ' dereferenced here, so a Nothing Filtro ends in the wrapped load error.
                oCmd.Parameters.AddWithValue("@Ddd", If(Filtro.Ddd, String.Empty))
                oCmd.Parameters.AddWithValue("@Numero", If(Filtro.Numero, String.Empty))

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = dbConn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                Dim oTA As New SqlDataAdapter(oCmd)
                oTA.Fill(oDT)
                oTA.Dispose()
            End Using

        Catch ex As Exception
            exProd = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTELEFONESSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)

        If exProd IsNot Nothing Then
            Throw exProd
        Else
            Return oDT
        End If

    End Function

    ''' <summary>
    ''' Returns every TELEFONES row that passes Filtro as a BOTelefone array, mapped by CarregaDR,
    ''' in no guaranteed order. UseDB chooses the database only when no Trans is given. The error
    ''' messages here are fixed texts, not formatted ones.
    ''' </summary>
    Public Shared Function CarregaArray(Filtro As FiltroTelefone, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTelefone()

        Dim dbConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim exProd As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oAL As New ArrayList

        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("Tipo Cliente: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            dbConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' Replace changes every "SELECT" in the builder. It runs before MontaFiltros,
                    ' when the builder holds only the single SELECT from SqlSelect, so the
                    ' subquery SELECTs added by the filters are not affected. Moving it after
                    ' MontaFiltros would put TOP inside those subqueries too.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = dbConn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader()
                Do While oDR.Read
                    Dim obj As New BOTelefone()
                    CarregaDR(oDR, obj)
                    oAL.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            exProd = New ApplicationException("Erro durante a carga do array de Telefone. ", ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)

        If exProd IsNot Nothing Then
            Throw exProd
        Else
            ' The ArrayList is converted with the element type BOTelefone, so the array returned
            ' is typed. An empty result gives an empty array, not Nothing.
            Return oAL.ToArray(GetType(BOTelefone))
        End If

    End Function

    ''' <summary>
    ''' Loads TELEFONES rows through SqlSelect and CarregaDR into a list: all rows when Filtro is
    ''' Nothing, or only those passing it. UseDB chooses the database only when no Trans is given.
    ''' Failures are wrapped with the same fixed message that CarregaArray uses.
    ''' </summary>
    Public Shared Function CarregaCache(Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional Filtro As FiltroTelefone = Nothing) As List(Of BOTelefone)

        Dim dbConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim exProd As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim obj As BOTelefone
        Dim oLista As New List(Of BOTelefone)

        If Trans Is Nothing Then
            Try
                dbConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("Tipo Cliente: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            dbConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())

                If Filtro IsNot Nothing Then
                    ' The literal False starts the WHERE-tracking state. SqlSelect contains no
                    ' WHERE, so the first condition MontaFiltros adds opens the clause.
                    MontaFiltros(Filtro, sb, oCmd, False)
                End If

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = dbConn

                If Trans IsNot Nothing Then oCmd.Transaction = Trans

                oDR = oCmd.ExecuteReader()
                Do While oDR.Read
                    obj = New BOTelefone()
                    CarregaDR(oDR, obj)
                    oLista.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            exProd = New ApplicationException("Erro durante a carga do array de Telefone. ", ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(dbConn)

        If exProd IsNot Nothing Then
            Throw exProd
        End If
        ' The list is returned only when no error was stored. Otherwise the exception above is
        ' thrown after the connection has been released.
        Return oLista

    End Function

End Class
