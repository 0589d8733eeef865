' Reads and writes rows of the ALERTAS_CERCA_USUARIOS table for BOAlertaCercaUsuario objects
' through ADO.NET commands on SQL Server. The methods share one pattern: they take a connection
' from DBControl when no transaction is passed, or reuse the transaction's connection when one is.
' They then run the command, wrap any failure in an ApplicationException, and release only a
' connection they took themselves. The loaders share SqlSelect for the column list, MontaFiltros
' for optional WHERE clauses and CarregaDR to copy a reader row into an object, so these three
' must agree on column names and the P alias. Salva and Remove open and commit their own
' transaction only when the caller supplies none, and Salva uses an integer-cast TSTAMP to detect
' that a row changed since it was loaded.
Imports SyleNia
Imports TeldeRex
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Holds only Shared members and keeps no state between calls; each method works on a
''' BOAlertaCercaUsuario passed in, or on new ones it returns.
''' </summary>
Public Class DBAlertaCercaUsuario
    ' Carrega
    Public Overloads Shared Function Carrega(ByRef obj As BOAlertaCercaUsuario, CodAcu As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim dbconn As SqlConnection = Nothing
        ' Trans is typed Object, so Trans.Connection and the later assignment to the command's
        ' Transaction are late-bound and expect a SqlTransaction.
        If Trans Is Nothing Then
            Try
                dbconn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' A connection failure is thrown straight away, before any reader exists, so there
                ' is nothing to release on this path.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")), ex)
            End Try
        Else
            dbconn = Trans.Connection
        End If
        Dim sb As StringBuilder
        ' Query errors are stored rather than thrown, so the connection can be released first and
        ' the exception raised afterwards.
        Dim errConstraint As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bRet As Boolean = False
        Try
            sb = New StringBuilder()
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_ACU = @COD_ACU ")
            Using Gravacmd As New SqlCommand(sb.ToString(), dbconn)
                Gravacmd.Parameters.AddWithValue("@COD_ACU", CodAcu)
                ' A command on a connection with an open local transaction must carry that
                ' transaction, or SqlClient refuses to run it.
                If Trans IsNot Nothing Then
                    Gravacmd.Transaction = Trans
                End If
                dr = Gravacmd.ExecuteReader()
                ' Only the first row is read, since COD_ACU identifies a single row.
                If dr.Read() Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
        Catch ex As Exception
            ' On failure the reader may still be open, so it is closed before the connection is
            ' handed back.
            DBControl.FechaDataReader(dr)
            errConstraint = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")), ex)
        End Try
        ' A connection taken from the caller's transaction belongs to the caller and is left open.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(dbconn)
        End If
        If errConstraint IsNot Nothing Then
            Throw errConstraint
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Loads by the pair COD_AC and COD_USUARIO, with the same result and obj handling as Carrega.
    ''' If either argument has no value, .Value throws inside the Try, so the caller receives the
    ''' wrapped load error rather than the raw exception.
    ''' </summary>
    Public Overloads Shared Function CarregaAK1(ByRef obj As BOAlertaCercaUsuario, CodAc As Integer?, CodUsuario As Integer?, Optional ByVal Trans As Object = Nothing)
        Dim dbconn As SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                dbconn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")), ex)
            End Try
        Else
            dbconn = Trans.Connection
        End If
        Dim sb As StringBuilder
        Dim errConstraint As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bRet As Boolean = False
        Try
            Using cmdCarrega As New SqlClient.SqlCommand()
                sb = New StringBuilder()
                sb.Append(SqlSelect())
                ' The two conditions are joined with AND, so a row must match both columns; if
                ' several rows match, only the first one read is kept.
                sb.Append("WHERE  COD_AC = @COD_AC ")
                cmdCarrega.Parameters.AddWithValue("@COD_AC", CodAc.Value)
                sb.Append("AND  COD_USUARIO = @COD_USUARIO ")
                cmdCarrega.Parameters.AddWithValue("@COD_USUARIO", CodUsuario.Value)
                cmdCarrega.CommandText = sb.ToString()
                cmdCarrega.Connection = dbconn
                If Trans IsNot Nothing Then
                    cmdCarrega.Transaction = Trans
                End If
                dr = cmdCarrega.ExecuteReader()
                If dr.Read() Then
                    bRet = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' Clearing dr after Close keeps the Catch block from passing an already closed
                ' reader to FechaDataReader.
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            errConstraint = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(dbconn)
        End If
        If errConstraint IsNot Nothing Then
            Throw errConstraint
        End If
        Return bRet
    End Function

    ' CarregaLista
    Public Overloads Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroAlertaCercaUsuario, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Fills oList.Items with one ListItem per matching row. Each item's text is "COD_AC -
        ' COD_USUARIO" and its value is COD_ACU. Filtro is applied, and every COD_ACU listed in
        ' oExceptionList is left out. Both lists are late-bound Object arguments that must expose
        ' an Items collection, and the connection comes from UseDB rather than from an object.
        Dim dbconn As SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                dbconn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")), ex)
            End Try
        Else
            dbconn = Trans.Connection
        End If
        Dim sb As StringBuilder
        Dim errConstraint As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Try
            Using Gravacmd As New SqlCommand()
                ' Montando Select
                sb = New StringBuilder()
                ' With nMaxReg 50 the statement starts "SELECT TOP 50 "; zero or a negative value
                ' adds no limit.
                sb.Append("SELECT	" & If(nMaxReg > 0, String.Format("TOP {0} ", nMaxReg.ToString()), ""))
                ' Column 1 builds the display text, so COD_AC 5 and COD_USUARIO 12 give "5 - 12".
                ' Column 0 is the key used as the item value.
                sb.Append("COD_ACU, CAST(COD_AC AS VARCHAR(20)) + ' - ' + CAST(COD_USUARIO AS VARCHAR(20)) ")
                sb.Append("FROM	ALERTAS_CERCA_USUARIOS AS P ")
                ' Filtro
                MontaFiltros(Filtro, sb, Gravacmd, bWhere)
                ' A Nothing or empty exception list adds no clause at all, so an empty NOT IN ()
                ' is never produced.
                If (oExceptionList IsNot Nothing) AndAlso (oExceptionList.Items.Count > 0) Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_ACU NOT IN ( ")
                    Dim sNotIn As New StringBuilder()
                    For Each li As ListItem In oExceptionList.Items
                        If sNotIn.Length > 0 Then
                            sNotIn.Append(",")
                        End If
                        ' Each value is parsed as an integer and written back as digits. A value
                        ' such as "abc" throws FormatException, which the Catch turns into the
                        ' list-load error. Values "3" and "7" produce COD_ACU NOT IN ( 3,7 ).
                        sNotIn.Append(Integer.Parse(li.Value).ToString())
                    Next
                    sb.Append(sNotIn.ToString())
                    sb.Append(" ) ")
                End If
                ' Ordem
                sb.Append("ORDER BY 2 ")
                ' The ORDER BY 2 above sorts by the text column, so ordering is by string: "10 -
                ' 1" comes before "5 - 12".
                Gravacmd.CommandText = sb.ToString()
                Gravacmd.Connection = dbconn
                If Trans IsNot Nothing Then
                    Gravacmd.Transaction = Trans
                End If
                dr = Gravacmd.ExecuteReader()
                ' The list is cleared only after the query has run, so a failing query leaves the
                ' previous items in place.
                oList.Items.Clear()
                While dr.Read
                    oList.Items.Add(New ListItem(Convert.ToString(dr(1)), dr(0)))
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            errConstraint = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabALERTAS_CERCA_USUARIOSPlural")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(dbconn)
        End If
        If errConstraint IsNot Nothing Then
            Throw errConstraint
        End If
    End Sub

    ' Rotina auxiliar para montagem de filtros dinâmicos para a pesquisa
    Protected Shared Sub MontaFiltros(Filtro As FiltroAlertaCercaUsuario, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' Appends one condition for each Filtro property that has a value, in a fixed order, and
        ' binds each one to its own named parameter on oCmd. bWhere is shared with the caller: the
        ' first condition writes WHERE and sets it, and later ones write AND. A caller that
        ' already wrote WHERE must therefore pass True. A Nothing Filtro, or one with no values
        ' set, leaves sb and oCmd unchanged.
        If Filtro IsNot Nothing Then
            If Filtro.CodAc.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Conditions use the P alias, so the caller's FROM clause must name the table AS
                ' P, as SqlSelect and the list query do.
                sb.Append("	P.COD_AC = @CodAc ")
                oCmd.Parameters.AddWithValue("@CodAc", Filtro.CodAc.Value)
            End If
            If Filtro.CodAcI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_AC >= @CodAcI ")
                oCmd.Parameters.AddWithValue("@CodAcI", Filtro.CodAcI.Value)
            End If
            If Filtro.CodAcF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_AC <= @CodAcF ")
                oCmd.Parameters.AddWithValue("@CodAcF", Filtro.CodAcF.Value)
            End If
            If Filtro.CodAcu.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ACU = @CodAcu ")
                oCmd.Parameters.AddWithValue("@CodAcu", Filtro.CodAcu.Value)
            End If
            If Filtro.CodAcuI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ACU >= @CodAcuI ")
                oCmd.Parameters.AddWithValue("@CodAcuI", Filtro.CodAcuI.Value)
            End If
            If Filtro.CodAcuF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ACU <= @CodAcuF ")
                oCmd.Parameters.AddWithValue("@CodAcuF", Filtro.CodAcuF.Value)
            End If
            If Filtro.CodUsuario.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO = @CodUsuario ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If
            If Filtro.CodUsuarioI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
                oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
            End If
            If Filtro.CodUsuarioF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
                oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
            End If

            If Filtro.DatahoraCiencia.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_CIENCIA = @DatahoraCiencia ")
                oCmd.Parameters.AddWithValue("@DatahoraCiencia", Filtro.DatahoraCiencia.Value)

            End If
            If Filtro.DatahoraCienciaI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_CIENCIA >= @DatahoraCienciaI ")
                oCmd.Parameters.AddWithValue("@DatahoraCienciaI", Filtro.DatahoraCienciaI.Value)

            End If
            If Filtro.DatahoraCienciaF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_CIENCIA <= @DatahoraCienciaF ")
                oCmd.Parameters.AddWithValue("@DatahoraCienciaF", Filtro.DatahoraCienciaF.Value)

            End If
            If Filtro.DatahoraExibicao.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_EXIBICAO = @DatahoraExibicao ")
                oCmd.Parameters.AddWithValue("@DatahoraExibicao", Filtro.DatahoraExibicao.Value)

            End If
            If Filtro.DatahoraExibicaoI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_EXIBICAO >= @DatahoraExibicaoI ")
                oCmd.Parameters.AddWithValue("@DatahoraExibicaoI", Filtro.DatahoraExibicaoI.Value)

            End If
            If Filtro.DatahoraExibicaoF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_EXIBICAO <= @DatahoraExibicaoF ")
                oCmd.Parameters.AddWithValue("@DatahoraExibicaoF", Filtro.DatahoraExibicaoF.Value)

            End If
            ' NAO_PERTURBAR is filtered with the same exact and bound pattern; Salva binds its
            ' null value with a DateTime type.
            If Filtro.NaoPerturbar.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NAO_PERTURBAR = @NaoPerturbar ")
                oCmd.Parameters.AddWithValue("@NaoPerturbar", Filtro.NaoPerturbar.Value)

            End If
            If Filtro.NaoPerturbarI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NAO_PERTURBAR >= @NaoPerturbarI ")
                oCmd.Parameters.AddWithValue("@NaoPerturbarI", Filtro.NaoPerturbarI.Value)

            End If
            If Filtro.NaoPerturbarF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NAO_PERTURBAR <= @NaoPerturbarF ")
                oCmd.Parameters.AddWithValue("@NaoPerturbarF", Filtro.NaoPerturbarF.Value)

            End If
            ' The timestamp value is written into the SQL text instead of being bound, and the
            ' test is strictly greater. Timestamp 500 returns only rows whose integer stamp is
            ' above 500.
            If Filtro.Timestamp.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
        End If
    End Sub

    ' Select básico para suportar consultas
    Protected Shared Function SqlSelect() As String
        ' Builds the column list that CarregaDR reads by name, so renaming or dropping a column
        ' here breaks CarregaDR. The text ends at the FROM clause with no WHERE, leaving
        ' conditions to MontaFiltros or the caller.
        Dim sb As StringBuilder
        sb = New StringBuilder()
        ' SELECT appears only at the start of this text, which lets CarregaArray insert TOP by
        ' replacing that word.
        sb.Append("SELECT	COD_AC ")
        sb.Append("	,COD_ACU ")
        sb.Append("	,COD_USUARIO ")
        sb.Append("	,DATAHORA_CIENCIA ")
        sb.Append("	,DATAHORA_EXIBICAO ")
        sb.Append("	,NAO_PERTURBAR ")
        ' TSTAMP is returned cast to INT, so the business object holds an integer. Salva casts the
        ' row's TSTAMP to INT the same way to compare, so the two casts must stay in step.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	ALERTAS_CERCA_USUARIOS AS P ")
        Return sb.ToString()
    End Function

    ' CarregaArray
    Public Overloads Shared Function CarregaArray(Filtro As FiltroAlertaCercaUsuario, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAlertaCercaUsuario()
        ' Returns each row matching Filtro as a new BOAlertaCercaUsuario, up to nMaxReg rows when
        ' that is positive. No match gives an empty array, and a Nothing filter returns the whole
        ' table. No ORDER BY is added, so rows come in whatever order the server returns them.
        Dim dbconn As SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                dbconn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("Alerta Cerca Usuário: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            dbconn = Trans.Connection
        End If
        Dim sb As StringBuilder
        Dim errConstraint As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        ' Inicializacao do Array de retorno
        Dim aRet As New ArrayList
        Dim oItem As BOAlertaCercaUsuario
        Try
            Using cmdCarregaArray As New SqlClient.SqlCommand()

                ' Montando Select
                sb = New StringBuilder()
                sb.Append(SqlSelect())
                ' Replace runs before any filter is appended, on text holding a single SELECT, so
                ' nMaxReg 10 turns only the start into "SELECT TOP 10".
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))

                ' Filtro
                MontaFiltros(Filtro, sb, cmdCarregaArray, bWhere)

                cmdCarregaArray.CommandText = sb.ToString()
                cmdCarregaArray.Connection = dbconn
                If Trans IsNot Nothing Then
                    cmdCarregaArray.Transaction = Trans
                End If
                dr = cmdCarregaArray.ExecuteReader()
                While dr.Read
                    ' A fresh object is needed for each row because CarregaDR writes into the
                    ' instance it is given.
                    oItem = New BOAlertaCercaUsuario
                    CarregaDR(dr, oItem)
                    aRet.Add(oItem)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            errConstraint = New ApplicationException("Erro durante a carga do array de Alertas Cerca Usuário. ", ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(dbconn)
        End If
        If errConstraint IsNot Nothing Then
            Throw errConstraint
        End If
        ' ToArray with the element type yields a typed BOAlertaCercaUsuario array rather than an
        ' Object array.
        Return aRet.ToArray(GetType(BOAlertaCercaUsuario))
    End Function

    ''' <summary>
    ''' Retorna um array de AlertaCercaUsuario a partir de uma relação de chaves primarias.
    ''' </summary>
    ''' <param name="Chaves">Chaves primarias a serem recuperados.</param>
    ''' <param name="nMaxReg">Numero maximo de registros a serem retornados.</param>
    ''' <param name="Trans">Transacao de banco de dados a ser utilizada.</param>
    ''' <param name="UseDB">Conexao com o banco de dados a ser utilizada.</param>
    ''' <returns>Retorna um array de AlertaCercaUsuario</returns>
    Public Overloads Shared Function CarregaArray(Chaves As List(Of Integer), Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAlertaCercaUsuario()
        ' Nothing or an empty list returns an empty array without touching the database, which
        ' also keeps the IN list below from ever being empty.
        If Chaves Is Nothing OrElse Chaves.Count = 0 Then
            Return New BOAlertaCercaUsuario() {}
        End If

        Dim dbconn As SqlConnection = Nothing
        If Trans Is Nothing Then
            Try
                dbconn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("Alerta Cerca Usuário: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            dbconn = Trans.Connection
        End If

        Dim sb As StringBuilder
        Dim errConstraint As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing

        ' Inicializacao do Array de retorno
        Dim aRet As New ArrayList
        Dim oItem As BOAlertaCercaUsuario

        Try
            Using cmdCarregaArray As New SqlClient.SqlCommand()

                ' Montando Select
                sb = New StringBuilder()
                sb.Append(SqlSelect())
                ' nMaxReg caps the total number of rows returned, not the rows per key.
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))

                ' Chave Primaria (array)
                sb.Append(" WHERE COD_AC IN ( ")
                ' The keys are matched against COD_AC, not COD_ACU, so one key can bring back
                ' several rows with different COD_USUARIO values.
                Dim sKeys As New StringBuilder()
                For Each Id As Integer In Chaves
                    sKeys.Append(String.Format("{0}, ", Id))
                Next
                Dim keysString = sKeys.ToString()
                ' Each key is written as "n, ", so the last two characters are cut off: keys 4 and
                ' 9 give "4, 9, " and then "4, 9". Duplicate keys simply repeat in the list.
                keysString = keysString.Substring(0, keysString.Length - 2)
                sb.Append(keysString)
                sb.Append(" ) ")

                cmdCarregaArray.CommandText = sb.ToString()
                cmdCarregaArray.Connection = dbconn
                If Trans IsNot Nothing Then
                    cmdCarregaArray.Transaction = Trans
                End If
                dr = cmdCarregaArray.ExecuteReader()
                While dr.Read
                    oItem = New BOAlertaCercaUsuario
                    CarregaDR(dr, oItem)
                    aRet.Add(oItem)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            errConstraint = New ApplicationException("Erro durante a carga do array de Alertas Cerca Usuário. ", ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(dbconn)
        End If
        If errConstraint IsNot Nothing Then
            Throw errConstraint
        End If
        Return aRet.ToArray(GetType(BOAlertaCercaUsuario))
    End Function

    ' CarregaDR
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOAlertaCercaUsuario)
        ' Copies each column into the object's backing fields by column name, turning DBNull into
        ' Nothing so the nullable fields read as having no value. It writes the fields directly
        ' and needs all seven columns in the reader, including TSTAMP under that alias.
        If oDR("COD_AC") IsNot DBNull.Value Then
            obj._CodAc = oDR("COD_AC")
        Else
            obj._CodAc = Nothing
        End If
        If oDR("COD_ACU") IsNot DBNull.Value Then
            obj._CodAcu = oDR("COD_ACU")
        Else
            obj._CodAcu = Nothing
        End If
        If oDR("COD_USUARIO") IsNot DBNull.Value Then
            obj._CodUsuario = oDR("COD_USUARIO")
        Else
            obj._CodUsuario = Nothing
        End If
        If oDR("DATAHORA_CIENCIA") IsNot DBNull.Value Then
            obj._DatahoraCiencia = oDR("DATAHORA_CIENCIA")
        Else
            obj._DatahoraCiencia = Nothing
        End If
        If oDR("DATAHORA_EXIBICAO") IsNot DBNull.Value Then
            obj._DatahoraExibicao = oDR("DATAHORA_EXIBICAO")
        Else
            obj._DatahoraExibicao = Nothing
        End If
        If oDR("NAO_PERTURBAR") IsNot DBNull.Value Then
            obj._NaoPerturbar = oDR("NAO_PERTURBAR")
        Else
            obj._NaoPerturbar = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

    ' Salva
    Public Overloads Shared Sub Salva(ByRef obj As BOAlertaCercaUsuario, Optional ByVal Trans As Object = Nothing)
        ' Inserts or updates obj's row, then refreshes the generated COD_ACU and the stamp. No
        ' COD_ACU means a plain insert. A COD_ACU with SaveAs means an insert that keeps that
        ' COD_ACU. A COD_ACU without SaveAs means an update. Every failure reaches the caller as
        ' an ApplicationException, and a duplicate-key SqlException gets its own message.
        Dim dbconn As SqlConnection = Nothing
        Dim Insert As Boolean
        Dim bTransExterna As Boolean
        Dim sb As StringBuilder
        Dim errConstraint As ApplicationException = Nothing
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                dbconn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")), ex)
            End Try
        Else
            ' When a transaction is passed in, bTransExterna is True. The caller then owns commit,
            ' rollback and the connection, and this method neither begins nor ends a transaction.
            bTransExterna = True
            dbconn = Trans.Connection
        End If
        Try
            If Not bTransExterna Then
                ' The write, the identity read and the stamp read all run in this one transaction,
                ' so a failure in a later step also undoes the row written before it.
                Trans = dbconn.BeginTransaction()
            End If
            Using Gravacmd As New SqlClient.SqlCommand()
                Gravacmd.Connection = dbconn
                ' Trans may be the caller's, so every command in this method is bound to it.
                Gravacmd.Transaction = Trans
                ' Montando Insert Into
                sb = New StringBuilder()
                With Gravacmd
                    ' A new object with no COD_ACU takes this first branch. A loaded object with
                    ' COD_ACU 42 and SaveAs False takes the update branch.
                    If (Not obj._CodAcu.HasValue) Or (obj.SaveAs And obj._CodAcu.HasValue) Then
                        Insert = True
                        ' Option INSERT INTO
                        sb.Append("INSERT INTO ALERTAS_CERCA_USUARIOS( ")
                        sb.Append("	COD_AC ")
                        sb.Append("	,COD_USUARIO ")
                        sb.Append("	,DATAHORA_CIENCIA ")
                        sb.Append("	,DATAHORA_EXIBICAO ")
                        sb.Append("	,NAO_PERTURBAR ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_AC ")
                        sb.Append("	,@COD_USUARIO ")
                        sb.Append("	,@DATAHORA_CIENCIA ")
                        sb.Append("	,@DATAHORA_EXIBICAO ")
                        sb.Append("	,@NAO_PERTURBAR ")
                        sb.Append(") ")
                        ' With SaveAs and a COD_ACU, the row is inserted with the object's own
                        ' COD_ACU. Insert is cleared so no identity value is read back over it.
                        ' With no COD_ACU SaveAs stays a plain insert.
                        If obj.SaveAs AndAlso obj._CodAcu.HasValue Then
                            Insert = False
                            ' Both replacements put COD_ACU right after NAO_PERTURBAR, in the
                            ' column list and in the value list, so they stay aligned. The first
                            ' pattern cannot match the value list because of the @.
                            sb.Replace(",NAO_PERTURBAR", ",NAO_PERTURBAR ,COD_ACU ")
                            sb.Replace(",@NAO_PERTURBAR", ",@NAO_PERTURBAR ,@COD_ACU ")
                        End If
                    Else
                        ' Montando Update
                        sb.Append("UPDATE ALERTAS_CERCA_USUARIOS SET ")
                        sb.Append("	COD_AC = @COD_AC ")
                        sb.Append("	,COD_USUARIO = @COD_USUARIO ")
                        sb.Append("	,DATAHORA_CIENCIA = @DATAHORA_CIENCIA ")
                        sb.Append("	,DATAHORA_EXIBICAO = @DATAHORA_EXIBICAO ")
                        sb.Append("	,NAO_PERTURBAR = @NAO_PERTURBAR ")
                        sb.Append("WHERE	COD_ACU = @COD_ACU ")
                        .Parameters.AddWithValue("@COD_ACU", obj._CodAcu.Value)
                        ' The update matches only while the stored stamp still equals the one held
                        ' in obj. If another save changed the row in between, no row is affected
                        ' and the check below reports it.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' Reached only on the SaveAs insert path, since the update branch has already
                    ' bound @COD_ACU and runs only without SaveAs.
                    If obj.SaveAs AndAlso obj._CodAcu.HasValue Then
                        .Parameters.AddWithValue("@COD_ACU", obj._CodAcu.Value)
                    End If
                    ' Each nullable field without a value is bound as DBNull.Value with an
                    ' explicit SqlDbType, so the column is written as NULL.
                    If obj._CodAc.HasValue Then
                        .Parameters.AddWithValue("@COD_AC", obj._CodAc.Value)
                    Else
                        .Parameters.Add("@COD_AC", Data.SqlDbType.Int)
                        .Parameters("@COD_AC").Value = DBNull.Value
                    End If
                    If obj._CodUsuario.HasValue Then
                        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO", Data.SqlDbType.Int)
                        .Parameters("@COD_USUARIO").Value = DBNull.Value
                    End If
                    If obj._DatahoraCiencia.HasValue Then
                        .Parameters.AddWithValue("@DATAHORA_CIENCIA", obj._DatahoraCiencia.Value)
                    Else
                        .Parameters.Add("@DATAHORA_CIENCIA", Data.SqlDbType.DateTime)
                        .Parameters("@DATAHORA_CIENCIA").Value = DBNull.Value
                    End If
                    If obj._DatahoraExibicao.HasValue Then
                        .Parameters.AddWithValue("@DATAHORA_EXIBICAO", obj._DatahoraExibicao.Value)
                    Else
                        .Parameters.Add("@DATAHORA_EXIBICAO", Data.SqlDbType.DateTime)
                        .Parameters("@DATAHORA_EXIBICAO").Value = DBNull.Value
                    End If
                    If obj._NaoPerturbar.HasValue Then
                        .Parameters.AddWithValue("@NAO_PERTURBAR", obj._NaoPerturbar.Value)
                    Else
                        .Parameters.Add("@NAO_PERTURBAR", Data.SqlDbType.DateTime)
                        .Parameters("@NAO_PERTURBAR").Value = DBNull.Value
                    End If
                    ' Executando INSERT INTO/UPDATE...
                    .CommandText = sb.ToString()
                    ' Zero affected rows is treated as the row having changed or gone. With its
                    ' own transaction the method rolls back here; with the caller's it leaves the
                    ' rollback to the caller.
                    If .ExecuteNonQuery() = 0 Then
                        errConstraint = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")))
                        If Not bTransExterna Then
                            Trans.Rollback() : Trans.Dispose() : Trans = Nothing
                        End If
                        ' Exit Try skips the identity read, the stamp read and the commit. The
                        ' Finally block still runs, and the stored error is raised by the check at
                        ' the end.
                        Exit Try
                    End If
                End With
                ' Recarrega o campo gerado por identidade
                If Insert Then
                    ' The write's parameters are cleared before the command is reused for the
                    ' follow-up queries.
                    Gravacmd.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction right after the
                    ' insert, giving the last identity value generated in this session.
                    Gravacmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodAcu = CInt(Gravacmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    Gravacmd.Parameters.Clear()
                    Gravacmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM ALERTAS_CERCA_USUARIOS WHERE COD_ACU = @COD_ACU"
                    Gravacmd.Parameters.AddWithValue("@COD_ACU", obj._CodAcu.Value)
                    obj._Tstamp = CInt(Gravacmd.ExecuteScalar())
                End If
            End Using
            If Not bTransExterna Then
                ' The commit happens only after the write and both follow-up reads have succeeded.
                Trans.Commit() : Trans.Dispose() : Trans = Nothing
            End If
        Catch ex As SqlException
            ' Duplicate-key errors become a message naming COD_AC and COD_USUARIO as the pair that
            ' may not repeat. Any other SQL error becomes the generic save error.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                errConstraint = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular"), String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmAlertasCercasUsuariosColCOD_AC"), ML.Valor("frmAlertasCercasUsuariosColCOD_USUARIO"))), ex)
            Else
                errConstraint = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")), ex)
            End If
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                ' The rollback is skipped when the transaction no longer has a connection, which
                ' is the case for a SqlTransaction that has already completed.
                If Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            End If
            ' Throwing from this Catch still runs Finally, so the connection is released and the
            ' fields set by a failed insert are cleared.
            Throw errConstraint
        Catch ex As Exception
            errConstraint = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            End If
            Throw errConstraint
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If Insert AndAlso errConstraint IsNot Nothing Then obj._CodAcu = Nothing : obj._Tstamp = Nothing
            ' Only a connection this method opened is released; the caller's connection stays open
            ' for its transaction.
            If Not bTransExterna Then
                DBControl.ReleaseDBConnection(dbconn)
            End If
        End Try
        ' Reached only through the zero-rows path, where Exit Try left the error set without
        ' throwing it.
        If errConstraint IsNot Nothing Then
            Throw errConstraint
        End If
    End Sub

    ' Remove
    Public Overloads Shared Sub Remove(ByRef obj As BOAlertaCercaUsuario, Optional ByVal Trans As Object = Nothing)
        ' Deletes the row with obj's COD_ACU, in its own transaction unless Trans is given. The
        ' stamp is not checked and the affected row count is ignored, so deleting a row that no
        ' longer exists completes without error. obj keeps all its fields afterwards.
        Dim dbconn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim errConstraint As ApplicationException = Nothing
        Dim bTransExterna As Boolean
        If Trans Is Nothing Then
            bTransExterna = False
            Try
                dbconn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")), ex)
            End Try
        Else
            bTransExterna = True
            dbconn = Trans.Connection
        End If
        Try
            If Not bTransExterna Then
                Trans = dbconn.BeginTransaction()
            End If
            Using Gravacmd As New SqlClient.SqlCommand()
                Gravacmd.Connection = dbconn
                Gravacmd.Transaction = Trans
                With Gravacmd
                    ' Montando DELETE
                    sb = New StringBuilder()
                    sb.Append("DELETE FROM ALERTAS_CERCA_USUARIOS ")
                    sb.Append("WHERE	COD_ACU = @COD_ACU ")
                    ' An object without a COD_ACU fails here; the general Catch turns that into
                    ' the removal error and rolls back.
                    .Parameters.AddWithValue("@COD_ACU", obj._CodAcu.Value)
                    ' Executando DELETE
                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bTransExterna Then
                Trans.Commit() : Trans.Dispose() : Trans = Nothing
            End If
        Catch ex As SqlException
            ' SQL_POSSUI_DEPENDENCIAS gets the WErroDependenciaF message; any other SQL error gets
            ' the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                errConstraint = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")), ex)
            Else
                errConstraint = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")), ex)
            End If
            ' Unlike in Salva, these Catch blocks only record the error, so the connection is
            ' released below before the error is thrown.
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            End If
        Catch ex As Exception
            errConstraint = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabALERTAS_CERCA_USUARIOSSingular")), ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            End If
        End Try
        If Not bTransExterna Then
            DBControl.ReleaseDBConnection(dbconn)
        End If
        If errConstraint IsNot Nothing Then
            Throw errConstraint
        End If
    End Sub

End Class
