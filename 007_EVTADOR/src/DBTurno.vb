' Reads and writes rows of the TURNOS table through ADO.NET SqlClient, turning each row into a
' BOTurno object or a list item and back. Reads start from the text built by SqlSelect.
' MontaFiltros then adds WHERE conditions as named parameters, a SqlDataReader runs the query, and
' CarregaDR copies each row into a BOTurno. Salva and Remove send INSERT, UPDATE and DELETE
' statements. A method given a transaction reuses its connection and leaves commit, rollback and
' release to the caller; otherwise it opens a connection through DBControl, and the write methods
' also begin and end their own transaction. Failures are wrapped in ApplicationException with a
' message from ML, and updates depend on the TSTAMP value that a read or an earlier Salva stored
' in the object.
Imports System.Data.SqlClient
Imports SAPHPBO
Imports SyleNia
Imports TeldeRex

''' <summary>
''' Has only shared members, so callers use it without an instance; it writes the underscore fields
''' of BOTurno such as _CodTurno and _Tstamp directly.
''' </summary>
Public Class DBTurno

    Friend BOTurno As Object

    ''' <summary>
    ''' Loads the first row matching Filtros into ObjToLoad, which is passed late-bound as Object
    ''' and whose CurrentDB picks the database. When nothing matches, the object keeps its old
    ''' values and True is still returned. Only an exception signals failure, so a caller that needs
    ''' to know whether a row was found must inspect the object. With Filtros Nothing no WHERE is
    ''' added and the first row the server returns is used.
    ''' </summary>
    Public Shared Function Carrega(ByRef ObjToLoad As Object, ByVal Filtros As FiltroTurno) As Boolean

        'Abre Conexao
        Dim cn As SqlClient.SqlConnection = Nothing

        Dim sql As System.Text.StringBuilder
        ' MyEX holds a failure until the connection has been released, and is thrown only after
        ' that.
        Dim MyEX As System.ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing

        Try
            ' CurrentDB is read late-bound and cast to eDatabases. A connection failure is thrown
            ' at once because there is nothing to release yet.
            cn = DBControl.GetDBConnection(CType(ObjToLoad.CurrentDB, eDatabases))
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOSSingular")), ex)
        End Try

        Try

            sql = New System.Text.StringBuilder

            sql.Append(SqlSelect)

            Using oCmd As New SqlClient.SqlCommand(sql.ToString, cn)

                ' The literal False is passed to the ByRef parameter as a temporary, so the first
                ' active filter opens the WHERE clause. CommandText is assigned again on the next
                ' line because the constructor took the text as it was before the filters were
                ' appended.
                MontaFiltros(Filtros, sql, oCmd, bWhere:=False)
                oCmd.CommandText = sql.ToString

                dr = oCmd.ExecuteReader

                ' Only one row is read even when several match. SqlSelect has no ORDER BY, so
                ' which of the matching rows comes first is up to the server.
                If dr.Read Then
                    CarregaDR(dr, ObjToLoad)
                End If

                dr.Close()

            End Using

        Catch ex As Exception
            ' Closes a reader that the failure left open. The error goes into MyEX instead of
            ' being thrown so that ReleaseDBConnection below still runs.
            DBControl.FechaDataReader(dr)
            MyEX = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTURNOSSingular")), ex)
        End Try

        DBControl.ReleaseDBConnection(cn)

        If Not MyEX Is Nothing Then
            Throw MyEX
        End If

        Return True

    End Function

    ''' <summary>
    ''' Loads the turno whose COD_TURNO equals CodTurno into obj. Returns True when the row exists
    ''' and False when it does not; in the False case obj keeps its previous values. With Trans
    ''' given, the query runs inside that transaction on its connection, so it sees rows the caller
    ''' has written but not committed, and the connection stays open for the caller.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTurno, ByVal CodTurno As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        'Abre Conexao
        Dim cn As SqlClient.SqlConnection = Nothing

        Dim sql As System.Text.StringBuilder
        Dim MyEX As System.ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bFound As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOSSingular")), ex)
            End Try
        Else
            ' Trans is late-bound; its Connection is used here but never released by this method.
            cn = Trans.Connection
        End If

        Try

            sql = New System.Text.StringBuilder

            sql.Append(SqlSelect)
            ' SqlSelect ends just after its FROM clause, so the WHERE is appended directly. The
            ' query reads only TURNOS, so the unprefixed COD_TURNO is unambiguous.
            sql.Append("WHERE  COD_TURNO = @COD_TURNO ")

            Using oCmd As New SqlClient.SqlCommand(sql.ToString, cn)

                oCmd.Parameters.AddWithValue("@COD_TURNO", CodTurno)
                ' SqlClient refuses to run a command on a connection with an open transaction
                ' unless the command is given that transaction.
                If Not Trans Is Nothing Then oCmd.Transaction = Trans

                dr = oCmd.ExecuteReader

                If dr.Read Then
                    bFound = True
                    CarregaDR(dr, obj)
                End If

                ' The reader is closed inside the Using block, before the command that produced it
                ' is disposed.
                dr.Close()

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            MyEX = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTURNOSSingular")), ex)
        End Try

        ' Only a connection this method opened is released; a caller's transaction keeps its
        ' connection.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not MyEX Is Nothing Then
            Throw MyEX
        End If

        Return bFound

    End Function

    ''' <summary>
    ''' Returns every turno matching Filtro, each as a new BOTurno. Without a transaction it always
    ''' reads the Producao database. nMaxReg above zero limits the row count, and zero or less means
    ''' no limit. When nothing matches, the result is an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTurno, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTurno()

        'Abre Conexao
        Dim cn As SqlClient.SqlConnection = Nothing

        Dim sql As System.Text.StringBuilder
        Dim MyEX As System.ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        ' The rows are collected untyped here and turned into a typed array only at the end.
        Dim oList As ArrayList = New ArrayList

        If Trans Is Nothing Then
            Try
                ' The database is fixed to Producao and is not taken from any object, unlike
                ' Carrega and Salva.
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Turno: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try

            Using Cmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder
                sql.Append(SqlSelect)

                If nMaxReg > 0 Then
                    ' Replace changes every occurrence of the word SELECT, and SqlSelect has
                    ' exactly one. For example, nMaxReg = 10 makes the text start with SELECT TOP
                    ' 10 P.[COD_TURNO]. The query has no ORDER BY, so the server decides which 10
                    ' rows come back.
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' bWhere is False at this point, so the first filter opens the WHERE clause.
                ' MontaFiltros sets it to True through ByRef.
                MontaFiltros(Filtro, sql, Cmd, bWhere)

                Cmd.CommandText = sql.ToString
                ' The connection is assigned after the text is complete. MontaFiltros only needs
                ' the command for its Parameters collection.
                Cmd.Connection = cn

                If Not Trans Is Nothing Then
                    Cmd.Transaction = Trans
                End If

                dr = Cmd.ExecuteReader

                While dr.Read
                    ' Each row gets its own object built with BOEscalaGeracao.LatestEscala, so no
                    ' two array entries share an instance.
                    Dim obj As New BOTurno(BOEscalaGeracao.LatestEscala)

                    CarregaDR(dr, obj)
                    oList.Add(obj)

                End While

                ' dr is set to Nothing once closed, so FechaDataReader in the catch only receives
                ' a reader that was still open when something failed.
                dr.Close() : dr = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            MyEX = New ApplicationException("Erro durante a carga do array de Turno. ", ex)
        End Try

        ' A caller-supplied transaction keeps its connection open after the read.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not MyEX Is Nothing Then
            Throw MyEX
        End If

        ' Passing the element type to ToArray gives an array whose runtime type is BOTurno(),
        ' which is what lets DirectCast succeed. Plain ToArray would give Object().
        Return DirectCast(oList.ToArray(GetType(BOTurno)), BOTurno())

    End Function

    ''' <summary>
    ''' Fills oList, a late-bound object with an Items collection of ListItem, with the COD_TURNO
    ''' values that match Filtro. Every code whose value appears in oExceptionList is left out. Only
    ''' the code column is read, and each item uses it as both text and value. UseDB picks the
    ''' database when no transaction is passed.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTurno, oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        'Abre Conexao
        Dim cn As SqlClient.SqlConnection = Nothing

        Dim sql As System.Text.StringBuilder
        Dim MyEX As System.ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOSSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder

                ' The select list is built here instead of coming from SqlSelect, so only
                ' P.COD_TURNO is read and TOP goes in through AppendFormat. For example, nMaxReg =
                ' 5 gives SELECT, a tab, then TOP 5 P.COD_TURNO.
                sql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sql.Append("P.COD_TURNO ")

                sql.Append("FROM" & vbTab & "TURNOS AS P ")

                ' The filters follow FROM TURNOS AS P. That alias matches the P. prefix
                ' MontaFiltros puts on some columns, so those conditions still resolve.
                MontaFiltros(Filtro, sql, oCmd, bWhere)

                ' An exception list that is Nothing or empty adds no clause, because NOT IN with
                ' an empty list is not valid SQL.
                If Not oExceptionList Is Nothing Then
                    If oExceptionList.Items.Count > 0 Then
                        ' bWhere reports whether MontaFiltros already opened the WHERE; if it did,
                        ' the exclusion joins the filters with AND.
                        If bWhere Then
                            sql.Append(" AND ")
                        Else
                            sql.Append(" WHERE ")
                            bWhere = True
                        End If

                        sql.Append(" COD_TURNO NOT IN ( ")
                        Dim sWhere As New System.Text.StringBuilder
                        Dim nExc As Integer = 0
                        ' Each excluded value gets its own numbered parameter, so no value is
                        ' pasted into the SQL text. With items valued 4 and 9 the text becomes
                        ' COD_TURNO NOT IN ( @ExcTurno0,@ExcTurno1 ), and the two parameters carry
                        ' 4 and 9. The @Exc prefix keeps these names apart from those MontaFiltros
                        ' adds.
                        For Each item As ListItem In oExceptionList.Items
                            If sWhere.Length > 0 Then sWhere.Append(",")
                            sWhere.Append("@ExcTurno" & nExc.ToString)
                            oCmd.Parameters.AddWithValue("@ExcTurno" & nExc.ToString, item.Value)
                            nExc += 1
                        Next
                        sql.Append(sWhere.ToString)
                        sql.Append(" ) ")
                    End If
                End If

                ' ORDER BY 1 sorts by the first selected column, the code, so the list comes out
                ' in ascending code order.
                sql.Append("ORDER BY 1 ")

                oCmd.CommandText = sql.ToString
                oCmd.Connection = cn
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                dr = oCmd.ExecuteReader()

                ' The list is cleared only after the query has run, so a failing query leaves the
                ' earlier items in place.
                oList.Items.Clear()
                While dr.Read
                    ' dr(0) is the code; ListItem receives it as both the display text and the
                    ' value.
                    oList.Items.Add(New ListItem(dr(0), dr(0)))
                End While

                dr.Close() : dr = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            MyEX = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabAFASTAMENTOSPlural")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If Not MyEX Is Nothing Then
            Throw MyEX
        End If

    End Sub

    ''' <summary>
    ''' Maps 1 through 7 to Portuguese weekday names, starting at Monday (segunda) and ending at
    ''' Sunday (domingo), which is the order of the day columns CarregaFiltro checks. Any other
    ''' number, including 0 or 8, returns ERRO. This numbering differs from .NET DayOfWeek, where
    ''' Sunday is 0.
    ''' </summary>
    Public Shared Function DescricaoDiaSemana(valorSemana As Integer) As String

        If valorSemana = 1 Then
            Return "Segunda-Feira"

        ElseIf valorSemana = 2 Then
            Return "Terca-Feira"

        ElseIf valorSemana = 3 Then
            Return "Quarta-Feira"

        ElseIf valorSemana = 4 Then
            Return "Quinta-Feira"

        ElseIf valorSemana = 5 Then
            Return "Sexta-Feira"

        ElseIf valorSemana = 6 Then
            Return "Sabado"

        ElseIf valorSemana = 7 Then
            Return "Domingo"

        Else
            Return "ERRO"

        End If
    End Function


    ''' <summary>
    ''' Fills oLista with one ListItem per turno matching Filtros. The item text summarizes the
    ''' turno and the item value is COD_TURNO. Always reads Producao and takes no transaction.
    ''' Returns True when at least one row was added and False when none matched. The list is
    ''' cleared in both cases once the query has run.
    ''' </summary>
    Public Shared Function CarregaFiltro(ByRef oLista As Object, ByVal Filtros As FiltroTurno)

        'Abre Conexao
        Dim cn As SqlClient.SqlConnection = Nothing

        Dim sql As System.Text.StringBuilder
        Dim MyEX As System.ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bFound As Boolean = False

        Try
            ' This method always opens its own connection, so it always releases it at the end.
            cn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPESSOASSingular")), ex)
        End Try

        Try

            Using oCmd As New SqlClient.SqlCommand

                sql = New System.Text.StringBuilder
                sql.Append(SqlSelect)

                ' Puts the function's short name at the front of the select list and joins
                ' FUNCOES_PROFISSIONAIS after FROM TURNOS P. The LEFT OUTER join keeps turnos that
                ' have no function. This only works while SqlSelect contains the word SELECT once
                ' and ends with its FROM clause.
                sql.Replace("SELECT", "SELECT FP.NOME_CURTO AS NOMEFUNCAO, ")
                sql.Append("LEFT OUTER JOIN FUNCOES_PROFISSIONAIS FP ON FP.COD_FP = P.COD_FP ")

                oCmd.Connection = cn
                ' The filters are appended after the JOIN so that the WHERE follows it.
                MontaFiltros(Filtros, sql, oCmd, bWhere:=False)
                oCmd.CommandText = sql.ToString
                dr = oCmd.ExecuteReader()

                oLista.Items.Clear()
                While dr.Read
                    ' The description is built from parts that each end in a comma and a space. A
                    ' part is added only when the column it depends on is not null.
                    Dim sTexto As String = ""

                    ' The function name is added only when the turno has a COD_FP; the left join
                    ' leaves NOMEFUNCAO null otherwise.
                    If dr("COD_FP") IsNot DBNull.Value Then
                        sTexto += dr("NOMEFUNCAO") + ", "
                    End If

                    ' Each place code is turned into text by its DB class and followed by QTD_PROF
                    ' in parentheses. A null QTD_PROF converts to an empty string, so the part
                    ' ends in ().
                    If dr("LOTACAO_COD_CENTRAL") IsNot DBNull.Value Then
                        sTexto += DBCentral.Valor2Texto(dr("LOTACAO_COD_CENTRAL")) + "(" + dr("QTD_PROF").ToString() + "), "
                    End If

                    If dr("LOTACAO_COD_BASE") IsNot DBNull.Value Then
                        sTexto += DBBase.Valor2Texto(dr("LOTACAO_COD_BASE")) + "(" + dr("QTD_PROF").ToString() + "), "
                    End If

                    If dr("LOTACAO_COD_EQUIPE") IsNot DBNull.Value Then
                        sTexto += DBEquipe.Valor2Texto(dr("LOTACAO_COD_EQUIPE")) + "(" + dr("QTD_PROF").ToString() + "), "
                    End If

                    If dr("LOTACAO_COD_HOSP") IsNot DBNull.Value Then
                        sTexto += DBHospital.Valor2Texto(dr("LOTACAO_COD_HOSP")) + "(" + dr("QTD_PROF").ToString() + "), "
                    End If

                    ' For type 0, the schedule from COD_TURNOS_HORARIOS is added in abbreviated
                    ' form, followed by each weekday whose flag is true, named by
                    ' DescricaoDiaSemana.
                    If dr("cod_tipo_turno") IsNot DBNull.Value AndAlso dr("cod_tipo_turno") = 0 Then
                        sTexto += DBTurnoHorario.Valor2Texto(dr("COD_TURNOS_HORARIOS"), BOTurnoHorario.enumTipoDescricao.Abreviada) + ", "

                        If dr("segunda") IsNot DBNull.Value AndAlso dr("segunda") = True Then
                            sTexto += DescricaoDiaSemana(1) + ", "
                        End If

                        If dr("terca") IsNot DBNull.Value AndAlso dr("terca") = True Then
                            sTexto += DescricaoDiaSemana(2) + ", "
                        End If

                        If dr("quarta") IsNot DBNull.Value AndAlso dr("quarta") = True Then
                            sTexto += DescricaoDiaSemana(3) + ", "
                        End If

                        If dr("quinta") IsNot DBNull.Value AndAlso dr("quinta") = True Then
                            sTexto += DescricaoDiaSemana(4) + ", "
                        End If

                        If dr("sexta") IsNot DBNull.Value AndAlso dr("sexta") = True Then
                            sTexto += DescricaoDiaSemana(5) + ", "
                        End If

                        If dr("sabado") IsNot DBNull.Value AndAlso dr("sabado") = True Then
                            sTexto += DescricaoDiaSemana(6) + ", "
                        End If

                        If dr("domingo") IsNot DBNull.Value AndAlso dr("domingo") = True Then
                            sTexto += DescricaoDiaSemana(7) + ", "
                        End If
                    End If

                    ' For type 1, duration and rest are shown instead; DURACAO 12 and
                    ' TEMPO_DESCANSO 36 give 12hrs/36hrs. Any other type value, or a null type,
                    ' adds neither part.
                    If dr("cod_tipo_turno") IsNot DBNull.Value AndAlso dr("cod_tipo_turno") = 1 Then
                        sTexto += dr("DURACAO").ToString() + "hrs/"
                        sTexto += dr("TEMPO_DESCANSO").ToString() + "hrs, "
                    End If

                    ' OBSERVACOES is always appended, so the text always ends in a comma and a
                    ' space and the two-character trim below never cuts real content. A null value
                    ' adds only the separator.
                    sTexto += dr("OBSERVACOES").ToString() + ", "

                    'remove  os ultimos 2 caracteres
                    sTexto = sTexto.Substring(0, sTexto.Length - 2)

                    ' Example: a type 1 row with function ENF, only a base whose text is B1,
                    ' QTD_PROF 2, DURACAO 12, TEMPO_DESCANSO 36 and OBSERVACOES noite yields ENF,
                    ' B1(2), 12hrs/36hrs, noite after the trim.
                    bFound = True
                    oLista.Items.Add(New ListItem(sTexto, dr("COD_TURNO")))

                End While

                dr.Close() : dr = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            MyEX = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabPESSOASSingular")), ex)
        End Try

        ' Released on every path, because the connection was opened here rather than borrowed from
        ' a transaction.
        DBControl.ReleaseDBConnection(cn)

        If Not MyEX Is Nothing Then
            Throw MyEX
        End If

        Return bFound

    End Function


    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTurno, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then
            ' Example: with only Ativo = True and CodFp = 5 set and bWhere False, the text gains
            ' WHERE ATIVO = @Ativo AND P.COD_FP = @CodFp, separated by tabs, and bWhere ends up
            ' True.
            If Filtro.Ativo.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                ' Some columns carry the P. prefix and others do not. Both forms resolve to TURNOS
                ' only as long as no joined table has a column of the same name.
                sb.Append(vbTab & "ATIVO = @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If
            If Filtro.CodFp.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "P.COD_FP = @CodFp ")
                oCmd.Parameters.AddWithValue("@CodFp", Filtro.CodFp.Value)
            End If
            If Filtro.CodFpI.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "P.COD_FP >= @CodFpI ")
                oCmd.Parameters.AddWithValue("@CodFpI", Filtro.CodFpI.Value)
            End If
            If Filtro.CodFpF.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "P.COD_FP <= @CodFpF ")
                oCmd.Parameters.AddWithValue("@CodFpF", Filtro.CodFpF.Value)
            End If
            If Filtro.CodTurno.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "COD_TURNO = @CodTurno ")
                oCmd.Parameters.AddWithValue("@CodTurno", Filtro.CodTurno.Value)
            End If
            If Filtro.CodTurnoI.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "COD_TURNO >= @CodTurnoI ")
                oCmd.Parameters.AddWithValue("@CodTurnoI", Filtro.CodTurnoI.Value)
            End If
            If Filtro.CodTurnoF.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "COD_TURNO <= @CodTurnoF ")
                oCmd.Parameters.AddWithValue("@CodTurnoF", Filtro.CodTurnoF.Value)
            End If
            If Filtro.Domingo.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "DOMINGO = @Domingo ")
                oCmd.Parameters.AddWithValue("@Domingo", Filtro.Domingo.Value)
            End If
            If Filtro.Duracao.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "DURACAO = @Duracao ")
                oCmd.Parameters.AddWithValue("@Duracao", Filtro.Duracao.Value)
            End If
            If Filtro.DuracaoI.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(" DURACAO >= @DuracaoI ")
                oCmd.Parameters.AddWithValue("@DuracaoI", Filtro.DuracaoI.Value)
            End If
            If Filtro.DuracaoF.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "DURACAO <= @DuracaoF ")
                oCmd.Parameters.AddWithValue("@DuracaoF", Filtro.DuracaoF.Value)
            End If
            If Filtro.LotacaoCodBase.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "LOTACAO_COD_BASE = @LotacaoCodBase ")
                oCmd.Parameters.AddWithValue("@LotacaoCodBase", Filtro.LotacaoCodBase.Value)
            End If
            If Filtro.LotacaoCodBaseI.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "LOTACAO_COD_BASE >= @LotacaoCodBaseI ")
                oCmd.Parameters.AddWithValue("@LotacaoCodBaseI", Filtro.LotacaoCodBaseI.Value)
            End If
            If Filtro.LotacaoCodBaseF.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "P.LOTACAO_COD_BASE <= @LotacaoCodBaseF ")
                oCmd.Parameters.AddWithValue("@LotacaoCodBaseF", Filtro.LotacaoCodBaseF.Value)
            End If
            If Filtro.LotacaoCodCentral.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "LOTACAO_COD_CENTRAL = @LotacaoCodCentral ")
                oCmd.Parameters.AddWithValue("@LotacaoCodCentral", Filtro.LotacaoCodCentral.Value)
            End If
            If Filtro.LotacaoCodCentralI.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "P.LOTACAO_COD_CENTRAL >= @LotacaoCodCentralI ")
                oCmd.Parameters.AddWithValue("@LotacaoCodCentralI", Filtro.LotacaoCodCentralI.Value)
            End If
            If Filtro.LotacaoCodCentralF.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "LOTACAO_COD_CENTRAL <= @LotacaoCodCentralF ")
                oCmd.Parameters.AddWithValue("@LotacaoCodCentralF", Filtro.LotacaoCodCentralF.Value)
            End If
            If Filtro.LotacaoCodEquipe.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "LOTACAO_COD_EQUIPE = @LotacaoCodEquipe ")
                oCmd.Parameters.AddWithValue("@LotacaoCodEquipe", Filtro.LotacaoCodEquipe.Value)
            End If
            If Filtro.LotacaoCodEquipeI.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "LOTACAO_COD_EQUIPE >= @LotacaoCodEquipeI ")
                oCmd.Parameters.AddWithValue("@LotacaoCodEquipeI", Filtro.LotacaoCodEquipeI.Value)
            End If
            If Filtro.LotacaoCodEquipeF.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "P.LOTACAO_COD_EQUIPE <= @LotacaoCodEquipeF ")
                oCmd.Parameters.AddWithValue("@LotacaoCodEquipeF", Filtro.LotacaoCodEquipeF.Value)
            End If
            If Filtro.LotacaoCodHosp.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "LOTACAO_COD_HOSP = @LotacaoCodHosp ")
                oCmd.Parameters.AddWithValue("@LotacaoCodHosp", Filtro.LotacaoCodHosp.Value)
            End If
            If Filtro.LotacaoCodHospI.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "LOTACAO_COD_HOSP >= @LotacaoCodHospI ")
                oCmd.Parameters.AddWithValue("@LotacaoCodHospI", Filtro.LotacaoCodHospI.Value)
            End If
            If Filtro.LotacaoCodHospF.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "LOTACAO_COD_HOSP <= @LotacaoCodHospF ")
                oCmd.Parameters.AddWithValue("@LotacaoCodHospF", Filtro.LotacaoCodHospF.Value)
            End If
            ' VB string comparison treats Nothing as empty, so a Nothing or empty Observacoes adds
            ' no condition. The value reaches LIKE unchanged, so any % or _ wildcards must come
            ' from the caller; without them only exact text matches.
            If Filtro.Observacoes <> String.Empty Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "OBSERVACOES LIKE @Observacoes ")
                oCmd.Parameters.AddWithValue("@Observacoes", Filtro.Observacoes)
            End If
            If Filtro.QtdProf.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "QTD_PROF = @QtdProf ")
                oCmd.Parameters.AddWithValue("@QtdProf", Filtro.QtdProf.Value)
            End If
            If Filtro.QtdProfI.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "QTD_PROF >= @QtdProfI ")
                oCmd.Parameters.AddWithValue("@QtdProfI", Filtro.QtdProfI.Value)
            End If
            If Filtro.QtdProfF.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "QTD_PROF <= @QtdProfF ")
                oCmd.Parameters.AddWithValue("@QtdProfF", Filtro.QtdProfF.Value)
            End If
            If Filtro.Quarta.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "QUARTA = @Quarta ")
                oCmd.Parameters.AddWithValue("@Quarta", Filtro.Quarta.Value)
            End If
            If Filtro.Quinta.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "QUINTA = @Quinta ")
                oCmd.Parameters.AddWithValue("@Quinta", Filtro.Quinta.Value)
            End If
            If Filtro.Sabado.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "P.SABADO = @Sabado ")
                oCmd.Parameters.AddWithValue("@Sabado", Filtro.Sabado.Value)
            End If
            If Filtro.Segunda.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "SEGUNDA = @Segunda ")
                oCmd.Parameters.AddWithValue("@Segunda", Filtro.Segunda.Value)
            End If
            If Filtro.Sexta.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "SEXTA = @Sexta ")
                oCmd.Parameters.AddWithValue("@Sexta", Filtro.Sexta.Value)
            End If
            If Filtro.TempoDescanso.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "TEMPO_DESCANSO = @TempoDescanso ")
                oCmd.Parameters.AddWithValue("@TempoDescanso", Filtro.TempoDescanso.Value)
            End If
            If Filtro.TempoDescansoI.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "TEMPO_DESCANSO >= @TempoDescansoI ")
                oCmd.Parameters.AddWithValue("@TempoDescansoI", Filtro.TempoDescansoI.Value)
            End If
            If Filtro.TempoDescansoF.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "TEMPO_DESCANSO <= @TempoDescansoF ")
                oCmd.Parameters.AddWithValue("@TempoDescansoF", Filtro.TempoDescansoF.Value)
            End If
            If Filtro.Terca.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "TERCA = @Terca ")
                oCmd.Parameters.AddWithValue("@Terca", Filtro.Terca.Value)
            End If
            If Filtro.CodTurnosHorarios.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "COD_TURNOS_HORARIOS = @CodTurnosHorarios ")
                oCmd.Parameters.AddWithValue("@CodTurnosHorarios", Filtro.CodTurnosHorarios.Value)
            End If
            ' CodEscalaAbreviatura filters on the COD_EAB column, the same column CarregaDR reads
            ' into _CodEscalaAbreviatura.
            If Filtro.CodEscalaAbreviatura.HasValue Then
                If bWhere Then
                    sb.Append(" AND ")
                Else
                    sb.Append(" WHERE ")
                    bWhere = True
                End If
                sb.Append(vbTab & "COD_EAB = @CodEscalaAbreviatura ")
                oCmd.Parameters.AddWithValue("@CodEscalaAbreviatura", Filtro.CodEscalaAbreviatura.Value)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the common select list and FROM clause used by the BOTurno readers. Every column
    ''' CarregaDR reads must appear here, because the reader looks columns up by name. The text ends
    ''' right after FROM TURNOS P, so callers can append JOINs and the WHERE from MontaFiltros.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sql As New System.Text.StringBuilder

        ' This is the only SELECT keyword in the text, and CarregaArray and CarregaFiltro replace
        ' it to insert TOP or an extra column.
        sql.Append("SELECT P.[COD_TURNO] ,")
        sql.Append("P.[LOTACAO_COD_CENTRAL] ,")
        sql.Append("P.[LOTACAO_COD_EQUIPE] ,")
        sql.Append("P.[LOTACAO_COD_BASE] ,")
        sql.Append("P.[LOTACAO_COD_HOSP] ,")
        sql.Append("P.[ATIVO] ,")
        sql.Append("P.[TEMPO_DESCANSO] ,")
        sql.Append("P.[COD_FP] ,")
        sql.Append("P.[OBSERVACOES] ,")
        sql.Append("P.[QTD_PROF] ,")
        sql.Append("P.[COD_TURNOS_HORARIOS] ,")
        sql.Append("P.[cod_central] ,")
        sql.Append("P.[segunda] ,")
        sql.Append("P.[terca] ,")
        sql.Append("P.[quarta],")
        sql.Append("P.[quinta],")
        sql.Append("P.[sexta] ,")
        sql.Append("P.[sabado] ,")
        sql.Append("P.[domingo],")
        sql.Append("P.[cod_tipo_turno], ")
        sql.Append("P.[COD_EAB], ")
        sql.Append("P.[duracao] ")
        ' TSTAMP is cast to INT so the row version can travel in the object as a plain number.
        ' Salva casts the column to INT in the UPDATE's WHERE clause, so the two casts must
        ' stay in step.
        sql.Append(vbTab & ",CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
        sql.Append("FROM" & vbTab & "TURNOS P ")

        Return sql.ToString

    End Function

    ''' <summary>
    ''' Copies each column of the current row into the matching underscore field of obj. A database
    ''' null becomes Nothing for the nullable fields, an empty string for OBSERVACOES, and False for
    ''' the seven weekday flags, so those flags are never Nothing after a load. The reader must come
    ''' from a query built on SqlSelect, because the columns are looked up by name.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOTurno)

        If Not oDR("COD_TURNO") Is DBNull.Value Then
            obj._CodTurno = oDR("COD_TURNO")
        Else
            obj._CodTurno = Nothing
        End If
        If Not oDR("LOTACAO_COD_CENTRAL") Is DBNull.Value Then
            obj._LotacaoCodCentral = oDR("LOTACAO_COD_CENTRAL")
        Else
            obj._LotacaoCodCentral = Nothing
        End If
        If Not oDR("LOTACAO_COD_EQUIPE") Is DBNull.Value Then
            obj._LotacaoCodEquipe = oDR("LOTACAO_COD_EQUIPE")
        Else
            obj._LotacaoCodEquipe = Nothing
        End If
        If Not oDR("LOTACAO_COD_BASE") Is DBNull.Value Then
            obj._LotacaoCodBase = oDR("LOTACAO_COD_BASE")
        Else
            obj._LotacaoCodBase = Nothing
        End If
        If Not oDR("LOTACAO_COD_HOSP") Is DBNull.Value Then
            obj._LotacaoCodHosp = oDR("LOTACAO_COD_HOSP")
        Else
            obj._LotacaoCodHosp = Nothing
        End If
        If Not oDR("ATIVO") Is DBNull.Value Then
            obj._Ativo = oDR("ATIVO")
        Else
            obj._Ativo = Nothing
        End If
        If Not oDR("TEMPO_DESCANSO") Is DBNull.Value Then
            obj._TempoDescanso = oDR("TEMPO_DESCANSO")
        Else
            obj._TempoDescanso = Nothing
        End If
        If Not oDR("COD_FP") Is DBNull.Value Then
            obj._CodFp = oDR("COD_FP")
        Else
            obj._CodFp = Nothing
        End If
        If Not oDR("OBSERVACOES") Is DBNull.Value Then
            obj._Observacoes = oDR("OBSERVACOES")
        Else
            obj._Observacoes = String.Empty
        End If
        If Not oDR("QTD_PROF") Is DBNull.Value Then
            obj._QtdProf = oDR("QTD_PROF")
        Else
            obj._QtdProf = Nothing
        End If
        If Not oDR("COD_TURNOS_HORARIOS") Is DBNull.Value Then
            obj._CodTurnosHorarios = oDR("COD_TURNOS_HORARIOS")
        Else
            obj._CodTurnosHorarios = Nothing
        End If
        If Not oDR("cod_central") Is DBNull.Value Then
            obj._CodCentral = oDR("cod_central")
        Else
            obj._CodCentral = Nothing
        End If
        If Not oDR("segunda") Is DBNull.Value Then
            obj._Segunda = oDR("segunda")
        Else
            obj._Segunda = False
        End If
        If Not oDR("terca") Is DBNull.Value Then
            obj._Terca = oDR("terca")
        Else
            obj._Terca = False
        End If
        If Not oDR("quarta") Is DBNull.Value Then
            obj._Quarta = oDR("quarta")
        Else
            obj._Quarta = False
        End If
        If Not oDR("quinta") Is DBNull.Value Then
            obj._Quinta = oDR("quinta")
        Else
            obj._Quinta = False
        End If
        If Not oDR("sexta") Is DBNull.Value Then
            obj._Sexta = oDR("sexta")
        Else
            obj._Sexta = False
        End If
        If Not oDR("sabado") Is DBNull.Value Then
            obj._Sabado = oDR("sabado")
        Else
            obj._Sabado = False
        End If
        If Not oDR("domingo") Is DBNull.Value Then
            obj._Domingo = oDR("domingo")
        Else
            obj._Domingo = False
        End If
        If Not oDR("cod_tipo_turno") Is DBNull.Value Then
            ' The value is turned into text and parsed back to Integer before the cast, so a
            ' numeric column of any integer width ends up as an enum value. A number that matches
            ' no enum member is still stored.
            obj._TipoTurno = CType(Integer.Parse(oDR("cod_tipo_turno").ToString), BOTurno.enumTipoTurno)
        Else
            obj._TipoTurno = Nothing
        End If
        If Not oDR("duracao") Is DBNull.Value Then
            obj._DuracaoTurno = oDR("duracao")
        Else
            obj._DuracaoTurno = Nothing
        End If
        If Not oDR("COD_EAB") Is DBNull.Value Then
            obj._CodEscalaAbreviatura = oDR("COD_EAB")
        Else
            obj._CodEscalaAbreviatura = Nothing
        End If
        ' TSTAMP arrives in the INT form produced by SqlSelect, and Salva sends it back for its
        ' concurrency check.
        If Not oDR("TSTAMP") Is DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Inserts obj when _CodTurno is Nothing and updates the existing row otherwise, then refreshes
    ''' _CodTurno (after an insert) and _Tstamp from the database. Without Trans it opens a
    ''' connection, runs in its own transaction and commits; with Trans the caller commits or rolls
    ''' back. Every failure is thrown as ApplicationException. A new object that could not be saved
    ''' gets _CodTurno and _Tstamp reset to Nothing.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTurno, Optional ByVal Trans As Object = Nothing)

        'Abre Conexao
        Dim cn As SqlClient.SqlConnection = Nothing

        Dim sql As System.Text.StringBuilder
        Dim bNovo As Boolean
        Dim MyEX As System.ApplicationException = Nothing
        Dim bInTransaction As Boolean

        If Trans Is Nothing Then
            bInTransaction = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOSSingular")), ex)
            End Try
        Else
            bInTransaction = True
            cn = Trans.Connection
        End If

        Try

            ' Trans now holds the new transaction while bInTransaction stays False. That flag
            ' later tells the method it owns the commit, rollback and disposal.
            If Not bInTransaction Then Trans = cn.BeginTransaction

            Using oCmd As New SqlClient.SqlCommand

                ' Every statement in this method shares one command, connection and transaction,
                ' so the identity and TSTAMP reads see the write just made.
                oCmd.Connection = cn
                oCmd.Transaction = Trans

                sql = New System.Text.StringBuilder
                With oCmd
                    ' A missing code marks the object as new. COD_TURNO is left out of the INSERT
                    ' because the database generates it, and it is read back after the insert.
                    If obj._CodTurno Is Nothing Then
                        bNovo = True
                        sql.Append("INSERT INTO TURNOS( ")
                        sql.Append("[LOTACAO_COD_CENTRAL] ,")
                        sql.Append("[LOTACAO_COD_EQUIPE] ,")
                        sql.Append("[LOTACAO_COD_BASE] ,")
                        sql.Append("[LOTACAO_COD_HOSP] ,")
                        sql.Append("[ATIVO] ,")
                        sql.Append("[TEMPO_DESCANSO] ,")
                        sql.Append("[COD_FP] ,")
                        sql.Append("[OBSERVACOES] ,")
                        sql.Append("[QTD_PROF] ,")
                        sql.Append("[COD_TURNOS_HORARIOS] ,")
                        sql.Append("[cod_central] ,")
                        sql.Append("[segunda] ,")
                        sql.Append("[terca] ,")
                        sql.Append("[quarta],")
                        sql.Append("[quinta],")
                        sql.Append("[sexta] ,")
                        sql.Append("[sabado] ,")
                        sql.Append("[domingo],")
                        sql.Append("[cod_tipo_turno], ")
                        sql.Append("[duracao], ")
                        sql.Append("[COD_EAB] ")
                        sql.Append(") VALUES ( ")
                        sql.Append(vbTab & "@LOTACAO_COD_CENTRAL, ")
                        sql.Append(vbTab & "@LOTACAO_COD_EQUIPE, ")
                        sql.Append(vbTab & "@LOTACAO_COD_BASE, ")
                        sql.Append(vbTab & "@LOTACAO_COD_HOSP, ")
                        sql.Append(vbTab & "@ATIVO, ")
                        sql.Append(vbTab & "@TEMPO_DESCANSO, ")
                        sql.Append(vbTab & "@COD_FP, ")
                        sql.Append(vbTab & "@OBSERVACOES, ")
                        sql.Append(vbTab & "@QTD_PROF, ")
                        sql.Append(vbTab & "@COD_TURNOS_HORARIOS, ")
                        sql.Append(vbTab & "@cod_central, ")
                        sql.Append(vbTab & "@segunda, ")
                        sql.Append(vbTab & "@terca, ")
                        sql.Append(vbTab & "@quarta, ")
                        sql.Append(vbTab & "@quinta, ")
                        sql.Append(vbTab & "@sexta, ")
                        sql.Append(vbTab & "@sabado, ")
                        sql.Append(vbTab & "@domingo, ")
                        sql.Append(vbTab & "@cod_tipo_turno, ")
                        sql.Append(vbTab & "@duracao, ")
                        sql.Append(vbTab & "@COD_EAB ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE TURNOS SET ")
                        sql.Append("[LOTACAO_COD_CENTRAL]=@LOTACAO_COD_CENTRAL ,")
                        sql.Append("[LOTACAO_COD_EQUIPE]=@LOTACAO_COD_EQUIPE ,")
                        sql.Append("[LOTACAO_COD_BASE]=@LOTACAO_COD_BASE ,")
                        sql.Append("[LOTACAO_COD_HOSP]=@LOTACAO_COD_HOSP ,")
                        sql.Append("[ATIVO]=@ATIVO ,")
                        sql.Append("[TEMPO_DESCANSO]=@TEMPO_DESCANSO ,")
                        sql.Append("[COD_FP]=@COD_FP ,")
                        sql.Append("[OBSERVACOES]=@OBSERVACOES ,")
                        sql.Append("[QTD_PROF]=@QTD_PROF ,")
                        sql.Append("[COD_TURNOS_HORARIOS]=@COD_TURNOS_HORARIOS ,")
                        sql.Append("[cod_central]=@cod_central ,")
                        sql.Append("[segunda]=@segunda ,")
                        sql.Append("[terca]=@terca ,")
                        sql.Append("[quarta]=@quarta,")
                        sql.Append("[quinta]=@quinta,")
                        sql.Append("[sexta]=@sexta ,")
                        sql.Append("[sabado]=@sabado ,")
                        sql.Append("[domingo]=@domingo,")
                        sql.Append("[cod_tipo_turno]=@cod_tipo_turno, ")
                        sql.Append("[COD_EAB]=@COD_EAB, ")
                        sql.Append("[duracao]=@duracao ")
                        sql.Append("WHERE" & vbTab & "COD_TURNO = @COD_TURNO ")
                        ' The UPDATE targets only the row with this code; the concurrency
                        ' condition added next narrows it further.
                        .Parameters.AddWithValue("@COD_TURNO", obj._CodTurno.Value)
                        ' Optimistic concurrency check. TSTAMP was read as INT by SqlSelect and is
                        ' compared in that form here. If another session changed or deleted the
                        ' row after it was loaded, no row matches and ExecuteNonQuery returns 0.
                        ' The cast here and the one in SqlSelect must always change together.
                        sql.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' Each field becomes a parameter. A Nothing value is sent as DBNull.Value
                    ' through a parameter with an explicit SqlDbType. Every name here appears in
                    ' both the INSERT and the UPDATE text, so one block serves both, and SqlClient
                    ' binds by name, so the order of the Add calls does not matter.
                    If obj._LotacaoCodCentral IsNot Nothing Then
                        .Parameters.AddWithValue("@LOTACAO_COD_CENTRAL", obj._LotacaoCodCentral.Value)
                    Else
                        .Parameters.Add("@LOTACAO_COD_CENTRAL", SqlDbType.Int)
                        .Parameters("@LOTACAO_COD_CENTRAL").Value = DBNull.Value
                    End If
                    If obj._LotacaoCodEquipe IsNot Nothing Then
                        .Parameters.AddWithValue("@LOTACAO_COD_EQUIPE", obj._LotacaoCodEquipe.Value)
                    Else
                        .Parameters.Add("@LOTACAO_COD_EQUIPE", SqlDbType.Int)
                        .Parameters("@LOTACAO_COD_EQUIPE").Value = DBNull.Value
                    End If
                    If obj._LotacaoCodBase IsNot Nothing Then
                        .Parameters.AddWithValue("@LOTACAO_COD_BASE", obj._LotacaoCodBase.Value)
                    Else
                        .Parameters.Add("@LOTACAO_COD_BASE", SqlDbType.Int)
                        .Parameters("@LOTACAO_COD_BASE").Value = DBNull.Value
                    End If
                    If obj._LotacaoCodHosp IsNot Nothing Then
                        .Parameters.AddWithValue("@LOTACAO_COD_HOSP", obj._LotacaoCodHosp.Value)
                    Else
                        .Parameters.Add("@LOTACAO_COD_HOSP", SqlDbType.Int)
                        .Parameters("@LOTACAO_COD_HOSP").Value = DBNull.Value
                    End If
                    If obj._Ativo IsNot Nothing Then
                        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
                    Else
                        .Parameters.Add("@ATIVO", SqlDbType.Bit)
                        .Parameters("@ATIVO").Value = DBNull.Value
                    End If
                    If obj._TempoDescanso IsNot Nothing Then
                        .Parameters.AddWithValue("@TEMPO_DESCANSO", obj._TempoDescanso.Value)
                    Else
                        .Parameters.Add("@TEMPO_DESCANSO", SqlDbType.Int)
                        .Parameters("@TEMPO_DESCANSO").Value = DBNull.Value
                    End If
                    If obj._CodFp IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_FP", obj._CodFp.Value)
                    Else
                        .Parameters.Add("@COD_FP", SqlDbType.Int)
                        .Parameters("@COD_FP").Value = DBNull.Value
                    End If
                    ' In VB, both Nothing and an empty string compare equal to String.Empty, so
                    ' either is stored as NULL. CarregaDR turns that NULL back into an empty
                    ' string on the next load.
                    If obj._Observacoes <> String.Empty Then
                        .Parameters.AddWithValue("@OBSERVACOES", obj._Observacoes)
                    Else
                        .Parameters.Add("@OBSERVACOES", SqlDbType.VarChar)
                        .Parameters("@OBSERVACOES").Value = DBNull.Value
                    End If
                    If obj._QtdProf IsNot Nothing Then
                        .Parameters.AddWithValue("@QTD_PROF", obj._QtdProf.Value)
                    Else
                        .Parameters.Add("@QTD_PROF", SqlDbType.Int)
                        .Parameters("@QTD_PROF").Value = DBNull.Value
                    End If
                    If obj._CodTurnosHorarios IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_TURNOS_HORARIOS", obj._CodTurnosHorarios.Value)
                    Else
                        .Parameters.Add("@COD_TURNOS_HORARIOS", SqlDbType.Int)
                        .Parameters("@COD_TURNOS_HORARIOS").Value = DBNull.Value
                    End If
                    If obj._CodCentral IsNot Nothing Then
                        .Parameters.AddWithValue("@cod_central", obj._CodCentral.Value)
                    Else
                        .Parameters.Add("@cod_central", SqlDbType.Int)
                        .Parameters("@cod_central").Value = DBNull.Value
                    End If
                    If obj._Segunda IsNot Nothing Then
                        .Parameters.AddWithValue("@segunda", obj._Segunda.Value)
                    Else
                        .Parameters.Add("@segunda", SqlDbType.Int)
                        .Parameters("@segunda").Value = DBNull.Value
                    End If
                    If obj._Terca IsNot Nothing Then
                        .Parameters.AddWithValue("@terca", obj._Terca.Value)
                    Else
                        .Parameters.Add("@terca", SqlDbType.Int)
                        .Parameters("@terca").Value = DBNull.Value
                    End If
                    If obj._Quarta IsNot Nothing Then
                        .Parameters.AddWithValue("@quarta", obj._Quarta.Value)
                    Else
                        .Parameters.Add("@quarta", SqlDbType.Int)
                        .Parameters("@quarta").Value = DBNull.Value
                    End If
                    If obj._Quinta IsNot Nothing Then
                        .Parameters.AddWithValue("@quinta", obj._Quinta.Value)
                    Else
                        .Parameters.Add("@quinta", SqlDbType.Int)
                        .Parameters("@quinta").Value = DBNull.Value
                    End If
                    If obj._Sexta IsNot Nothing Then
                        .Parameters.AddWithValue("@sexta", obj._Sexta.Value)
                    Else
                        .Parameters.Add("@sexta", SqlDbType.Int)
                        .Parameters("@sexta").Value = DBNull.Value
                    End If
                    If obj._Sabado IsNot Nothing Then
                        .Parameters.AddWithValue("@sabado", obj._Sabado.Value)
                    Else
                        .Parameters.Add("@sabado", SqlDbType.Int)
                        .Parameters("@sabado").Value = DBNull.Value
                    End If
                    If obj._Domingo IsNot Nothing Then
                        .Parameters.AddWithValue("@domingo", obj._Domingo.Value)
                    Else
                        .Parameters.Add("@domingo", SqlDbType.Int)
                        .Parameters("@domingo").Value = DBNull.Value
                    End If
                    If obj._TipoTurno IsNot Nothing Then
                        .Parameters.AddWithValue("@cod_tipo_turno", obj._TipoTurno.Value)
                    Else
                        .Parameters.Add("@cod_tipo_turno", SqlDbType.Int)
                        .Parameters("@cod_tipo_turno").Value = DBNull.Value
                    End If
                    If obj._DuracaoTurno IsNot Nothing Then
                        .Parameters.AddWithValue("@duracao", obj._DuracaoTurno.Value)
                    Else
                        .Parameters.Add("@duracao", SqlDbType.Int)
                        .Parameters("@duracao").Value = DBNull.Value
                    End If
                    If obj._CodEscalaAbreviatura IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_EAB", obj._CodEscalaAbreviatura.Value)
                    Else
                        .Parameters.Add("@COD_EAB", SqlDbType.Int)
                        .Parameters("@COD_EAB").Value = DBNull.Value
                    End If
                    .CommandText = sql.ToString
                    ' Zero affected rows means the UPDATE found no row with this code and TSTAMP.
                    ' The error is only recorded here: Exit Try skips the identity and TSTAMP
                    ' reads, Finally releases the connection, and the throw after the Try raises
                    ' it. A transaction owned by the caller stays open, and rolling it back is
                    ' left to the caller.
                    If .ExecuteNonQuery = 0 Then
                        MyEX = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTURNOSSingular")))
                        If Not bInTransaction Then
                            ' Only a transaction this method began is rolled back and disposed;
                            ' Trans is cleared so nothing later touches the disposed object.
                            Trans.Rollback()
                            Trans.Dispose() : Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' SELECT @@IDENTITY runs on the same connection and transaction right after the
                ' INSERT and returns the identity value it produced. The parameters are cleared
                ' first because this text uses none.
                If bNovo Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodTurno = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TURNOS WHERE COD_TURNO = @COD_TURNO"
                ' The code is known on both paths here: the caller set it for an update, and
                ' @@IDENTITY filled it in for an insert.
                oCmd.Parameters.AddWithValue("@COD_TURNO", obj._CodTurno.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar)

            End Using

            ' Only a transaction begun by this method is committed here; a caller's transaction is
            ' left uncommitted.
            If Not bInTransaction Then
                Trans.Commit()
                Trans.Dispose() : Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' When the server error number equals SQL_CHAVE_DUPLICADA or
            ' SQL_CHAVE_INDICE_DUPLICADA, the caller gets an already-registered message instead of
            ' the generic save error.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                MyEX = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTURNOSSingular"), String.Empty), ex)
            Else
                MyEX = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTURNOSSingular")), ex)
            End If
            ' After a commit or rollback, a SqlTransaction's Connection is Nothing, so this check
            ' avoids rolling back a transaction that has already finished.
            If Not bInTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose() : Trans = Nothing
            End If
            ' Throwing here still runs Finally first, so the code reset and the connection release
            ' happen before the exception leaves the method.
            Throw MyEX
        Catch ex As Exception
            MyEX = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTURNOSSingular")), ex)
            If Not bInTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose() : Trans = Nothing
            End If
            Throw MyEX
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If bNovo AndAlso MyEX IsNot Nothing Then obj._CodTurno = Nothing : obj._Tstamp = Nothing
            ' A connection taken from the caller's transaction is never released here.
            If Not bInTransaction Then DBControl.ReleaseDBConnection(cn)
        End Try

        ' Reached with MyEX set only in the zero-rows case, because both catch blocks throw on
        ' their own.
        If Not MyEX Is Nothing Then
            Throw MyEX
        End If

    End Sub

    ''' <summary>
    ''' Deletes the turno identified by obj._CodTurno together with its ESCALAS rows and its
    ''' TURNOS_PREFERENCIA_PROFISSIONAIS rows, all in one transaction. No TSTAMP check is made and
    ''' no row counts are checked, so a code with no row completes without error. obj must have a
    ''' code; a Nothing code fails inside the Try and comes out as a removal error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTurno, Optional ByVal Trans As Object = Nothing)

        'Abre Conexao
        Dim cn As SqlClient.SqlConnection = Nothing

        Dim sql As System.Text.StringBuilder
        Dim MyEX As System.ApplicationException = Nothing
        Dim bInTransaction As Boolean

        If Trans Is Nothing Then
            bInTransaction = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOSSingular")), ex)
            End Try
        Else
            bInTransaction = True
            cn = Trans.Connection
        End If

        Try

            ' With its own transaction, a failure in any of the three deletes undoes the others,
            ' so the turno and its dependent rows are removed together or not at all.
            If Not bInTransaction Then Trans = cn.BeginTransaction()

            ' remove todas as escalas dos turnos
            Using c As New SqlClient.SqlCommand
                c.Connection = cn
                c.Transaction = Trans
                With c
                    sql = New System.Text.StringBuilder
                    ' Dependent rows are deleted before the TURNOS row, so none of them is left
                    ' pointing at a code that no longer exists.
                    sql.Append("DELETE FROM ESCALAS ")
                    sql.Append("WHERE" & vbTab & "COD_TURNO = @COD_TURNO ")
                    .Parameters.AddWithValue("@COD_TURNO", obj._CodTurno.Value)
                    .CommandText = sql.ToString
                    .ExecuteNonQuery()

                End With
            End Using

            ' remove as preferencias do profissional sobre o turno
            Using c As New SqlClient.SqlCommand
                c.Connection = cn
                c.Transaction = Trans
                With c
                    sql = New System.Text.StringBuilder
                    sql.Append("DELETE FROM TURNOS_PREFERENCIA_PROFISSIONAIS ")
                    sql.Append("WHERE" & vbTab & "COD_TURNO = @COD_TURNO ")
                    .Parameters.AddWithValue("@COD_TURNO", obj._CodTurno.Value)
                    .CommandText = sql.ToString
                    .ExecuteNonQuery()

                End With
            End Using


            Using c As New SqlClient.SqlCommand
                c.Connection = cn
                c.Transaction = Trans
                With c
                    sql = New System.Text.StringBuilder
                    ' The turno itself is deleted last. If the server rejects the delete with
                    ' error number SQL_POSSUI_DEPENDENCIAS, the catch reports a dependency message
                    ' instead of the generic removal error.
                    sql.Append("DELETE FROM TURNOS ")
                    sql.Append("WHERE" & vbTab & "COD_TURNO = @COD_TURNO ")
                    .Parameters.AddWithValue("@COD_TURNO", obj._CodTurno.Value)
                    .CommandText = sql.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bInTransaction Then
                Trans.Commit()
                Trans.Dispose() : Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' Unlike Salva, these handlers only record the error; it is thrown below, after the
            ' connection has been released.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                MyEX = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTURNOSSingular")), ex)
            Else
                MyEX = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTURNOSSingular")), ex)
            End If
            If Not bInTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose() : Trans = Nothing
            End If
        Catch ex As Exception
            MyEX = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTURNOSSingular")), ex)
            If Not bInTransaction AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose() : Trans = Nothing
            End If
        End Try

        ' Released only when this method opened the connection; a caller's transaction keeps it.
        If Not bInTransaction Then DBControl.ReleaseDBConnection(cn)

        If Not MyEX Is Nothing Then
            Throw MyEX
        End If

    End Sub

End Class
