' Reads and writes rows of the TURNOS_PREFERENCIA_PROFISSIONAIS table, mapping each row to a
' BOTurnoPreferenciaProfissional object keyed by COD_TPP. Most reads build their SQL from
' SqlSelect, narrow it with a fixed WHERE or with MontaFiltros, and copy each row into an object
' through CarregaDR, so the columns in SqlSelect and the names read in CarregaDR must stay in
' step. Methods given an optional Trans run on that transaction's connection and leave it open;
' otherwise they take a connection from DBControl and release it before returning or rethrowing.
' Salva inserts or updates with a TSTAMP check and reads the key and timestamp back, and Remove
' deletes by key. Failures are wrapped in ApplicationException with localized text from ML.Valor.
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia
Imports TeldeRex
''' <summary>
''' The data-access routines are all Shared and take the business object as a parameter instead of
''' holding it between calls.
''' </summary>
Public Class DBTurnoPreferenciaProfissional

    '*******************************************************************
    '* Construtor da classe
    '*******************************************************************
    Public Sub New()
    End Sub

    Friend BOTurnoPreferenciaProfissional As Object

    '*******************************************************************
    '* Carrega objeto caso a PK seja conhecida
    '* Retorna se o objeto solicitado foi encontrado.
    '* Caso não seja carregado, os dados do objeto permanecem inalterados
    '* o que garante a integridade dos dados em um FormView
    '*******************************************************************
    Public Shared Function Carrega(ByRef obj As BOTurnoPreferenciaProfissional, CodTpp As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim cn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim excludeAssociations As Boolean = False
        Dim bCarregou As Boolean = False

        ' With no transaction, a connection failure is thrown at once, before any query runs;
        ' Trans is typed Object and bound at run time, so it must expose Connection and be
        ' accepted as a SqlCommand.Transaction.
        If Trans Is Nothing Then
            Try
                ' obj must already exist, because its CurrentDB picks the database; a null obj
                ' raises an error here that is reported as a connection failure.
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")), e)
            End Try
        Else
            cn = Trans.Connection
        End If
        Try
            sql = New StringBuilder
            sql.Append(SqlSelect)
            ' SqlSelect ends with a space after the table name, so the WHERE can be appended
            ' directly.
            sql.Append("WHERE  COD_TPP = @COD_TPP ")
            Using cmd As New SqlCommand(sql.ToString, cn)

                cmd.Parameters.AddWithValue("@COD_TPP", CodTpp)

                ' A command on a connection with an open transaction must be enlisted in that
                ' transaction, so it is assigned whenever a caller passes one.
                If Trans IsNot Nothing Then cmd.Transaction = Trans
                dr = cmd.ExecuteReader
                ' COD_TPP is the key, so at most the first row is read; when none matches,
                ' CarregaDR is skipped and the result is False.
                If dr.Read Then
                    bCarregou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch e As Exception
            ' Errors are held in ex instead of being thrown, so the connection below is released
            ' first; FechaDataReader handles a reader the failure left open.
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")), e)
        End Try

        ' Only a connection this method opened is released; a caller's transaction keeps its
        ' connection.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        ' The wrapped load error propagates only after any connection this method opened has been
        ' released.
        If ex IsNot Nothing Then Throw ex

        Return bCarregou

    End Function

    '*******************************************************************
    '* Carrega um array de objetos ou um obj caso a PK seja conhecida
    '* Retorna True se encontrou e seta o array
    '*******************************************************************
    Public Shared Function CarregaCache(ByVal CodPessoa As Integer) As ArrayList

        ' Loads every row for one person from the production database, never inside a transaction,
        ' and returns them as an untyped ArrayList of BOTurnoPreferenciaProfissional; no match
        ' gives an empty list.
        Dim cn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim excludeAssociations As Boolean = False
        Dim bWhere As Boolean = False
        Dim l As New ArrayList
        Dim item As BOTurnoPreferenciaProfissional
        Dim oFiltro As New FiltroTurnoPreferenciaProfissional

        Try
            cn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch e As Exception
            Throw New ApplicationException("TurnoPreferenciaProfissional: Erro durante a conexão com o banco de dados. ", e)
        End Try

        Try
            Using cmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect)

                ' With only CodPessoa set, MontaFiltros yields WHERE COD_PESSOA = @CodPessoa, so
                ' for CodPessoa 42 only that person's rows come back.
                oFiltro.CodPessoa = CodPessoa

                ' bWhere starts False, so MontaFiltros opens the WHERE clause itself.
                MontaFiltros(oFiltro, sql, cmd, bWhere)

                cmd.CommandText = sql.ToString
                cmd.Connection = cn
                dr = cmd.ExecuteReader
                ' Each row gets a fresh object, so list entries never share state.
                Do While dr.Read
                    item = New BOTurnoPreferenciaProfissional
                    CarregaDR(dr, item)
                    l.Add(item)
                Loop

                dr.Close()
                ' Setting dr to Nothing after closing means that if the Catch is reached from here
                ' on, it passes Nothing to FechaDataReader.
                dr = Nothing

            End Using
        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException("Erro durante a carga do array de TurnoPreferenciaProfissional. ", e)
        End Try

        ' The connection is released unconditionally here because this method never works on a
        ' caller's transaction.
        DBControl.ReleaseDBConnection(cn)
        If ex IsNot Nothing Then Throw ex

        Return l

    End Function

    '*******************************************************************
    '* Carrega um array de objetos ou um obj caso a PK seja conhecida
    '* Retorna True se encontrou e seta o array
    '*******************************************************************
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTurnoPreferenciaProfissional, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTurnoPreferenciaProfissional()

        ' Follows the same flow as CarregaCache but with a caller-supplied filter, an optional row
        ' cap and an optional transaction; a Nothing filter adds no WHERE and returns every row.
        Dim cn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim excludeAssociations As Boolean = False
        Dim bWhere As Boolean = False
        Dim l As New ArrayList
        Dim item As BOTurnoPreferenciaProfissional

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException("TurnoPreferenciaProfissional: Erro durante a conexão com o banco de dados. ", e)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect)

                ' For nMaxReg 50 the leading SELECT becomes SELECT TOP 50 with the column list
                ' unchanged; zero or a negative value means no cap. The cap is written before
                ' MontaFiltros so the WHERE follows it.
                If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                ' bWhere starts False, so the first filter that has a value opens the WHERE.
                MontaFiltros(Filtro, sql, cmd, bWhere)

                cmd.CommandText = sql.ToString
                cmd.Connection = cn
                If Trans IsNot Nothing Then cmd.Transaction = Trans

                dr = cmd.ExecuteReader
                Do While dr.Read
                    item = New BOTurnoPreferenciaProfissional
                    CarregaDR(dr, item)
                    l.Add(item)
                Loop

                dr.Close()
                dr = Nothing

            End Using
        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException("Erro durante a carga do array de TurnoPreferenciaProfissional. ", e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If

        If ex IsNot Nothing Then Throw ex

        ' ToArray with the element type produces a typed array, zero-length when nothing matched.
        Return l.ToArray(GetType(BOTurnoPreferenciaProfissional))
    End Function

    '*******************************************************************
    '* Carrega objeto caso a AK1 seja conhecida
    '*******************************************************************
    Public Shared Function CarregaAK1(ByRef obj As BOTurnoPreferenciaProfissional, ByVal CodPessoa As Nullable(Of Integer), ByVal CodTurno As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing)

        ' Looks up one row by the pair COD_PESSOA and COD_TURNO, the pair Salva reports as not
        ' allowed to repeat; like Carrega it returns whether a row was found and leaves obj
        ' untouched otherwise.
        Dim cn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim excludeAssociations As Boolean = False
        Dim bCarregou As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")), e)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect)
                sql.Append("WHERE  COD_PESSOA = @COD_PESSOA ")
                ' Both arguments must have values: reading .Value on an empty Nullable throws, and
                ' the Catch below wraps that as a load error.
                cmd.Parameters.AddWithValue("@COD_PESSOA", CodPessoa.Value)
                sql.Append("AND  COD_TURNO = @COD_TURNO ")
                cmd.Parameters.AddWithValue("@COD_TURNO", CodTurno.Value)

                cmd.CommandText = sql.ToString
                cmd.Connection = cn
                If Trans IsNot Nothing Then cmd.Transaction = Trans

                dr = cmd.ExecuteReader
                If dr.Read Then
                    bCarregou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                dr = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If ex IsNot Nothing Then Throw ex

        Return bCarregou

    End Function

    '*******************************************************************
    '* Carrega uma lista de objetos somente com os campos necessários 
    '* para uma ListBox
    '*******************************************************************
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTurnoPreferenciaProfissional, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        ' Fills a list control with code and label pairs, leaving out codes present in
        ' oExceptionList; UseDB chooses the database only when no transaction is passed.
        Dim cn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim excludeAssociations As Boolean = False
        Dim bWhere As Boolean = False
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")), e)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cmd As New SqlCommand
                sql = New StringBuilder
                ' This query selects just two columns and reads them by index, so it does not go
                ' through SqlSelect or CarregaDR. With nMaxReg 10 the text starts SELECT, a tab,
                ' then TOP 10 COD_TPP.
                sql.Append("SELECT" & vbTab)
                If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                ' The label joins both codes as text: COD_PESSOA 15 and COD_TURNO 3 give 15 - 3.
                sql.Append("COD_TPP, CAST(COD_PESSOA AS VARCHAR(12)) + ' - ' + CAST(COD_TURNO AS VARCHAR(12)) ")
                sql.Append("FROM" & vbTab & "TURNOS_PREFERENCIA_PROFISSIONAIS AS P ")
                ' After MontaFiltros, bWhere tells whether a WHERE was already written, so the
                ' exclusion clause below picks WHERE or AND correctly.
                MontaFiltros(Filtro, sql, cmd, bWhere)
                ' oExceptionList is bound at run time and must expose Items; a Nothing or empty
                ' list adds no exclusion.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then sql.Append(" WHERE ") : bWhere = True Else sql.Append(" AND ")
                    sql.Append(" COD_TPP NOT IN ( ")
                    Dim values As New StringBuilder
                    Dim nExc As Integer = 0
                    ' Each excluded value gets its own numbered parameter instead of being written
                    ' into the SQL; two items with values A and B yield COD_TPP NOT IN (
                    ' @CodTppExc0,@CodTppExc1 ).
                    For Each li As ListItem In oExceptionList.Items
                        If values.Length > 0 Then values.Append(",")
                        values.Append("@CodTppExc" & nExc.ToString)
                        cmd.Parameters.AddWithValue("@CodTppExc" & nExc.ToString, li.Value)
                        nExc += 1
                    Next
                    sql.Append(values.ToString)
                    sql.Append(" ) ")
                End If
                ' Sorting by the second column orders by the joined label as text, so 10 - 1 comes
                ' before 9 - 2.
                sql.Append("ORDER BY 2 ")

                cmd.CommandText = sql.ToString
                cmd.Connection = cn
                If Trans IsNot Nothing Then cmd.Transaction = Trans

                dr = cmd.ExecuteReader
                ' The list is cleared only after the query has run, so a failure before this point
                ' leaves the previous items in place.
                oList.Items.Clear()
                Do While dr.Read
                    ' ListItem takes the text first and the value second, so the visible text is
                    ' the joined codes and the value is COD_TPP.
                    oList.Items.Add(New ListItem(CStr(dr.Item(1)), CStr(dr.Item(0))))
                Loop

                dr.Close()
                dr = Nothing
            End Using

        Catch e As Exception
            DBControl.FechaDataReader(dr)
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISPlural")), e)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If ex IsNot Nothing Then Throw ex

    End Sub

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTurnoPreferenciaProfissional, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then

            If Filtro.CodPessoa IsNot Nothing Then
                ' In this single-line If, both the WHERE append and bWhere = True belong to the
                ' Then part and run only when bWhere was False; otherwise just AND is appended.
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	COD_PESSOA = @CodPessoa ")
                ' Parameter names differ per property and per bound, so any mix of exact and range
                ' filters fits in one command without name clashes.
                oCmd.Parameters.AddWithValue("@CodPessoa", Filtro.CodPessoa)
            End If

            If Filtro.CodPessoaI IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	COD_PESSOA >= @CodPessoaI ")
                oCmd.Parameters.AddWithValue("@CodPessoaI", Filtro.CodPessoaI)
            End If

            If Filtro.CodPessoaF IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	COD_PESSOA <= @CodPessoaF ")
                oCmd.Parameters.AddWithValue("@CodPessoaF", Filtro.CodPessoaF)
            End If

            If Filtro.CodTpp IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	COD_TPP = @CodTpp ")
                oCmd.Parameters.AddWithValue("@CodTpp", Filtro.CodTpp)
            End If

            If Filtro.CodTppI IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	COD_TPP >= @CodTppI ")
                oCmd.Parameters.AddWithValue("@CodTppI", Filtro.CodTppI)
            End If

            If Filtro.CodTppF IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	COD_TPP <= @CodTppF ")
                oCmd.Parameters.AddWithValue("@CodTppF", Filtro.CodTppF)
            End If

            If Filtro.CodTurno IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	COD_TURNO = @CodTurno ")
                oCmd.Parameters.AddWithValue("@CodTurno", Filtro.CodTurno)
            End If

            If Filtro.CodTurnoI IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	COD_TURNO >= @CodTurnoI ")
                oCmd.Parameters.AddWithValue("@CodTurnoI", Filtro.CodTurnoI)
            End If

            If Filtro.CodTurnoF IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	COD_TURNO <= @CodTurnoF ")
                oCmd.Parameters.AddWithValue("@CodTurnoF", Filtro.CodTurnoF)
            End If

            If Filtro.ComDescanso IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	COM_DESCANSO = @ComDescanso ")
                oCmd.Parameters.AddWithValue("@ComDescanso", Filtro.ComDescanso)
            End If

            If Filtro.DiaSemana IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	DIA_SEMANA = @DiaSemana ")
                oCmd.Parameters.AddWithValue("@DiaSemana", Filtro.DiaSemana)
            End If

            If Filtro.DiaSemanaI IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	DIA_SEMANA >= @DiaSemanaI ")
                oCmd.Parameters.AddWithValue("@DiaSemanaI", Filtro.DiaSemanaI)
            End If

            If Filtro.DiaSemanaF IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	DIA_SEMANA <= @DiaSemanaF ")
                oCmd.Parameters.AddWithValue("@DiaSemanaF", Filtro.DiaSemanaF)
            End If

            If Filtro.LotacaoCodBase IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_BASE = @LotacaoCodBase ")
                oCmd.Parameters.AddWithValue("@LotacaoCodBase", Filtro.LotacaoCodBase)
            End If

            If Filtro.LotacaoCodBaseI IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_BASE >= @LotacaoCodBaseI ")
                oCmd.Parameters.AddWithValue("@LotacaoCodBaseI", Filtro.LotacaoCodBaseI)
            End If

            If Filtro.LotacaoCodBaseF IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_BASE <= @LotacaoCodBaseF ")
                oCmd.Parameters.AddWithValue("@LotacaoCodBaseF", Filtro.LotacaoCodBaseF)
            End If

            If Filtro.LotacaoCodCentral IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_CENTRAL = @LotacaoCodCentral ")
                oCmd.Parameters.AddWithValue("@LotacaoCodCentral", Filtro.LotacaoCodCentral)
            End If

            If Filtro.LotacaoCodCentralI IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_CENTRAL >= @LotacaoCodCentralI ")
                oCmd.Parameters.AddWithValue("@LotacaoCodCentralI", Filtro.LotacaoCodCentralI)
            End If

            If Filtro.LotacaoCodCentralF IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_CENTRAL <= @LotacaoCodCentralF ")
                oCmd.Parameters.AddWithValue("@LotacaoCodCentralF", Filtro.LotacaoCodCentralF)
            End If

            If Filtro.LotacaoCodEquipe IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_EQUIPE = @LotacaoCodEquipe ")
                oCmd.Parameters.AddWithValue("@LotacaoCodEquipe", Filtro.LotacaoCodEquipe)
            End If

            If Filtro.LotacaoCodEquipeI IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_EQUIPE >= @LotacaoCodEquipeI ")
                oCmd.Parameters.AddWithValue("@LotacaoCodEquipeI", Filtro.LotacaoCodEquipeI)
            End If

            If Filtro.LotacaoCodEquipeF IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_EQUIPE <= @LotacaoCodEquipeF ")
                oCmd.Parameters.AddWithValue("@LotacaoCodEquipeF", Filtro.LotacaoCodEquipeF)
            End If

            If Filtro.LotacaoCodHosp IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_HOSP = @LotacaoCodHosp ")
                oCmd.Parameters.AddWithValue("@LotacaoCodHosp", Filtro.LotacaoCodHosp)
            End If

            If Filtro.LotacaoCodHospI IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_HOSP >= @LotacaoCodHospI ")
                oCmd.Parameters.AddWithValue("@LotacaoCodHospI", Filtro.LotacaoCodHospI)
            End If

            If Filtro.LotacaoCodHospF IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_HOSP <= @LotacaoCodHospF ")
                oCmd.Parameters.AddWithValue("@LotacaoCodHospF", Filtro.LotacaoCodHospF)
            End If

            If Filtro.LotacaoCodTurnosHorarios IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_TURNOS_HORARIOS = @LotacaoCodTurnosHorarios ")
                oCmd.Parameters.AddWithValue("@LotacaoCodTurnosHorarios", Filtro.LotacaoCodTurnosHorarios)
            End If

            If Filtro.LotacaoCodTurnosHorariosI IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_TURNOS_HORARIOS >= @LotacaoCodTurnosHorariosI ")
                oCmd.Parameters.AddWithValue("@LotacaoCodTurnosHorariosI", Filtro.LotacaoCodTurnosHorariosI)
            End If

            If Filtro.LotacaoCodTurnosHorariosF IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	LOTACAO_COD_TURNOS_HORARIOS <= @LotacaoCodTurnosHorariosF ")
                oCmd.Parameters.AddWithValue("@LotacaoCodTurnosHorariosF", Filtro.LotacaoCodTurnosHorariosF)
            End If

            If Filtro.Peso IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	PESO = @Peso ")
                oCmd.Parameters.AddWithValue("@Peso", Filtro.Peso)
            End If

            If Filtro.PesoI IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	PESO >= @PesoI ")
                oCmd.Parameters.AddWithValue("@PesoI", Filtro.PesoI)
            End If

            If Filtro.PesoF IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	PESO <= @PesoF ")
                oCmd.Parameters.AddWithValue("@PesoF", Filtro.PesoF)
            End If

            If Filtro.TipoLotacao IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	TIPO_LOTACAO = @TipoLotacao ")
                oCmd.Parameters.AddWithValue("@TipoLotacao", Filtro.TipoLotacao)
            End If

            If Filtro.TipoLotacaoI IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	TIPO_LOTACAO >= @TipoLotacaoI ")
                oCmd.Parameters.AddWithValue("@TipoLotacaoI", Filtro.TipoLotacaoI)
            End If

            If Filtro.TipoLotacaoF IsNot Nothing Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	TIPO_LOTACAO <= @TipoLotacaoF ")
                oCmd.Parameters.AddWithValue("@TipoLotacaoF", Filtro.TipoLotacaoF)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds the column list shared by every read that goes through CarregaDR; each column
    ''' CarregaDR reads must appear here, and the space after the table name lets callers append a
    ''' WHERE or MontaFiltros output directly.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT	COD_PESSOA ")
        sb.Append("	,COD_TPP ")
        sb.Append("	,COD_TURNO ")
        sb.Append("	,COM_DESCANSO ")
        sb.Append("	,DIA_SEMANA ")
        sb.Append("	,LOTACAO_COD_BASE ")
        sb.Append("	,LOTACAO_COD_CENTRAL ")
        sb.Append("	,LOTACAO_COD_EQUIPE ")
        sb.Append("	,LOTACAO_COD_HOSP ")
        sb.Append("	,LOTACAO_COD_TURNOS_HORARIOS ")
        sb.Append("	,PESO ")
        sb.Append("	,TIPO_LOTACAO ")
        ' The timestamp is read as INT, and Salva compares it in that form for its concurrency
        ' check, so both sides must change together.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	TURNOS_PREFERENCIA_PROFISSIONAIS ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies one reader row into obj's backing fields by column name, so column order in SqlSelect
    ''' does not matter. A database NULL sets the field to Nothing instead of keeping the earlier
    ''' value, so a reused object carries no data over from a previous load.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTurnoPreferenciaProfissional)
        If oDR.Item("COD_PESSOA") IsNot DBNull.Value Then obj._CodPessoa = oDR.Item("COD_PESSOA") Else obj._CodPessoa = Nothing
        If oDR.Item("COD_TPP") IsNot DBNull.Value Then obj._CodTpp = oDR.Item("COD_TPP") Else obj._CodTpp = Nothing
        If oDR.Item("COD_TURNO") IsNot DBNull.Value Then obj._CodTurno = oDR.Item("COD_TURNO") Else obj._CodTurno = Nothing
        If oDR.Item("COM_DESCANSO") IsNot DBNull.Value Then obj._ComDescanso = oDR.Item("COM_DESCANSO") Else obj._ComDescanso = Nothing
        If oDR.Item("DIA_SEMANA") IsNot DBNull.Value Then obj._DiaSemana = oDR.Item("DIA_SEMANA") Else obj._DiaSemana = Nothing
        If oDR.Item("LOTACAO_COD_BASE") IsNot DBNull.Value Then obj._LotacaoCodBase = oDR.Item("LOTACAO_COD_BASE") Else obj._LotacaoCodBase = Nothing
        If oDR.Item("LOTACAO_COD_CENTRAL") IsNot DBNull.Value Then obj._LotacaoCodCentral = oDR.Item("LOTACAO_COD_CENTRAL") Else obj._LotacaoCodCentral = Nothing
        If oDR.Item("LOTACAO_COD_EQUIPE") IsNot DBNull.Value Then obj._LotacaoCodEquipe = oDR.Item("LOTACAO_COD_EQUIPE") Else obj._LotacaoCodEquipe = Nothing
        If oDR.Item("LOTACAO_COD_HOSP") IsNot DBNull.Value Then obj._LotacaoCodHosp = oDR.Item("LOTACAO_COD_HOSP") Else obj._LotacaoCodHosp = Nothing
        If oDR.Item("LOTACAO_COD_TURNOS_HORARIOS") IsNot DBNull.Value Then obj._LotacaoCodTurnosHorarios = oDR.Item("LOTACAO_COD_TURNOS_HORARIOS") Else obj._LotacaoCodTurnosHorarios = Nothing
        If oDR.Item("PESO") IsNot DBNull.Value Then obj._Peso = oDR.Item("PESO") Else obj._Peso = Nothing
        If oDR.Item("TIPO_LOTACAO") IsNot DBNull.Value Then obj._TipoLotacao = oDR.Item("TIPO_LOTACAO") Else obj._TipoLotacao = Nothing
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then obj._Tstamp = oDR.Item("TSTAMP") Else obj._Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Inserts obj when it has no COD_TPP and updates it otherwise, then reads back key and
    ''' timestamp so obj matches the stored row. When Trans is Nothing it opens its own connection
    ''' and transaction and commits or rolls them back itself; a caller's transaction is never
    ''' committed or rolled back here.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTurnoPreferenciaProfissional, Optional ByVal Trans As Object = Nothing)
        Dim insert As Boolean
        Dim externalTrans As Boolean
        Dim cn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing
        If Trans Is Nothing Then
            externalTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")), e)
            End Try
        Else
            externalTrans = True
            cn = Trans.Connection
        End If

        Try
            ' The method's own transaction makes the write and the read-backs below commit or fail
            ' together.
            If Not externalTrans Then Trans = cn.BeginTransaction

            Using cmd As New SqlCommand
                cmd.Connection = cn
                cmd.Transaction = Trans
                sb = New StringBuilder
                With cmd
                    ' A missing COD_TPP selects the insert path; the column is left out of the
                    ' INSERT and its value is read from the identity afterwards.
                    If obj._CodTpp Is Nothing Then
                        insert = True
                        sb.Append("INSERT INTO TURNOS_PREFERENCIA_PROFISSIONAIS( ")
                        sb.Append("	COD_PESSOA ")
                        sb.Append("	,COD_TURNO ")
                        sb.Append("	,COM_DESCANSO ")
                        sb.Append("	,DIA_SEMANA ")
                        sb.Append("	,LOTACAO_COD_BASE ")
                        sb.Append("	,LOTACAO_COD_CENTRAL ")
                        sb.Append("	,LOTACAO_COD_EQUIPE ")
                        sb.Append("	,LOTACAO_COD_HOSP ")
                        sb.Append("	,LOTACAO_COD_TURNOS_HORARIOS ")
                        sb.Append("	,PESO ")
                        sb.Append("	,TIPO_LOTACAO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_PESSOA ")
                        sb.Append("	,@COD_TURNO ")
                        sb.Append("	,@COM_DESCANSO ")
                        sb.Append("	,@DIA_SEMANA ")
                        sb.Append("	,@LOTACAO_COD_BASE ")
                        sb.Append("	,@LOTACAO_COD_CENTRAL ")
                        sb.Append("	,@LOTACAO_COD_EQUIPE ")
                        sb.Append("	,@LOTACAO_COD_HOSP ")
                        sb.Append("	,@LOTACAO_COD_TURNOS_HORARIOS ")
                        sb.Append("	,@PESO ")
                        sb.Append("	,@TIPO_LOTACAO ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE TURNOS_PREFERENCIA_PROFISSIONAIS SET ")
                        sb.Append("	COD_PESSOA = @COD_PESSOA ")
                        sb.Append("	,COD_TURNO = @COD_TURNO ")
                        sb.Append("	,COM_DESCANSO = @COM_DESCANSO ")
                        sb.Append("	,DIA_SEMANA = @DIA_SEMANA ")
                        sb.Append("	,LOTACAO_COD_BASE = @LOTACAO_COD_BASE ")
                        sb.Append("	,LOTACAO_COD_CENTRAL = @LOTACAO_COD_CENTRAL ")
                        sb.Append("	,LOTACAO_COD_EQUIPE = @LOTACAO_COD_EQUIPE ")
                        sb.Append("	,LOTACAO_COD_HOSP = @LOTACAO_COD_HOSP ")
                        sb.Append("	,LOTACAO_COD_TURNOS_HORARIOS = @LOTACAO_COD_TURNOS_HORARIOS ")
                        sb.Append("	,PESO = @PESO ")
                        sb.Append("	,TIPO_LOTACAO = @TIPO_LOTACAO ")
                        sb.Append("WHERE	COD_TPP = @COD_TPP ")
                        .Parameters.AddWithValue("@COD_TPP", obj._CodTpp.Value)
                        ' The update matches only while the stored timestamp, cast to INT, still
                        ' equals the one obj was loaded with; once the row has been saved
                        ' elsewhere the values differ and no row is updated.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' Each nullable field is sent as its value or as DBNull with an explicit
                    ' SqlDbType, since there is no value from which to infer the type.
                    If obj._CodPessoa IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_PESSOA", obj._CodPessoa.Value)
                    Else
                        .Parameters.Add("@COD_PESSOA", SqlDbType.Int)
                        .Parameters("@COD_PESSOA").Value = DBNull.Value
                    End If
                    If obj._CodTurno IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_TURNO", obj._CodTurno.Value)
                    Else
                        .Parameters.Add("@COD_TURNO", SqlDbType.Int)
                        .Parameters("@COD_TURNO").Value = DBNull.Value
                    End If
                    If obj._ComDescanso IsNot Nothing Then
                        .Parameters.AddWithValue("@COM_DESCANSO", obj._ComDescanso.Value)
                    Else
                        ' COM_DESCANSO is the only Bit parameter; the other nullable parameters
                        ' are Int.
                        .Parameters.Add("@COM_DESCANSO", SqlDbType.Bit)
                        .Parameters("@COM_DESCANSO").Value = DBNull.Value
                    End If
                    If obj._DiaSemana IsNot Nothing Then
                        .Parameters.AddWithValue("@DIA_SEMANA", obj._DiaSemana.Value)
                    Else
                        .Parameters.Add("@DIA_SEMANA", SqlDbType.Int)
                        .Parameters("@DIA_SEMANA").Value = DBNull.Value
                    End If
                    If obj._LotacaoCodBase IsNot Nothing Then
                        .Parameters.AddWithValue("@LOTACAO_COD_BASE", obj._LotacaoCodBase.Value)
                    Else
                        .Parameters.Add("@LOTACAO_COD_BASE", SqlDbType.Int)
                        .Parameters("@LOTACAO_COD_BASE").Value = DBNull.Value
                    End If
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
                    If obj._LotacaoCodHosp IsNot Nothing Then
                        .Parameters.AddWithValue("@LOTACAO_COD_HOSP", obj._LotacaoCodHosp.Value)
                    Else
                        .Parameters.Add("@LOTACAO_COD_HOSP", SqlDbType.Int)
                        .Parameters("@LOTACAO_COD_HOSP").Value = DBNull.Value
                    End If
                    If obj._LotacaoCodTurnosHorarios IsNot Nothing Then
                        .Parameters.AddWithValue("@LOTACAO_COD_TURNOS_HORARIOS", obj._LotacaoCodTurnosHorarios.Value)
                    Else
                        .Parameters.Add("@LOTACAO_COD_TURNOS_HORARIOS", SqlDbType.Int)
                        .Parameters("@LOTACAO_COD_TURNOS_HORARIOS").Value = DBNull.Value
                    End If
                    If obj._Peso IsNot Nothing Then
                        .Parameters.AddWithValue("@PESO", obj._Peso.Value)
                    Else
                        .Parameters.Add("@PESO", SqlDbType.Int)
                        .Parameters("@PESO").Value = DBNull.Value
                    End If
                    If obj._TipoLotacao IsNot Nothing Then
                        .Parameters.AddWithValue("@TIPO_LOTACAO", obj._TipoLotacao.Value)
                    Else
                        .Parameters.Add("@TIPO_LOTACAO", SqlDbType.Int)
                        .Parameters("@TIPO_LOTACAO").Value = DBNull.Value
                    End If
                    .CommandText = sb.ToString
                    ' Zero rows affected means, for an update, that the key is gone or the
                    ' timestamp no longer matches. The error is recorded, the method's own
                    ' transaction is rolled back, and Exit Try skips the read-backs; Finally still
                    ' runs and the error is thrown after it.
                    If .ExecuteNonQuery = 0 Then
                        ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")))
                        If Not externalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With
                ' The identity read runs on the same connection and transaction as the insert, so
                ' it sees the value just generated; a new row given 120 sets obj._CodTpp to 120.
                If insert Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodTpp = New Nullable(Of Integer)(CInt(cmd.ExecuteScalar))
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                cmd.Parameters.Clear()
                cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TURNOS_PREFERENCIA_PROFISSIONAIS WHERE COD_TPP = @COD_TPP"
                cmd.Parameters.AddWithValue("@COD_TPP", obj._CodTpp.Value)
                obj._Tstamp = CInt(cmd.ExecuteScalar)
            End Using
            ' Commit comes after both read-backs, so obj's new key and timestamp belong to the
            ' committed row when the method owns the transaction.
            If Not externalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch e As SqlException
            ' A duplicate-key error is reported as an already registered record, naming COD_PESSOA
            ' and COD_TURNO as the pair that may not repeat; any other SQL error becomes a generic
            ' save error.
            If e.Number = SQL_CHAVE_DUPLICADA Or e.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTurnosPreferenciasProfissionaisColCOD_PESSOA"), ML.Valor("frmTurnosPreferenciasProfissionaisColCOD_TURNO"))), e)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")), e)
            End If
            If Not externalTrans AndAlso Trans IsNot Nothing Then
                ' A transaction whose Connection is Nothing has already ended, so Rollback is
                ' called only while it is live, which keeps a second error from replacing the
                ' first.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' This throw still passes through Finally, which resets a failed insert and releases
            ' the connection.
            Throw ex
        Catch e As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")), e)
            If Not externalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ex
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If insert AndAlso ex IsNot Nothing Then obj._CodTpp = Nothing : obj._Tstamp = Nothing
            ' Releasing in Finally frees a connection this method opened on success, on Exit Try
            ' and on every throw.
            If Not externalTrans Then DBControl.ReleaseDBConnection(cn)
        End Try
        ' Reached with an error only through the Exit Try path, after zero rows were affected.
        If ex IsNot Nothing Then Throw ex
    End Sub

    '*******************************************************************
    '* Remove os registros do objeto em questão
    '*******************************************************************
    Public Shared Sub Remove(ByRef obj As BOTurnoPreferenciaProfissional, Optional ByVal Trans As Object = Nothing)
        ' Deletes the row whose COD_TPP obj holds, inside its own transaction when none is passed.
        ' No timestamp is checked and the affected-row count is not examined, so a key with no
        ' matching row completes without error, and obj's fields are left as they were.
        Dim cn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim ex As ApplicationException = Nothing
        Dim externalTrans As Boolean
        If Trans Is Nothing Then
            externalTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")), e)
            End Try
        Else
            externalTrans = True
            cn = Trans.Connection
        End If
        Try
            If Not externalTrans Then Trans = cn.BeginTransaction

            Using cmd As New SqlCommand
                cmd.Connection = cn
                cmd.Transaction = Trans
                With cmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM TURNOS_PREFERENCIA_PROFISSIONAIS ")
                    sb.Append("WHERE	COD_TPP = @COD_TPP ")
                    ' obj._CodTpp must have a value; an empty one throws here and is reported as a
                    ' removal error.
                    .Parameters.AddWithValue("@COD_TPP", obj._CodTpp.Value)
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            End Using
            If Not externalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch e As SqlException
            ' SQL_POSSUI_DEPENDENCIAS is the error number that selects the dependency message; any
            ' other SQL error gets the generic removal text.
            If e.Number = SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")), e)
            Else
                ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")), e)
            End If
            If Not externalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch e As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTURNOS_PREFERENCIA_PROFISSIONAISSingular")), e)
            If Not externalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike Salva, errors here are held in ex and thrown only after a connection this method
        ' opened is released.
        If Not externalTrans Then DBControl.ReleaseDBConnection(cn)
        If ex IsNot Nothing Then Throw ex
    End Sub

End Class
