' Maps rows of the ENCAMINHAMENTOS table to and from BOEncaminhamento objects, and builds
' DataTables of routing data by hospital, specialty, day and zero-vacancy flag. The object loaders
' share one pipeline: SqlSelect supplies the column list under alias P, MontaFiltros appends
' WHERE/AND clauses with matching parameters, and CarregaDR copies each reader row into the
' object's fields. Salva writes those same fields back. Each method either runs on the connection
' of a transaction passed in, leaving commit and release to the caller, or takes its own
' connection from DBControl and releases it. Failures after the connection is open are wrapped in
' ApplicationException and reach the caller only once that connection has been released.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Public Class DBEncaminhamento

    Friend BOEncaminhamento As Object

    ''' <summary>
    ''' Loads one routing row by its key into obj and returns True. When no row matches it returns
    ''' False and leaves obj untouched. With Trans Nothing it borrows a production connection and
    ''' gives it back before returning; otherwise the caller's transaction supplies both the
    ''' connection and the enlistment. A query error is stored in retval rather than thrown at once,
    ''' so the release below still runs before the wrapped exception propagates.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOEncaminhamento, ByVal CodEncaminhamento As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim Conn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bCarregou As Boolean = False

        ' Only a failure to obtain the connection is thrown at once; at that point nothing has
        ' been opened, so there is nothing to release.
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Encaminhamento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' Trans is declared Object, so Connection here and the Transaction assignment below
            ' are late-bound and resolved at run time; passing anything other than a
            ' SqlTransaction fails there.
            Conn = Trans.Connection
        End If

        Try
            sb = New StringBuilder()
            sb.Append(SqlSelect())

            sb.Append(" WHERE ") : sb.Append(" COD_ENCAMINHAMENTO = @COD_ENCAMINHAMENTO ")

            Using oCmd = New SqlCommand(sb.ToString, Conn)
                oCmd.Parameters.AddWithValue("@COD_ENCAMINHAMENTO", CodEncaminhamento)
                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command is enlisted in that transaction, hence this
                ' assignment whenever Trans is given.
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()
                ' Only the first row is read; any further rows are ignored.
                If oDR.Read() Then
                    bCarregou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
                ' The reader is still Nothing here if ExecuteReader itself failed; it is handed to
                ' DBControl.FechaDataReader before the connection is given back.
                DBControl.FechaDataReader(oDR)
                retval = New ApplicationException("Erro durante a carga do Encaminhamento. ", ex)
        End Try

        ' Released only when the connection was opened by this method; a caller's transaction
        ' keeps its connection open.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not (retval Is Nothing) Then Throw retval

        Return bCarregou
    End Function

    ''' <summary>
    ''' Loads by the alternate pair of call code and patient code. Unlike the other loaders, it
    ''' picks the connection from obj.CurrentDB, so obj must not be Nothing even to connect. Both
    ''' nullable arguments must hold values: .Value on an empty Nullable throws
    ''' InvalidOperationException, which the Try turns into the wrapped load error. No return type
    ''' is declared, so the Boolean comes back boxed as Object.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOEncaminhamento, ByVal CodChamado As Nullable(Of Integer), ByVal CodPaciente As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bCarregou As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' The message text is formatted from two ML.Valor lookups instead of the literal
                ' strings used elsewhere in this class.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabANDAMENTOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            oCmd = New SqlCommand()
            sb = New StringBuilder()
            sb.Append(SqlSelect())

            sb.Append(" WHERE ") : sb.Append(" COD_CHAMADO = @COD_CHAMADO AND COD_PACIENTE = @COD_PACIENTE ")

            oCmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado.Value)
            oCmd.Parameters.AddWithValue("@COD_PACIENTE", CodPaciente.Value)
            oCmd.CommandText = sb.ToString
            oCmd.Connection = Conn
            If Not Trans Is Nothing Then oCmd.Transaction = Trans
            oDR = oCmd.ExecuteReader()
            ' If several rows share the pair, only the first one the server returns is loaded.
            If oDR.Read() Then
                bCarregou = True
                CarregaDR(oDR, obj)
            End If
            oDR.Close()
            oDR = Nothing
        Catch ex As Exception
                DBControl.FechaDataReader(oDR)
                retval = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabENCAMINHAMENTOSingular")), ex)
        Finally
            ' The command is created without Using, so it is disposed here; the Finally runs on
            ' success and on failure alike.
            If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not (retval Is Nothing) Then Throw retval

        Return bCarregou
    End Function

    ''' <summary>
    ''' Returns each row passing Filtro as a new BOEncaminhamento, in the order the server returns
    ''' them, since no ORDER BY is added. An empty result gives an empty array, not Nothing. An
    ''' nMaxReg of 0 or less means no row limit.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEncaminhamento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEncaminhamento()
        Dim Conn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bDoFiltro As Boolean = False
        Dim list As ArrayList = New ArrayList()
        Dim obj As BOEncaminhamento

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Encaminhamento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            oCmd = New SqlCommand()
            sb = New StringBuilder()
            sb.Append(SqlSelect())
                ' Replace rewrites every "SELECT" in the builder, so it must run before
                ' MontaFiltros, whose CodUsuario clause adds a subquery SELECT. Example: nMaxReg =
                ' 50 turns the head of SqlSelect into "SELECT TOP 50" followed by the column list.
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' bDoFiltro starts False because SqlSelect ends at its FROM, so the first clause
                ' MontaFiltros adds opens the WHERE.
                MontaFiltros(Filtro, sb, oCmd, bDoFiltro)

            oCmd.CommandText = sb.ToString
            oCmd.Connection = Conn
            If Not Trans Is Nothing Then oCmd.Transaction = Trans
            oDR = oCmd.ExecuteReader()
            While oDR.Read
                obj = New BOEncaminhamento()
                CarregaDR(oDR, obj)
                list.Add(obj)
            End While
            oDR.Close()
            oDR = Nothing
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            retval = New ApplicationException("Erro durante a carga do array de Encaminhamento. ", ex)
        Finally
            If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not (retval Is Nothing) Then Throw retval

        ' ToArray with the element type builds an array whose run-time type is BOEncaminhamento(),
        ' so the CType is a plain cast.
        Return CType(list.ToArray(GetType(BOEncaminhamento)), BOEncaminhamento())
    End Function

    ''' <summary>
    ''' Runs the same filtered query as CarregaArray but returns it as a DataTable ordered by event
    ''' time. When dTable is supplied, Fill adds the fetched rows to it and that same instance is
    ''' returned, so rows it already holds remain. Otherwise a new table is used.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroEncaminhamento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal dTable As DataTable = Nothing) As DataTable
        Dim Conn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim bDoFiltro As Boolean = False
        Dim dt As DataTable

        If dTable Is Nothing Then
            dt = New DataTable()
        Else
            dt = dTable
        End If

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Encaminhamento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            oCmd = New SqlCommand()
            sb = New StringBuilder()
            sb.Append(SqlSelect())
            If nMaxReg > 0 Then
                sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
            End If
            MontaFiltros(Filtro, sb, oCmd, bDoFiltro)

            ' ORDER BY has to follow the WHERE clauses MontaFiltros appended, so it is added last.
            sb.Append(" ORDER BY P.DATAHORA_EVENTO ")

            oCmd.CommandText = sb.ToString
            oCmd.Connection = Conn

            If Not Trans Is Nothing Then oCmd.Transaction = Trans

            ' SqlDataAdapter.Fill leaves the connection in the state it found it, so releasing it
            ' is still up to the code below.
            Dim da As SqlDataAdapter = New SqlDataAdapter(oCmd)
            da.Fill(dt)
            da.Dispose()

        Catch ex As Exception
            ' There is no reader to close in this method, so the catch only wraps the error.
            retval = New ApplicationException("Erro durante a carga do data table de Encaminhamento. ", ex)
        Finally
            If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not (retval Is Nothing) Then Throw retval

        Return dt
    End Function

    ''' <summary>
    ''' Builds the prefix used to qualify object names. When DBControl.UtilizarLinkServer is True it
    ''' prepends "SAPH_Historico." to DBControl.UserDW; otherwise it returns UserDW alone. Example:
    ''' UserDW "dbo" yields "SAPH_Historico.dbo" or "dbo".
    ''' </summary>
    Private Shared Function UtilizarLinkServer() As String
        If DBControl.UtilizarLinkServer = True Then
            Return String.Format("SAPH_Historico.{0}", DBControl.UserDW)
        Else
            Return String.Format("{0}", DBControl.UserDW)
        End If
    End Function

    ''' <summary>
    ''' Builds a panel of routing rows for hospitals with specialties, narrowed by optional
    ''' specialty, TS and CID10 codes. With nCodHospital &gt; 0 it returns that hospital's latest
    ''' routing. With 0 it returns, for each hospital with a matching routing, the routings at its
    ''' latest matching event time, plus one placeholder row for each active hospital with no
    ''' matching routing. A negative nCodHospital takes neither branch and runs the joins with no
    ''' WHERE. Each optional SQL fragment is paired with a parameter added later under the same
    ''' condition.
    ''' </summary>
    Public Shared Function CarregaDTPorEspecialidade(ByVal CodTS As Integer?, ByVal CodCID10 As Integer?, ByVal CodRegiao As Integer?, Optional nCodHospital As Integer = 0, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal dTable As DataTable = Nothing, Optional ByVal CodEspecialidade As Integer? = Nothing) As DataTable
        Dim Conn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim sbLastEnc As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim bDoFiltro As Boolean = False
        Dim dt As DataTable

        If dTable Is Nothing Then
            dt = New DataTable()
        Else
            dt = dTable
        End If

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Encaminhamento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            oCmd = New SqlCommand()
            sb = New StringBuilder()
            sbLastEnc = New StringBuilder()

            ' A zero value opens a derived table so the UNION ALL result can be de-duplicated and
            ' sorted as a whole. The matching ") AS X ORDER BY" at the end of the zero branch
            ' closes it.
            If nCodHospital = 0 Then
                sb.AppendFormat("SELECT DISTINCT * FROM ( {0}", Environment.NewLine)
            End If

            ' ORDEM is 2 on real routing rows; the placeholder rows in the UNION use 1, so they
            ' sort ahead of these.
            sb.AppendFormat("SELECT DISTINCT 
                                E.COD_HOSPITAL_DESTINO AS COD_HOSPITAL
                                , E.NOME_HOSPITAL_DESTINO AS HOSPITAL
                                , DATAHORA_EVENTO AS DATA_HORA
                                , ISNULL(CAST(E.COD_CHAMADO AS VARCHAR),'') AS CHAMADO
                                , E.NOME_PACIENTE AS PACIENTE
                                , E.SEXO
                                , CONVERT(VARCHAR, E.IDADE) AS IDADE
                                , E.TS_DESCRICAO AS TIPO_SOCORRO, 2 AS ORDEM
                                , SA.NOME AS SERVICOAPOIO
                                FROM ENCAMINHAMENTOS E
                                    INNER JOIN HOSPITAIS H ON H.COD_HOSPITAL = E.COD_HOSPITAL_DESTINO AND H.ATIVO = 1 
                                    LEFT OUTER JOIN SERVICOS_APOIO SA ON E.COD_SERVICO = SA.COD_SERVICO ")

            ' The specialty joins can repeat a routing once per matching specialty row. The
            ' selected columns take nothing from these tables, so the copies are identical and the
            ' DISTINCT here, plus the outer one when nCodHospital is 0, collapses them.
            sb.AppendFormat("INNER JOIN HOSPITAIS_ESPECIALIDADES HE ON HE.COD_HOSPITAL = E.COD_HOSPITAL_DESTINO 
                                INNER JOIN ESPECIALIDADES ESP ON ESP.COD_ESPECIALIDADE = HE.COD_ESPECIALIDADE
                                INNER JOIN ESPECIALIDADES_SOCORROS ES ON ES.COD_ESPECIALIDADE = HE.COD_ESPECIALIDADE ")

            ' This AND is appended right after the ESPECIALIDADES_SOCORROS join, so it becomes
            ' part of that join's ON condition. Moving it after another join would attach it to
            ' that other join instead.
            If Not CodEspecialidade Is Nothing Then
                sb.AppendFormat(" AND ES.COD_ESPECIALIDADE = @CodEsp {0}", Environment.NewLine)
            End If

            ' The TS join matches both the code linked to the specialty and the text stored in
            ' E.TS_DESCRICAO. A routing therefore counts only if its stored description equals the
            ' TS description exactly.
            If Not CodTS Is Nothing Then
                sb.AppendFormat("INNER JOIN TIPOS_SOCORRO TS ON TS.COD_TS = ES.COD_TS
		                                AND TS.DESCRICAO = E.TS_DESCRICAO ")
                sb.AppendFormat("   AND TS.COD_TS = @CodTS {0}", Environment.NewLine)
            End If

            ' The CID10 branch rebuilds a "code description" text with CONCAT and ISNULL and joins
            ' it to E.TS_DESCRICAO. Stored descriptions must therefore use a single space between
            ' the two parts. Example: code C1 with description D gives "C1 D".
            If Not CodCID10 Is Nothing Then
                sb.AppendFormat("INNER JOIN (
		                                        SELECT COD_CID10, CONCAT (ISNULL(CODIGO, ''),' ',ISNULL(DESCRICAO, '')) AS TS_DESCRICAO
		                                        FROM CID10
		                                        ) C ON E.TS_DESCRICAO = C.TS_DESCRICAO ")
                sb.AppendFormat(" AND C.COD_CID10 = @CodCID10 {0}", Environment.NewLine)
            End If

            ' bDoFiltro is still False here, so the hospital clause opens the WHERE.
            If nCodHospital > 0 Then
                If bDoFiltro = False Then
                    sb.Append(" WHERE ") : bDoFiltro = True
                Else
                    sb.AppendFormat(" AND {0}", Environment.NewLine)
                End If
                sb.AppendFormat(" E.COD_HOSPITAL_DESTINO = @CodHospital {0}", Environment.NewLine)
                ' The subquery picks one routing: the newest by event time, with the higher code
                ' breaking ties. It ignores the specialty, TS and CID filters, so if that latest
                ' row fails the joins above, the result is empty rather than falling back to an
                ' older row. Example: routings 40 and 41 both at 09:00 give 41.
                sb.AppendLine(" AND E.COD_ENCAMINHAMENTO = (")
                sb.AppendLine("   SELECT TOP (1) E2.COD_ENCAMINHAMENTO")
                sb.AppendLine("   FROM ENCAMINHAMENTOS E2")
                sb.AppendLine("   WHERE E2.COD_HOSPITAL_DESTINO = E.COD_HOSPITAL_DESTINO")
                sb.AppendLine("   ORDER BY E2.DATAHORA_EVENTO DESC, E2.COD_ENCAMINHAMENTO DESC")
                sb.AppendLine(" )")
            ElseIf nCodHospital = 0 Then
                If bDoFiltro = False Then
                    sb.Append(" WHERE ") : bDoFiltro = True
                Else
                    sb.AppendFormat(" AND {0}", Environment.NewLine)
                End If

                ' Monta subquery reutilizável para obter os últimos encaminhamentos
                Dim subQueryLastEncaminhamentos As New StringBuilder()

                subQueryLastEncaminhamentos.AppendLine("FROM ENCAMINHAMENTOS E2")
                subQueryLastEncaminhamentos.AppendLine("INNER JOIN HOSPITAIS_ESPECIALIDADES HE2 ON HE2.COD_HOSPITAL = E2.COD_HOSPITAL_DESTINO")
                subQueryLastEncaminhamentos.AppendLine("INNER JOIN ESPECIALIDADES ESP2 ON ESP2.COD_ESPECIALIDADE = HE2.COD_ESPECIALIDADE")
                subQueryLastEncaminhamentos.AppendLine("INNER JOIN ESPECIALIDADES_SOCORROS ES2 ON ES2.COD_ESPECIALIDADE = HE2.COD_ESPECIALIDADE")

                ' As in the outer query, each optional AND sits right after the join whose ON it
                ' extends; ES2, TS2 and C2 mirror ES, TS and C.
                If Not CodEspecialidade Is Nothing Then
                    subQueryLastEncaminhamentos.AppendLine("AND ES2.COD_ESPECIALIDADE = @CodEsp")
                End If

                If Not CodTS Is Nothing Then
                    subQueryLastEncaminhamentos.AppendLine("INNER JOIN TIPOS_SOCORRO TS2 ON TS2.COD_TS = ES2.COD_TS AND TS2.DESCRICAO = E2.TS_DESCRICAO")
                    subQueryLastEncaminhamentos.AppendLine("AND TS2.COD_TS = @CodTS")
                End If

                If Not CodCID10 Is Nothing Then
                    subQueryLastEncaminhamentos.AppendLine("INNER JOIN (")
                    subQueryLastEncaminhamentos.AppendLine("   SELECT COD_CID10, CONCAT (ISNULL(CODIGO,''),' ',ISNULL(DESCRICAO,'')) AS TS_DESCRICAO")
                    subQueryLastEncaminhamentos.AppendLine("   FROM CID10")
                    subQueryLastEncaminhamentos.AppendLine(") C2 ON E2.TS_DESCRICAO = C2.TS_DESCRICAO")
                    subQueryLastEncaminhamentos.AppendLine("AND C2.COD_CID10 = @CodCID10")
                End If

                ' U holds each destination hospital's latest event time among filtered routings.
                ' Joining back to ENCAMINHAMENTOS keeps every routing at exactly that time, so
                ' ties all appear. Example: a hospital with filtered routings at 08:00 and 09:30
                ' gets MAX_DATA 09:30, and only its 09:30 rows are kept.
                Dim cond As New StringBuilder()
                cond.AppendLine("E.COD_ENCAMINHAMENTO IN (")
                cond.AppendLine("  SELECT E2.COD_ENCAMINHAMENTO")
                cond.AppendLine("  FROM (")
                cond.AppendLine("    SELECT E2.COD_HOSPITAL_DESTINO, MAX(E2.DATAHORA_EVENTO) AS MAX_DATA")
                cond.Append(subQueryLastEncaminhamentos.ToString())
                cond.AppendLine("    GROUP BY E2.COD_HOSPITAL_DESTINO")
                cond.AppendLine("  ) U")
                cond.AppendLine("  JOIN ENCAMINHAMENTOS E2")
                cond.AppendLine("    ON E2.COD_HOSPITAL_DESTINO = U.COD_HOSPITAL_DESTINO")
                cond.AppendLine("   AND E2.DATAHORA_EVENTO = U.MAX_DATA")
                cond.AppendLine(")")


                sb.AppendLine(cond.ToString())

                ' The second branch lists hospitals with placeholder values. It must keep the same
                ' ten columns, in the same order, as the first select. The result takes its column
                ' names from the first branch, so the aliases here do not matter.
                sb.AppendFormat("UNION ALL {0}", Environment.NewLine)
                sb.AppendFormat(String.Format("SELECT DISTINCT H.COD_HOSPITAL
		                                ,H.NOME AS HOSPITAL
		                                ,NULL AS DATA_HORA
		                                ,'' AS CHAMADO
		                                ,'' AS NOME_PACIENTE
		                                ,'' AS SEXO
		                                ,'' AS IDADE
		                                ,'' AS TIPO_SOCORRO
		                                ,1
		                                ,'' 
	                                FROM HOSPITAIS H
	                                INNER JOIN HOSPITAIS_ESPECIALIDADES HE ON HE.COD_HOSPITAL = H.COD_HOSPITAL {0}", Environment.NewLine))

                ' Placeholder rows come only from active hospitals.
                sb.AppendFormat("WHERE H.ATIVO = 1 {0} ", Environment.NewLine)

                ' Subquery: hospitais SEM encaminhamento 
                Dim semEnc As New StringBuilder()
                ' NOT EXISTS against the same U keeps only hospitals with no routing passing the
                ' filters. A hospital with any matching routing appears solely in the first
                ' branch.
                semEnc.AppendLine("AND NOT EXISTS (")
                semEnc.AppendLine("  SELECT 1")
                semEnc.AppendLine("  FROM (")
                semEnc.AppendLine("    SELECT E2.COD_HOSPITAL_DESTINO, MAX(E2.DATAHORA_EVENTO) AS MAX_DATA")
                semEnc.Append(subQueryLastEncaminhamentos.ToString())
                semEnc.AppendLine("    GROUP BY E2.COD_HOSPITAL_DESTINO")
                semEnc.AppendLine("  ) U")
                semEnc.AppendLine("  WHERE U.COD_HOSPITAL_DESTINO = H.COD_HOSPITAL")
                semEnc.AppendLine(")")
                ' Usando a subquery de hospitais sem encaminhamento
                sb.AppendLine(semEnc.ToString())
                ' Placeholder rows are narrowed by specialty and, for a TS, by the specialties
                ' linked to it. The CID10 code has no counterpart here, so it only decides which
                ' hospitals count as having a routing.
                If Not CodEspecialidade Is Nothing Then sb.AppendFormat("AND HE.COD_ESPECIALIDADE = @CodEsp {0}", Environment.NewLine)
                If Not CodTS Is Nothing Then sb.AppendFormat("AND HE.COD_ESPECIALIDADE IN (SELECT COD_ESPECIALIDADE FROM ESPECIALIDADES_SOCORROS S WHERE COD_TS = @CodTS ) {0}", Environment.NewLine)
                ' The sort is by position: 9 is ORDEM, 3 is DATA_HORA and 2 is HOSPITAL. Hospitals
                ' without a routing (ORDEM 1, null date) therefore come before routed ones, and
                ' each group is ordered by time, then name. Adding or reordering select columns
                ' shifts these positions.
                sb.AppendFormat(") AS X ORDER BY 9, 3, 2  {0}", Environment.NewLine)
            End If

            ' A parameter is added only where its placeholder was written. A placeholder without a
            ' parameter makes SQL Server reject the command.
            If Not CodEspecialidade Is Nothing Then
                oCmd.Parameters.AddWithValue("@CodEsp", CodEspecialidade)
            End If

            If Not CodTS Is Nothing Then
                oCmd.Parameters.AddWithValue("@CodTS", CodTS)
            End If

            If Not CodCID10 Is Nothing Then
                oCmd.Parameters.AddWithValue("@CodCID10", CodCID10)
            End If

            If nCodHospital > 0 Then
                oCmd.Parameters.AddWithValue("@CodHospital", nCodHospital)
            End If

            oCmd.CommandText = sb.ToString
            oCmd.Connection = Conn

            If Not Trans Is Nothing Then oCmd.Transaction = Trans

            Dim da As SqlDataAdapter = New SqlDataAdapter(oCmd)
            da.Fill(dt)
            da.Dispose()

        Catch ex As Exception
            retval = New ApplicationException("Erro durante a carga do data table de Encaminhamento. ", ex)
        Finally
            If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not (retval Is Nothing) Then Throw retval

        Return dt
    End Function

    ''' <summary>
    ''' Lists the routings whose event falls on the calendar day dtAux, for active hospitals,
    ''' optionally one hospital only. DATA_HORA is returned as text: style 103 gives dd/mm/yyyy, and
    ''' varchar(5) of style 108 keeps hh:mi. An event at 14:37:52 thus shows its date followed by
    ''' "14:37".
    ''' </summary>
    Public Shared Function CarregaDTPorEspecialidadeDetalhes(ByVal nCodHospital As Integer, ByVal dtAux As Date, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim Conn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim sbLastEnc As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim bDoFiltro As Boolean = False
        Dim dt As DataTable

        dt = New DataTable()

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Encaminhamento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try

            oCmd = New SqlCommand()
            sb = New StringBuilder()
            sbLastEnc = New StringBuilder()

            ' A zero value wraps the select in a derived table that is closed below. No ORDER BY
            ' is added, so row order is left to the server.
            If nCodHospital = 0 Then
                sb.AppendFormat(" SELECT * FROM ( {0}", Environment.NewLine)
            End If

            sb.AppendFormat("SELECT E.COD_HOSPITAL_DESTINO AS COD_HOSPITAL {0}", Environment.NewLine)
            sb.AppendFormat("   , E.NOME_HOSPITAL_DESTINO AS HOSPITAL {0}", Environment.NewLine)
            sb.AppendFormat("   , convert(varchar,e.DATAHORA_EVENTO,103) + ' ' + convert(varchar(5),e.DATAHORA_EVENTO,108) as DATA_HORA {0}", Environment.NewLine)
            sb.AppendFormat("   , isnull(cast(E.COD_CHAMADO as varchar),'') AS CHAMADO, E.NOME_PACIENTE AS PACIENTE, E.SEXO,  CONVERT(VARCHAR, E.IDADE) AS IDADE {0}", Environment.NewLine)
            sb.AppendFormat("   , E.TS_DESCRICAO AS TIPO_SOCORRO, 2 as ordem {0}", Environment.NewLine)
            sb.AppendFormat("   , sa.nome as SERVICOAPOIO {0}", Environment.NewLine)
            sb.AppendFormat("FROM ENCAMINHAMENTOS E  {0}", Environment.NewLine)
            sb.AppendFormat(" INNER JOIN HOSPITAIS H ON  H.COD_HOSPITAL = E.COD_HOSPITAL_DESTINO AND H.ATIVO = 1 {0}", Environment.NewLine)
            sb.AppendFormat(" LEFT OUTER join SERVICOS_APOIO sa on E.COD_SERVICO = sa.COD_SERVICO  {0}", Environment.NewLine)

            If nCodHospital > 0 Then
                If bDoFiltro = False Then
                    sb.Append(" WHERE ") : bDoFiltro = True
                Else
                    sb.AppendFormat(" AND {0}", Environment.NewLine)
                End If

                sb.AppendFormat(" E.COD_HOSPITAL_DESTINO = @CodHospital {0}", Environment.NewLine)
                oCmd.Parameters.AddWithValue("@CodHospital", nCodHospital)
            End If

            ' WHERE or AND is chosen by whether the hospital filter already opened the WHERE. The
            ' column is cast to DATE but @Data is sent as datetime, and SQL Server compares them
            ' as datetime. dtAux must therefore carry no time of day or no rows match. Example:
            ' dtAux at midnight matches every event on that day.
            sb.AppendFormat("  {1} Cast(e.datahora_evento AS DATE) = @Data  {0}", Environment.NewLine, If(bDoFiltro, "AND", "WHERE"))
            bDoFiltro = True
            oCmd.Parameters.AddWithValue("@Data", dtAux)

            sb.AppendFormat("  and h.ativo = 1 {0}", Environment.NewLine)
            If nCodHospital = 0 Then sb.AppendFormat(") AS X {0}", Environment.NewLine)

            oCmd.CommandText = sb.ToString
            oCmd.Connection = Conn

            If Not Trans Is Nothing Then oCmd.Transaction = Trans

            Dim da As SqlDataAdapter = New SqlDataAdapter(oCmd)
            da.Fill(dt)
            da.Dispose()

        Catch ex As Exception
            retval = New ApplicationException("Erro durante a carga do data table de Encaminhamento. ", ex)
        Finally
            If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not (retval Is Nothing) Then Throw retval

        Return dt
    End Function

    ''' <summary>
    ''' Counts routings per destination hospital and calendar day, for active hospitals, optionally
    ''' limited to a TS. Rows sort by date newest first, then by count descending, then by hospital
    ''' name: ORDER BY positions 2, 4 and 3 are DATA, QTDE and HOSPITAL.
    ''' </summary>
    Public Shared Function CarregaDTTotalHospital(ByVal CodTS As Integer?, ByVal CodCID10 As Integer?, ByVal CodRegiao As Integer?, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal dTable As DataTable = Nothing) As DataTable
        Dim Conn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim dt As DataTable

        If dTable Is Nothing Then
            dt = New DataTable()
        Else
            dt = dTable
        End If

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Encaminhamento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            oCmd = New SqlCommand()
            sb = New StringBuilder()

            sb.Append(" SELECT E.COD_HOSPITAL_DESTINO as COD_HOSPITAL, cast(E.DATAHORA_EVENTO as date)  AS DATA, ")

            sb.Append(" E.NOME_HOSPITAL_DESTINO AS HOSPITAL,  ")
            sb.Append(" COUNT(*) AS QTDE   ")

            sb.Append(" FROM ENCAMINHAMENTOS E   ")
            sb.Append(" INNER JOIN HOSPITAIS H ON  H.COD_HOSPITAL = E.COD_HOSPITAL_DESTINO AND H.ATIVO = 1     ")

            ' With a TS, each hospital is joined through each of its specialties linked to that
            ' TS. COUNT(*) counts joined rows, so every linked specialty of a hospital adds its
            ' own row per routing.
            If Not CodTS Is Nothing Then

                sb.Append(" INNER JOIN HOSPITAIS_ESPECIALIDADES HE ON  HE.COD_HOSPITAL = E.COD_HOSPITAL_DESTINO   ")
                sb.Append(" AND  HE.COD_ESPECIALIDADE IN (SELECT  COD_ESPECIALIDADE  FROM ESPECIALIDADES_SOCORROS S WHERE COD_TS = @CodTS )  ")

                ' The left side is a scalar subquery, so SQL Server raises an error when @CodTS is
                ' linked to more than one specialty. The inner TS lookup does the same when
                ' several TIPOS_SOCORRO rows share a description, and either error is wrapped as a
                ' load failure. A routing whose description matches no TS yields NULL and is
                ' dropped.
                sb.Append(" WHERE   (SELECT  ES2.COD_ESPECIALIDADE  FROM ESPECIALIDADES_SOCORROS ES2 WHERE ES2.COD_TS = @CodTS)  ")
                sb.Append(" IN   (SELECT  ES1.COD_ESPECIALIDADE  FROM ESPECIALIDADES_SOCORROS ES1  ")
                sb.Append(" WHERE ES1.COD_TS = (SELECT COD_TS FROM TIPOS_SOCORRO WHERE DESCRICAO = E.TS_DESCRICAO))  ")

                oCmd.Parameters.AddWithValue("@CodTS", CodTS)

            End If

            sb.Append(" GROUP BY E.COD_HOSPITAL_DESTINO, E.NOME_HOSPITAL_DESTINO, cast(E.DATAHORA_EVENTO as date)    ")
            sb.Append(" ORDER BY 2 DESC, 4 DESC, 3   ")

            oCmd.CommandText = sb.ToString
            oCmd.Connection = Conn

            If Not Trans Is Nothing Then oCmd.Transaction = Trans

            Dim da As SqlDataAdapter = New SqlDataAdapter(oCmd)
            da.Fill(dt)
            da.Dispose()

        Catch ex As Exception
            retval = New ApplicationException("Erro durante a carga do data table de Encaminhamento. ", ex)
        Finally
            If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not (retval Is Nothing) Then Throw retval

        Return dt
    End Function

    ''' <summary>
    ''' Appends one condition per filled Filtro property to sb, starting with WHERE while bWhere is
    ''' False and with AND after that, and adds the matching parameter to oCmd. bWhere is ByRef, so
    ''' the caller learns whether a WHERE now exists. Each condition names alias P, so the query
    ''' must expose its columns under P. A Nothing Filtro adds nothing.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEncaminhamento, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Not Filtro.CodChamado Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Numeric and date fields come in three forms: the exact value, and I/F-suffixed
                ' bounds that are inclusive and can be combined. Example: CodChamadoI 100 with
                ' CodChamadoF 200 adds P.COD_CHAMADO >= 100 AND P.COD_CHAMADO <= 200.
                sb.Append("	P.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If
            If Not Filtro.CodChamadoI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
                oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
            End If
            If Not Filtro.CodChamadoF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
                oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
            End If
            If Not Filtro.CodEncaminhamento Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ENCAMINHAMENTO = @CodEncaminhamento ")
                oCmd.Parameters.AddWithValue("@CodEncaminhamento", Filtro.CodEncaminhamento.Value)
            End If
            If Not Filtro.CodEncaminhamentoI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ENCAMINHAMENTO >= @CodEncaminhamentoI ")
                oCmd.Parameters.AddWithValue("@CodEncaminhamentoI", Filtro.CodEncaminhamentoI.Value)
            End If
            If Not Filtro.CodEncaminhamentoF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_ENCAMINHAMENTO <= @CodEncaminhamentoF ")
                oCmd.Parameters.AddWithValue("@CodEncaminhamentoF", Filtro.CodEncaminhamentoF.Value)
            End If
            If Not Filtro.CodHospitalDestino Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL_DESTINO = @CodHospitalDestino ")
                oCmd.Parameters.AddWithValue("@CodHospitalDestino", Filtro.CodHospitalDestino.Value)
            End If
            If Not Filtro.CodHospitalDestinoI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL_DESTINO >= @CodHospitalDestinoI ")
                oCmd.Parameters.AddWithValue("@CodHospitalDestinoI", Filtro.CodHospitalDestinoI.Value)
            End If
            If Not Filtro.CodHospitalDestinoF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL_DESTINO <= @CodHospitalDestinoF ")
                oCmd.Parameters.AddWithValue("@CodHospitalDestinoF", Filtro.CodHospitalDestinoF.Value)
            End If
            If Not Filtro.CodHospitalOrigem Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL_ORIGEM = @CodHospitalOrigem ")
                oCmd.Parameters.AddWithValue("@CodHospitalOrigem", Filtro.CodHospitalOrigem.Value)
            End If
            If Not Filtro.CodHospitalOrigemI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL_ORIGEM >= @CodHospitalOrigemI ")
                oCmd.Parameters.AddWithValue("@CodHospitalOrigemI", Filtro.CodHospitalOrigemI.Value)
            End If
            If Not Filtro.CodHospitalOrigemF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_HOSPITAL_ORIGEM <= @CodHospitalOrigemF ")
                oCmd.Parameters.AddWithValue("@CodHospitalOrigemF", Filtro.CodHospitalOrigemF.Value)
            End If
            If Not Filtro.CodPaciente Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PACIENTE = @CodPaciente ")
                oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
            End If
            If Not Filtro.CodPacienteI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PACIENTE >= @CodPacienteI ")
                oCmd.Parameters.AddWithValue("@CodPacienteI", Filtro.CodPacienteI.Value)
            End If
            If Not Filtro.CodPacienteF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PACIENTE <= @CodPacienteF ")
                oCmd.Parameters.AddWithValue("@CodPacienteF", Filtro.CodPacienteF.Value)
            End If
            ' String filters use LIKE with the value unchanged, so callers add % themselves;
            ' without wildcards the match is exact, apart from any _ or % inside the text. VB
            ' treats Nothing as equal to String.Empty in this comparison, so a Nothing string is
            ' skipped like an empty one.
            If Not Filtro.Consciencia = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CONSCIENCIA LIKE @Consciencia ")
                oCmd.Parameters.AddWithValue("@Consciencia", Filtro.Consciencia)
            End If
            If Not Filtro.DatahoraEvento Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_EVENTO = @DatahoraEvento ")
                oCmd.Parameters.AddWithValue("@DatahoraEvento", Filtro.DatahoraEvento.Value)
            End If
            If Not Filtro.DatahoraEventoI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_EVENTO >= @DatahoraEventoI ")
                oCmd.Parameters.AddWithValue("@DatahoraEventoI", Filtro.DatahoraEventoI.Value)
            End If
            If Not Filtro.DatahoraEventoF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_EVENTO <= @DatahoraEventoF ")
                oCmd.Parameters.AddWithValue("@DatahoraEventoF", Filtro.DatahoraEventoF.Value)
            End If
            If Not Filtro.DatahoraInclusao Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_INCLUSAO = @DatahoraInclusao ")
                oCmd.Parameters.AddWithValue("@DatahoraInclusao", Filtro.DatahoraInclusao.Value)
            End If
            If Not Filtro.DatahoraInclusaoI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_INCLUSAO >= @DatahoraInclusaoI ")
                oCmd.Parameters.AddWithValue("@DatahoraInclusaoI", Filtro.DatahoraInclusaoI.Value)
            End If
            If Not Filtro.DatahoraInclusaoF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DATAHORA_INCLUSAO <= @DatahoraInclusaoF ")
                oCmd.Parameters.AddWithValue("@DatahoraInclusaoF", Filtro.DatahoraInclusaoF.Value)
            End If
            If Not Filtro.Descricao = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If
            If Not Filtro.Equipe = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.EQUIPE LIKE @Equipe ")
                oCmd.Parameters.AddWithValue("@Equipe", Filtro.Equipe)
            End If
            If Not Filtro.Evento = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.EVENTO LIKE @Evento ")
                oCmd.Parameters.AddWithValue("@Evento", Filtro.Evento)
            End If
            If Not Filtro.Exposicao = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.EXPOSICAO LIKE @Exposicao ")
                oCmd.Parameters.AddWithValue("@Exposicao", Filtro.Exposicao)
            End If
            If Not Filtro.Idade Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.IDADE = @Idade ")
                oCmd.Parameters.AddWithValue("@Idade", Filtro.Idade.Value)
            End If
            If Not Filtro.IdadeI Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.IDADE >= @IdadeI ")
                oCmd.Parameters.AddWithValue("@IdadeI", Filtro.IdadeI.Value)
            End If
            If Not Filtro.IdadeF Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.IDADE <= @IdadeF ")
                oCmd.Parameters.AddWithValue("@IdadeF", Filtro.IdadeF.Value)
            End If
            If Not Filtro.NomeHospitalDestino = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME_HOSPITAL_DESTINO LIKE @NomeHospitalDestino ")
                oCmd.Parameters.AddWithValue("@NomeHospitalDestino", Filtro.NomeHospitalDestino)
            End If
            If Not Filtro.NomePaciente = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME_PACIENTE LIKE @NomePaciente ")
                oCmd.Parameters.AddWithValue("@NomePaciente", Filtro.NomePaciente)
            End If
            If Not Filtro.Pulso = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.PULSO LIKE @Pulso ")
                oCmd.Parameters.AddWithValue("@Pulso", Filtro.Pulso)
            End If
            If Not Filtro.Sexo = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.SEXO LIKE @Sexo ")
                oCmd.Parameters.AddWithValue("@Sexo", Filtro.Sexo)
            End If
            If Not Filtro.TipoEquipe = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TIPO_EQUIPE LIKE @TipoEquipe ")
                oCmd.Parameters.AddWithValue("@TipoEquipe", Filtro.TipoEquipe)
            End If
            If Not Filtro.TsDescricao = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.TS_DESCRICAO LIKE @TsDescricao ")
                oCmd.Parameters.AddWithValue("@TsDescricao", Filtro.TsDescricao)
            End If
            If Not Filtro.ViasAereas = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.VIAS_AEREAS LIKE @ViasAereas ")
                oCmd.Parameters.AddWithValue("@ViasAereas", Filtro.ViasAereas)
            End If
            If Not Filtro.Gravidade = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.GRAVIDADE LIKE @Gravidade ")
                oCmd.Parameters.AddWithValue("@Gravidade", Filtro.Gravidade)
            End If
            If Not Filtro.NomeCentral = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.NOME_CENTRAL LIKE @NomeCentral ")
                oCmd.Parameters.AddWithValue("@NomeCentral", Filtro.NomeCentral)
            End If
            If Not Filtro.Removido = String.Empty Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.REMOVIDO LIKE @Removido ")
                oCmd.Parameters.AddWithValue("@Removido", Filtro.Removido)
            End If
            If Not Filtro.UltimosNDias Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The day count is negated before binding, so DATEADD moves back from the current
                ' server time. Example: UltimosNDias 7 binds -7 and keeps rows whose event or
                ' inclusion time lies within the last seven days, measured to the moment rather
                ' than from midnight.
                sb.Append("	(P.DATAHORA_EVENTO >= DATEADD(dd, @UltimosNDias, GETDATE()) OR P.DATAHORA_INCLUSAO >= DATEADD(dd, @UltimosNDias, GETDATE()))")
                oCmd.Parameters.AddWithValue("@UltimosNDias", -Filtro.UltimosNDias.Value)
            End If
            If Not Filtro.CodUsuario Is Nothing Then
                If bWhere = False Then
                    sb.Append(" WHERE ") : bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Restricts destinations to the hospitals whose COD_USUARIO is the given user.
                sb.Append("	P.COD_HOSPITAL_DESTINO IN (SELECT COD_HOSPITAL FROM HOSPITAIS WHERE COD_USUARIO = @CodUsuario ) ")
                oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the shared column list, ending at FROM with no WHERE, so callers can append filters
    ''' and ORDER BY or insert TOP through Replace. The columns are exactly those CarregaDR reads.
    ''' Removing one breaks the loaders, because the reader's indexer throws on a missing name.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As StringBuilder = New StringBuilder()
        sb.Append("SELECT	P.COD_CHAMADO ")
        sb.Append("	,P.COD_ENCAMINHAMENTO ")
        sb.Append("	,P.COD_HOSPITAL_DESTINO ")
        sb.Append("	,P.COD_HOSPITAL_ORIGEM ")
        sb.Append("	,P.COD_PACIENTE ")
        sb.Append("	,P.CONSCIENCIA ")
        sb.Append("	,P.DATAHORA_EVENTO ")
        sb.Append("	,P.DATAHORA_INCLUSAO ")
        sb.Append("	,P.DESCRICAO ")
        sb.Append("	,P.EQUIPE ")
        sb.Append("	,P.EVENTO ")
        sb.Append("	,P.EXPOSICAO ")
        sb.Append("	,P.IDADE ")
        sb.Append("	,P.NOME_HOSPITAL_DESTINO ")
        sb.Append("	,P.NOME_PACIENTE ")
        sb.Append("	,P.PULSO ")
        sb.Append("	,P.SEXO ")
        sb.Append("	,P.TIPO_EQUIPE ")
        sb.Append("	,P.TS_DESCRICAO ")
        sb.Append("	,P.VIAS_AEREAS ")
        sb.Append("	,P.NOME_CENTRAL ")
        sb.Append("	,P.GRAVIDADE ")
        sb.Append("	,P.REMOVIDO ")
        sb.Append("	,P.EM_VAGA_ZERO ")
        sb.Append("	,P.COD_SERVICO ")
        sb.Append("FROM	ENCAMINHAMENTOS P")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields by column name, so any query passed here
    ''' must return all 25 names, whatever tables they come from. NULL becomes Nothing for numeric,
    ''' date and flag fields and String.Empty for text fields. Salva reverses this by sending empty
    ''' text as NULL, so a load-then-save round trip keeps NULLs as NULLs.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOEncaminhamento)
        If oDR("COD_CHAMADO") IsNot DBNull.Value Then obj._CodChamado = CType(oDR("COD_CHAMADO"), Integer?) Else obj._CodChamado = Nothing
        If oDR("COD_ENCAMINHAMENTO") IsNot DBNull.Value Then obj._CodEncaminhamento = CType(oDR("COD_ENCAMINHAMENTO"), Integer?) Else obj._CodEncaminhamento = Nothing
        If oDR("COD_HOSPITAL_DESTINO") IsNot DBNull.Value Then obj._CodHospitalDestino = CType(oDR("COD_HOSPITAL_DESTINO"), Integer?) Else obj._CodHospitalDestino = Nothing
        If oDR("COD_HOSPITAL_ORIGEM") IsNot DBNull.Value Then obj._CodHospitalOrigem = CType(oDR("COD_HOSPITAL_ORIGEM"), Integer?) Else obj._CodHospitalOrigem = Nothing
        If oDR("COD_PACIENTE") IsNot DBNull.Value Then obj._CodPaciente = CType(oDR("COD_PACIENTE"), Integer?) Else obj._CodPaciente = Nothing
        If oDR("CONSCIENCIA") IsNot DBNull.Value Then obj._Consciencia = CType(oDR("CONSCIENCIA"), String) Else obj._Consciencia = String.Empty
        If oDR("DATAHORA_EVENTO") IsNot DBNull.Value Then obj._DatahoraEvento = CType(oDR("DATAHORA_EVENTO"), Date?) Else obj._DatahoraEvento = Nothing
        If oDR("DATAHORA_INCLUSAO") IsNot DBNull.Value Then obj._DatahoraInclusao = CType(oDR("DATAHORA_INCLUSAO"), Date?) Else obj._DatahoraInclusao = Nothing
        If oDR("DESCRICAO") IsNot DBNull.Value Then obj._Descricao = CType(oDR("DESCRICAO"), String) Else obj._Descricao = String.Empty
        If oDR("EQUIPE") IsNot DBNull.Value Then obj._Equipe = CType(oDR("EQUIPE"), String) Else obj._Equipe = String.Empty
        If oDR("EVENTO") IsNot DBNull.Value Then obj._Evento = CType(oDR("EVENTO"), String) Else obj._Evento = String.Empty
        If oDR("EXPOSICAO") IsNot DBNull.Value Then obj._Exposicao = CType(oDR("EXPOSICAO"), String) Else obj._Exposicao = String.Empty
        If oDR("IDADE") IsNot DBNull.Value Then obj._Idade = CType(oDR("IDADE"), Integer?) Else obj._Idade = Nothing
        If oDR("NOME_HOSPITAL_DESTINO") IsNot DBNull.Value Then obj._NomeHospitalDestino = CType(oDR("NOME_HOSPITAL_DESTINO"), String) Else obj._NomeHospitalDestino = String.Empty
        If oDR("NOME_PACIENTE") IsNot DBNull.Value Then obj._NomePaciente = CType(oDR("NOME_PACIENTE"), String) Else obj._NomePaciente = String.Empty
        If oDR("PULSO") IsNot DBNull.Value Then obj._Pulso = CType(oDR("PULSO"), String) Else obj._Pulso = String.Empty
        If oDR("SEXO") IsNot DBNull.Value Then obj._Sexo = CType(oDR("SEXO"), String) Else obj._Sexo = String.Empty
        If oDR("TIPO_EQUIPE") IsNot DBNull.Value Then obj._TipoEquipe = CType(oDR("TIPO_EQUIPE"), String) Else obj._TipoEquipe = String.Empty
        If oDR("TS_DESCRICAO") IsNot DBNull.Value Then obj._TsDescricao = CType(oDR("TS_DESCRICAO"), String) Else obj._TsDescricao = String.Empty
        If oDR("VIAS_AEREAS") IsNot DBNull.Value Then obj._ViasAereas = CType(oDR("VIAS_AEREAS"), String) Else obj._ViasAereas = String.Empty
        If oDR("NOME_CENTRAL") IsNot DBNull.Value Then obj._NomeCentral = CType(oDR("NOME_CENTRAL"), String) Else obj._NomeCentral = String.Empty
        If oDR("GRAVIDADE") IsNot DBNull.Value Then obj._Gravidade = CType(oDR("GRAVIDADE"), String) Else obj._Gravidade = String.Empty
        If oDR("REMOVIDO") IsNot DBNull.Value Then obj._Removido = CType(oDR("REMOVIDO"), String) Else obj._Removido = String.Empty
        If oDR("EM_VAGA_ZERO") IsNot DBNull.Value Then obj._EmVagaZero = CType(oDR("EM_VAGA_ZERO"), Boolean?) Else obj._EmVagaZero = Nothing
        If oDR("COD_SERVICO") IsNot DBNull.Value Then obj._CodServico = CType(oDR("COD_SERVICO"), Integer?) Else obj._CodServico = Nothing
    End Sub

    ''' <summary>
    ''' Inserts when obj has no key and updates otherwise, inside its own transaction unless one is
    ''' passed. After an insert the new key is written back into obj, so a second call on the same
    ''' object updates instead of inserting again. With a caller's transaction nothing is committed
    ''' or rolled back here; that decision stays with the caller.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOEncaminhamento, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim bInsert As Boolean
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Encaminhamento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bExternalTrans = True
            Conn = Trans.Connection
        End If

        Try
            ' A transaction is opened even for a single statement, so the INSERT and the identity
            ' read after it share one connection and one unit of work.
            If bExternalTrans = False Then Trans = Conn.BeginTransaction()
            oCmd = New SqlCommand()
            oCmd.Connection = Conn
            oCmd.Transaction = Trans
            sb = New StringBuilder()
            ' A Nothing key is the only test for new versus existing. The UPDATE writes every
            ' column, so fields left empty in obj overwrite stored values with NULL.
            If obj._CodEncaminhamento Is Nothing Then
                bInsert = True
                sb.Append("INSERT INTO ENCAMINHAMENTOS( ")
                sb.Append("	COD_CHAMADO ")
                sb.Append("	,COD_HOSPITAL_DESTINO ")
                sb.Append("	,COD_HOSPITAL_ORIGEM ")
                sb.Append("	,COD_PACIENTE ")
                sb.Append("	,CONSCIENCIA ")
                sb.Append("	,DATAHORA_EVENTO ")
                sb.Append("	,DATAHORA_INCLUSAO ")
                sb.Append("	,DESCRICAO ")
                sb.Append("	,EQUIPE ")
                sb.Append("	,EVENTO ")
                sb.Append("	,EXPOSICAO ")
                sb.Append("	,IDADE ")
                sb.Append("	,NOME_HOSPITAL_DESTINO ")
                sb.Append("	,NOME_PACIENTE ")
                sb.Append("	,PULSO ")
                sb.Append("	,SEXO ")
                sb.Append("	,TIPO_EQUIPE ")
                sb.Append("	,TS_DESCRICAO ")
                sb.Append("	,VIAS_AEREAS ")
                sb.Append("	,GRAVIDADE ")
                sb.Append("	,NOME_CENTRAL ")
                sb.Append("	,REMOVIDO ")
                sb.Append("	,EM_VAGA_ZERO ")
                sb.Append("	,COD_SERVICO ")
                sb.Append(") VALUES ( ")
                sb.Append("	@COD_CHAMADO ")
                sb.Append("	,@COD_HOSPITAL_DESTINO ")
                sb.Append("	,@COD_HOSPITAL_ORIGEM ")
                sb.Append("	,@COD_PACIENTE ")
                sb.Append("	,@CONSCIENCIA ")
                sb.Append("	,@DATAHORA_EVENTO ")
                sb.Append("	,@DATAHORA_INCLUSAO ")
                sb.Append("	,@DESCRICAO ")
                sb.Append("	,@EQUIPE ")
                sb.Append("	,@EVENTO ")
                sb.Append("	,@EXPOSICAO ")
                sb.Append("	,@IDADE ")
                sb.Append("	,@NOME_HOSPITAL_DESTINO ")
                sb.Append("	,@NOME_PACIENTE ")
                sb.Append("	,@PULSO ")
                sb.Append("	,@SEXO ")
                sb.Append("	,@TIPO_EQUIPE ")
                sb.Append("	,@TS_DESCRICAO ")
                sb.Append("	,@VIAS_AEREAS ")
                sb.Append("	,@GRAVIDADE ")
                sb.Append("	,@NOME_CENTRAL ")
                sb.Append("	,@REMOVIDO ")
                sb.Append("	,@EM_VAGA_ZERO ")
                sb.Append("	,@COD_SERVICO ")
                sb.Append(") ")
            Else
                sb.Append("UPDATE ENCAMINHAMENTOS SET ")
                sb.Append("	COD_CHAMADO = @COD_CHAMADO ")
                sb.Append("	,COD_HOSPITAL_DESTINO = @COD_HOSPITAL_DESTINO ")
                sb.Append("	,COD_HOSPITAL_ORIGEM = @COD_HOSPITAL_ORIGEM ")
                sb.Append("	,COD_PACIENTE = @COD_PACIENTE ")
                sb.Append("	,CONSCIENCIA = @CONSCIENCIA ")
                sb.Append("	,DATAHORA_EVENTO = @DATAHORA_EVENTO ")
                sb.Append("	,DATAHORA_INCLUSAO = @DATAHORA_INCLUSAO ")
                sb.Append("	,DESCRICAO = @DESCRICAO ")
                sb.Append("	,EQUIPE = @EQUIPE ")
                sb.Append("	,EVENTO = @EVENTO ")
                sb.Append("	,EXPOSICAO = @EXPOSICAO ")
                sb.Append("	,IDADE = @IDADE ")
                sb.Append("	,NOME_HOSPITAL_DESTINO = @NOME_HOSPITAL_DESTINO ")
                sb.Append("	,NOME_PACIENTE = @NOME_PACIENTE ")
                sb.Append("	,PULSO = @PULSO ")
                sb.Append("	,SEXO = @SEXO ")
                sb.Append("	,TIPO_EQUIPE = @TIPO_EQUIPE ")
                sb.Append("	,TS_DESCRICAO = @TS_DESCRICAO ")
                sb.Append("	,VIAS_AEREAS = @VIAS_AEREAS ")
                sb.Append("	,GRAVIDADE = @GRAVIDADE ")
                sb.Append("	,NOME_CENTRAL = @NOME_CENTRAL ")
                sb.Append("	,REMOVIDO = @REMOVIDO ")
                sb.Append("	,EM_VAGA_ZERO = @EM_VAGA_ZERO ")
                sb.Append("	,COD_SERVICO = @COD_SERVICO ")
                sb.Append("WHERE	COD_ENCAMINHAMENTO = @COD_ENCAMINHAMENTO ")
                ' Only the UPDATE needs the key parameter; on INSERT the database generates the
                ' key.
                oCmd.Parameters.AddWithValue("@COD_ENCAMINHAMENTO", obj._CodEncaminhamento.Value)
            End If
            ' An empty nullable becomes a DBNull parameter with an explicit SQL type, which
            ' AddWithValue could not infer from DBNull.
            If Not obj._CodChamado Is Nothing Then
                oCmd.Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
            Else
                oCmd.Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                oCmd.Parameters("@COD_CHAMADO").Value = DBNull.Value
            End If
            If Not obj._CodHospitalDestino Is Nothing Then
                oCmd.Parameters.AddWithValue("@COD_HOSPITAL_DESTINO", obj._CodHospitalDestino.Value)
            Else
                oCmd.Parameters.Add("@COD_HOSPITAL_DESTINO", SqlDbType.Int)
                oCmd.Parameters("@COD_HOSPITAL_DESTINO").Value = DBNull.Value
            End If
            If Not obj._CodHospitalOrigem Is Nothing Then
                oCmd.Parameters.AddWithValue("@COD_HOSPITAL_ORIGEM", obj._CodHospitalOrigem.Value)
            Else
                oCmd.Parameters.Add("@COD_HOSPITAL_ORIGEM", SqlDbType.Int)
                oCmd.Parameters("@COD_HOSPITAL_ORIGEM").Value = DBNull.Value
            End If
            If Not obj._CodPaciente Is Nothing Then
                oCmd.Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
            Else
                oCmd.Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
                oCmd.Parameters("@COD_PACIENTE").Value = DBNull.Value
            End If
            ' Strings compare by VB rules, where Nothing equals String.Empty, so both empty and
            ' Nothing text are stored as NULL.
            If obj._Consciencia <> String.Empty Then
                oCmd.Parameters.AddWithValue("@CONSCIENCIA", obj._Consciencia)
            Else
                oCmd.Parameters.Add("@CONSCIENCIA", Data.SqlDbType.VarChar)
                oCmd.Parameters("@CONSCIENCIA").Value = DBNull.Value
            End If
            If Not obj._DatahoraEvento Is Nothing Then
                oCmd.Parameters.AddWithValue("@DATAHORA_EVENTO", obj._DatahoraEvento.Value)
            Else
                oCmd.Parameters.Add("@DATAHORA_EVENTO", SqlDbType.DateTime)
                oCmd.Parameters("@DATAHORA_EVENTO").Value = DBNull.Value
            End If
            If Not obj._DatahoraInclusao Is Nothing Then
                oCmd.Parameters.AddWithValue("@DATAHORA_INCLUSAO", obj._DatahoraInclusao.Value)
            Else
                oCmd.Parameters.Add("@DATAHORA_INCLUSAO", SqlDbType.DateTime)
                oCmd.Parameters("@DATAHORA_INCLUSAO").Value = DBNull.Value
            End If
            If obj._Descricao <> String.Empty Then
                oCmd.Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
            Else
                oCmd.Parameters.Add("@DESCRICAO", Data.SqlDbType.VarChar)
                oCmd.Parameters("@DESCRICAO").Value = DBNull.Value
            End If
            If obj._Equipe <> String.Empty Then
                oCmd.Parameters.AddWithValue("@EQUIPE", obj._Equipe)
            Else
                oCmd.Parameters.Add("@EQUIPE", Data.SqlDbType.VarChar)
                oCmd.Parameters("@EQUIPE").Value = DBNull.Value
            End If
            If obj._Evento <> String.Empty Then
                oCmd.Parameters.AddWithValue("@EVENTO", obj._Evento)
            Else
                oCmd.Parameters.Add("@EVENTO", Data.SqlDbType.VarChar)
                oCmd.Parameters("@EVENTO").Value = DBNull.Value
            End If
            If obj._Exposicao <> String.Empty Then
                oCmd.Parameters.AddWithValue("@EXPOSICAO", obj._Exposicao)
            Else
                oCmd.Parameters.Add("@EXPOSICAO", Data.SqlDbType.VarChar)
                oCmd.Parameters("@EXPOSICAO").Value = DBNull.Value
            End If
            If Not obj._Idade Is Nothing Then
                oCmd.Parameters.AddWithValue("@IDADE", obj._Idade.Value)
            Else
                oCmd.Parameters.Add("@IDADE", SqlDbType.Int)
                oCmd.Parameters("@IDADE").Value = DBNull.Value
            End If
            If obj._NomeHospitalDestino <> String.Empty Then
                oCmd.Parameters.AddWithValue("@NOME_HOSPITAL_DESTINO", obj._NomeHospitalDestino)
            Else
                oCmd.Parameters.Add("@NOME_HOSPITAL_DESTINO", Data.SqlDbType.VarChar)
                oCmd.Parameters("@NOME_HOSPITAL_DESTINO").Value = DBNull.Value
            End If
            If obj._NomePaciente <> String.Empty Then
                oCmd.Parameters.AddWithValue("@NOME_PACIENTE", obj._NomePaciente)
            Else
                oCmd.Parameters.Add("@NOME_PACIENTE", Data.SqlDbType.VarChar)
                oCmd.Parameters("@NOME_PACIENTE").Value = DBNull.Value
            End If
            If obj._Pulso <> String.Empty Then
                oCmd.Parameters.AddWithValue("@PULSO", obj._Pulso)
            Else
                oCmd.Parameters.Add("@PULSO", Data.SqlDbType.VarChar)
                oCmd.Parameters("@PULSO").Value = DBNull.Value
            End If
            If obj._Sexo <> String.Empty Then
                oCmd.Parameters.AddWithValue("@SEXO", obj._Sexo)
            Else
                oCmd.Parameters.Add("@SEXO", Data.SqlDbType.Char)
                oCmd.Parameters("@SEXO").Value = DBNull.Value
            End If
            If obj._TipoEquipe <> String.Empty Then
                oCmd.Parameters.AddWithValue("@TIPO_EQUIPE", obj._TipoEquipe)
            Else
                oCmd.Parameters.Add("@TIPO_EQUIPE", Data.SqlDbType.VarChar)
                oCmd.Parameters("@TIPO_EQUIPE").Value = DBNull.Value
            End If
            If obj._TsDescricao <> String.Empty Then
                oCmd.Parameters.AddWithValue("@TS_DESCRICAO", obj._TsDescricao)
            Else
                oCmd.Parameters.Add("@TS_DESCRICAO", Data.SqlDbType.VarChar)
                oCmd.Parameters("@TS_DESCRICAO").Value = DBNull.Value
            End If
            If obj._ViasAereas <> String.Empty Then
                oCmd.Parameters.AddWithValue("@VIAS_AEREAS", obj._ViasAereas)
            Else
                oCmd.Parameters.Add("@VIAS_AEREAS", Data.SqlDbType.VarChar)
                oCmd.Parameters("@VIAS_AEREAS").Value = DBNull.Value
            End If
            If obj._Gravidade <> String.Empty Then
                oCmd.Parameters.AddWithValue("@GRAVIDADE", obj._Gravidade)
            Else
                oCmd.Parameters.Add("@GRAVIDADE", Data.SqlDbType.VarChar)
                oCmd.Parameters("@GRAVIDADE").Value = DBNull.Value
            End If
            If obj._NomeCentral <> String.Empty Then
                oCmd.Parameters.AddWithValue("@NOME_CENTRAL", obj._NomeCentral)
            Else
                oCmd.Parameters.Add("@NOME_CENTRAL", Data.SqlDbType.VarChar)
                oCmd.Parameters("@NOME_CENTRAL").Value = DBNull.Value
            End If
            If obj._Removido <> String.Empty Then
                oCmd.Parameters.AddWithValue("@REMOVIDO", obj._Removido)
            Else
                oCmd.Parameters.Add("@REMOVIDO", Data.SqlDbType.VarChar)
                oCmd.Parameters("@REMOVIDO").Value = DBNull.Value
            End If
            If Not obj._EmVagaZero Is Nothing Then
                oCmd.Parameters.AddWithValue("@EM_VAGA_ZERO", obj._EmVagaZero.Value)
            Else
                oCmd.Parameters.Add("@EM_VAGA_ZERO", SqlDbType.Bit)
                oCmd.Parameters("@EM_VAGA_ZERO").Value = DBNull.Value
            End If
            If Not obj._CodServico Is Nothing Then
                oCmd.Parameters.AddWithValue("@COD_SERVICO", obj._CodServico.Value)
            Else
                oCmd.Parameters.Add("@COD_SERVICO", SqlDbType.Int)
                oCmd.Parameters("@COD_SERVICO").Value = DBNull.Value
            End If
            oCmd.CommandText = sb.ToString()

            ' Zero rows affected means the UPDATE found no row with that key. The error is kept in
            ' retval and an own transaction is rolled back. Exit Try then skips the commit, and
            ' the Finally still disposes and releases before the exception is thrown at the end.
            If oCmd.ExecuteNonQuery() = 0 Then
                ' Nenhum registro foi atualizado/inserido
                retval = New ApplicationException("Este Encaminhamento foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                If Not bExternalTrans Then
                    Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Exit Try
            End If
            ' The parameters are cleared because the identity query takes none. @@IDENTITY returns
            ' the last identity generated in this connection's session, read right after the
            ' INSERT inside the same transaction. It comes back as a numeric value, hence the
            ' CInt.
            If bInsert Then
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT @@IDENTITY"
                obj._CodEncaminhamento = CInt(oCmd.ExecuteScalar())
            End If
            If bExternalTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' The two duplicate-key numbers get a message saying the routing already exists; other
            ' SQL errors get the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                retval = New ApplicationException("Este encaminhamento já está cadastrado no sistema. ", ex)
            Else
                retval = New ApplicationException("Erro durante a gravação do encaminhamento. ", ex)
            End If
            ' Rollback is skipped when Trans.Connection is Nothing, which is the case once the
            ' server has already ended the transaction and Rollback itself would throw. A caller's
            ' transaction is never touched here.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing inside the catch still runs the Finally, so the command is disposed and an
            ' own connection is released before the exception leaves.
            Throw retval
        Catch ex As Exception
            retval = New ApplicationException("Erro durante a gravação do encaminhamento. ", ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw retval
        Finally
            If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
            If bExternalTrans = False Then DBControl.ReleaseDBConnection(Conn)
        End Try

        If Not (retval Is Nothing) Then Throw retval
    End Sub

    ''' <summary>
    ''' Marks a routing as removed or restored by writing 1 or 0 to REMOVIDO instead of deleting the
    ''' row. obj must carry a key: an empty key fails with InvalidOperationException inside the Try
    ''' and surfaces as a save error.
    ''' </summary>
    Public Shared Sub RemocaoLogica(ByRef obj As BOEncaminhamento, ByVal Remover As Boolean, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Encaminhamento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bExternalTrans = True
            Conn = Trans.Connection
        End If

        Try
            If bExternalTrans = False Then Trans = Conn.BeginTransaction()
            oCmd = New SqlCommand()
            oCmd.Connection = Conn
            oCmd.Transaction = Trans
            sb = New StringBuilder()
            With oCmd
                sb.Append("UPDATE ENCAMINHAMENTOS SET ")
                sb.Append("	REMOVIDO = @REMOVIDO ")
                sb.Append(" WHERE	COD_ENCAMINHAMENTO = @COD_ENCAMINHAMENTO ")
                .Parameters.AddWithValue("@COD_ENCAMINHAMENTO", obj._CodEncaminhamento.Value)
                If Remover Then
                    .Parameters.AddWithValue("@REMOVIDO", 1)
                Else
                    .Parameters.AddWithValue("@REMOVIDO", 0)
                End If
                .CommandText = sb.ToString()

                ' Zero rows here means no routing has that key any more. This is reported as a
                ' concurrent change, and an own transaction is rolled back, as in Salva.
                If .ExecuteNonQuery() = 0 Then
                    ' Nenhum registro foi atualizado/inserido
                    retval = New ApplicationException("Este Encaminhamento foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                    If Not bExternalTrans Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If
            End With
            If bExternalTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                retval = New ApplicationException("Este encaminhamento já está cadastrado no sistema. ", ex)
            Else
                retval = New ApplicationException("Erro durante a gravação do encaminhamento. ", ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw retval
        Catch ex As Exception
            retval = New ApplicationException("Erro durante a gravação do encaminhamento. ", ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw retval
        Finally
            If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
            If bExternalTrans = False Then DBControl.ReleaseDBConnection(Conn)
        End Try
        If Not (retval Is Nothing) Then Throw retval
    End Sub

    ''' <summary>
    ''' Deletes the routing row by key, committing its own transaction unless one is passed. The
    ''' affected-row count is not checked, so deleting a key that no longer exists completes without
    ''' error. The catch blocks do not throw: the error is kept in retval, the connection is
    ''' released after the Try, and only then is the exception thrown.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOEncaminhamento, Optional ByVal Trans As Object = Nothing)
        Dim Conn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Encaminhamento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bExternalTrans = True
            Conn = Trans.Connection
        End If

        Try
            If bExternalTrans = False Then Trans = Conn.BeginTransaction()
            oCmd = New SqlCommand()
            oCmd.Connection = Conn
            oCmd.Transaction = Trans
            With oCmd
                sb = New StringBuilder()
                sb.Append("DELETE FROM ENCAMINHAMENTOS ")
                sb.Append("WHERE	COD_ENCAMINHAMENTO = @COD_ENCAMINHAMENTO ")
                .Parameters.AddWithValue("@COD_ENCAMINHAMENTO", obj._CodEncaminhamento.Value)
                .CommandText = sb.ToString()
                .ExecuteNonQuery()
            End With
            oCmd.Dispose()
            If bExternalTrans = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A dependency error from the server gets its own message; any other error gets the
            ' generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                retval = New ApplicationException("Este encaminhamento não pode ser removido porque outros objetos dependem dele.", ex)
            Else
                retval = New ApplicationException("Erro durante a remoção do encaminhamento. ", ex)
            End If
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            retval = New ApplicationException("Erro durante a remoção do encaminhamento. ", ex)
            If bExternalTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If bExternalTrans = False Then DBControl.ReleaseDBConnection(Conn)
        If Not (retval Is Nothing) Then Throw retval
    End Sub


    ''' <summary>
    ''' Assembles routing objects from live call data rather than from ENCAMINHAMENTOS: each patient
    ''' with their call, latest qualifying decision, crew, destination and event. The column aliases
    ''' match the names CarregaDR reads. COD_ENCAMINHAMENTO is selected as NULL, so each returned
    ''' object has no key, and Salva would insert it as a new routing.
    ''' </summary>
    Public Shared Function CarregaArrayEncaminhamentosAtualizados(ByVal Filtro As FiltroEncaminhamento, Optional ByVal Trans As Object = Nothing) As BOEncaminhamento()
        Dim Conn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bDoFiltro As Boolean = False
        Dim list As ArrayList = New ArrayList()
        Dim obj As BOEncaminhamento

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("CarregaArrayEncaminhamentos: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            oCmd = New SqlCommand()
            sb = New StringBuilder()

            sb.Append(" SELECT NULL AS COD_ENCAMINHAMENTO, A.COD_CHAMADO, ")
            sb.Append(" P.COD_PACIENTE, P.NOME AS NOME_PACIENTE, P.SEXO, P.IDADE, ")
            ' The TS text falls back to CID code plus description, joined by one space, which is
            ' the form the CID10 join in CarregaDTPorEspecialidade rebuilds. With the + operator,
            ' a NULL in either CID part makes the whole text NULL, and CarregaDR then loads it as
            ' String.Empty.
            sb.Append(" ISNULL(TS.DESCRICAO, CID.CODIGO + ' ' + CID.DESCRICAO)  AS TS_DESCRICAO,   ")
            ' Codes outside the listed values fall through the CASE to NULL and load as empty
            ' text; the same applies to the event codes below.
            sb.Append(" CASE D.GRAVIDADE WHEN 1 THEN 'ILESO' WHEN 2 THEN 'PEQUENA' WHEN 3 THEN 'MEDIA' WHEN 4 THEN 'SEVERA' WHEN 5 THEN 'INDETERMINADA' WHEN 6 THEN 'MORTE' END AS GRAVIDADE, ")
            ' Each questionnaire answer is looked up by code, with 'Não informado' when the code
            ' is NULL or has no match.
            sb.Append(" ISNULL((SELECT Q.NOME FROM QUESTIONARIOS Q WHERE Q.COD_QUESTIONARIO = D.COD_CONSCIENCIA), 'Não informado') AS CONSCIENCIA, ")
            sb.Append(" ISNULL((SELECT Q.NOME FROM QUESTIONARIOS Q WHERE Q.COD_QUESTIONARIO = D.COD_VIAS), 'Não informado') AS VIAS_AEREAS, ")
            sb.Append(" ISNULL((SELECT Q.NOME FROM QUESTIONARIOS Q WHERE Q.COD_QUESTIONARIO = D.COD_PULSO), 'Não informado') AS PULSO, ")
            sb.Append(" ISNULL((SELECT Q.NOME FROM QUESTIONARIOS Q WHERE Q.COD_QUESTIONARIO = D.COD_EXPOSICAO), 'Não informado') AS EXPOSICAO, ")
            ' The destination comes from the decision's hospital when that is set, and otherwise
            ' from the hospital of the call's destination location.
            sb.Append(" ISNULL(H.COD_HOSPITAL, HT.COD_HOSPITAL) AS COD_HOSPITAL_DESTINO,  ")
            sb.Append(" LO.COD_HOSPITAL AS COD_HOSPITAL_ORIGEM,  ")
            sb.Append(" ISNULL(H.NOME, HT.NOME) AS NOME_HOSPITAL_DESTINO, ")
            sb.Append(" TE.NOME AS TIPO_EQUIPE, E.NOME AS EQUIPE, isnull(ev.datahora, d.DATAHORA) AS DATAHORA_EVENTO, ")
            sb.Append(" CASE EV.EVENTO WHEN 2 THEN 'Comunicado'	WHEN 3 THEN 'Deslocando' WHEN 4 THEN 'No Local' ")
            sb.Append("     WHEN 5 THEN 'Removendo' WHEN 6 THEN 'No Destino' WHEN 7 THEN 'Retornando' ")
            sb.Append("     WHEN 8 THEN 'Disponível' WHEN 9 THEN 'Ocorrencia' WHEN 10 THEN 'Higienizacao' ")
            sb.Append("     WHEN 11 THEN 'Manutencao' WHEN 12 THEN 'Abastecimento'  WHEN 13 THEN 'Selecionado' ")
            sb.Append("     WHEN 14 THEN 'Cancelado' WHEN 15 THEN 'Chegada Na Base' WHEN 16 THEN 'Higienizacao Fim' ")
            sb.Append("     WHEN 17 THEN 'Abastecimento Fim' WHEN 18 THEN 'Reservado' END AS EVENTO, ")
            ' The inclusion time is the moment of the query and REMOVIDO is '0', so these objects
            ' carry the current time and read as not removed.
            sb.Append(" EV.DESCRICAO AS DESCRICAO, C.NOME AS NOME_CENTRAL, GETDATE() AS DATAHORA_INCLUSAO, '0' AS REMOVIDO ")
            sb.Append(",D.EM_VAGA_ZERO ")
            sb.Append(",CH.COD_SERVICO ")
            ' WITH(NOLOCK) reads without taking shared locks, so rows from uncommitted work may be
            ' returned.
            sb.Append(" FROM PACIENTES P  WITH(NOLOCK) ")
            sb.Append(" INNER JOIN ANDAMENTOS A WITH(NOLOCK) ON A.COD_CHAMADO = P.COD_CHAMADO ")
            sb.Append(" INNER JOIN CHAMADOS CH WITH(NOLOCK) ON CH.COD_CHAMADO = P.COD_CHAMADO   ")
            sb.Append(" INNER JOIN LOCAIS LO WITH(NOLOCK) ON LO.COD_LOCAL = CH.COD_ORIGEM ")
            sb.Append(" LEFT OUTER JOIN LOCAIS LD WITH(NOLOCK) ON LD.COD_LOCAL = CH.COD_DESTINO ")
            sb.Append(" INNER JOIN DECISOES D WITH(NOLOCK) ON D.COD_PACIENTE = P.COD_PACIENTE ")
            ' The decision joined is the highest COD_DECISAO for the patient. When the call's
            ' MOTIVO is not 2, only decisions with a destination hospital qualify; with MOTIVO 2,
            ' any decision does. This is an inner join, so patients without a qualifying decision
            ' drop out.
            sb.Append("     AND D.COD_DECISAO = (SELECT MAX(COD_DECISAO) FROM DECISOES D WITH(NOLOCK) WHERE D.COD_PACIENTE = P.COD_PACIENTE AND ((CH.MOTIVO <> 2  AND D.COD_HOSPITAL_DESTINO IS NOT NULL) OR (CH.MOTIVO = 2))) ")
            sb.Append(" LEFT OUTER JOIN EQUIPES E WITH(NOLOCK) ON E.COD_EQUIPE = D.COD_EQUIPE ")
            sb.Append(" LEFT OUTER JOIN TIPOS_EQUIPES TE WITH(NOLOCK) ON TE.COD_TIPO_EQUIPE = E.COD_TIPO_EQUIPE ")
            sb.Append(" LEFT OUTER JOIN CENTRAIS C WITH(NOLOCK) ON C.COD_CENTRAL = E.COD_CENTRAL  ")
            sb.Append(" LEFT OUTER JOIN HOSPITAIS H WITH(NOLOCK) ON H.COD_HOSPITAL = D.COD_HOSPITAL_DESTINO ")
            sb.Append(" LEFT OUTER JOIN HOSPITAIS Ht WITH(NOLOCK) ON Ht.COD_HOSPITAL = LD.COD_HOSPITAL ")
            sb.Append(" LEFT OUTER JOIN EVENTOS EV WITH(NOLOCK) ON EV.COD_EVENTO = E.COD_EVENTO ")
            sb.Append(" LEFT OUTER JOIN TIPOS_SOCORRO TS WITH(NOLOCK) ON TS.COD_TS = D.COD_TS ")
            sb.Append(" LEFT OUTER JOIN CID10 CID WITH(NOLOCK) ON CID.COD_CID10 = D.COD_CID10 ")
            sb.Append(" WHERE A.SITUACAO <> 5 ")
            ' The WHERE is already open, so bDoFiltro is set to make MontaFiltros continue with
            ' AND.
            bDoFiltro = True
            ' Filtro is read directly here, so it must not be Nothing; a Nothing fails inside the
            ' Try and surfaces as a load error. The destination test accepts either the decision's
            ' hospital or the destination location's hospital.
            If Not Filtro.CodHospitalDestino Is Nothing Then
                sb.Append("	AND (D.COD_HOSPITAL_DESTINO = @COD_HOSPITAL_DESTINO OR HT.COD_HOSPITAL = @COD_HOSPITAL_DESTINO)")
                oCmd.Parameters.AddWithValue("@COD_HOSPITAL_DESTINO", Filtro.CodHospitalDestino.Value)
            End If
            ' In this query P is PACIENTES, so the clauses MontaFiltros adds refer to PACIENTES
            ' columns of the same names, not to ENCAMINHAMENTOS.
            MontaFiltros(Filtro, sb, oCmd, bDoFiltro)

            oCmd.CommandText = sb.ToString
            oCmd.Connection = Conn
            If Not Trans Is Nothing Then oCmd.Transaction = Trans
            oDR = oCmd.ExecuteReader()
            While oDR.Read
                obj = New BOEncaminhamento()
                CarregaDR(oDR, obj)
                list.Add(obj)
            End While
            oDR.Close()
            oDR = Nothing
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            retval = New ApplicationException("Erro durante a carga do array de Encaminhamento. ", ex)
        Finally
            If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not (retval Is Nothing) Then Throw retval

        Return CType(list.ToArray(GetType(BOEncaminhamento)), BOEncaminhamento())
    End Function

    ''' <summary>
    ''' Reports whether ENCAMINHAMENTOS has the EM_VAGA_ZERO column, on the database named by UseDB
    ''' or on the transaction's connection. COL_LENGTH gives NULL when the column is absent and its
    ''' byte length otherwise. The test is therefore True only for a column defined with length 1,
    ''' as a bit column is. The Boolean is returned boxed as Object.
    ''' </summary>
    Public Shared Function ExisteAtributoEmVagaZero(Optional Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Object
        Dim retorno As [Boolean] = False

        Dim Conn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("Encaminhamento: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            oCmd = New SqlCommand()
            sb = New StringBuilder()
            sb.Append("SELECT COL_LENGTH('ENCAMINHAMENTOS','EM_VAGA_ZERO') AS EXISTE ")
            oCmd.CommandText = sb.ToString
            oCmd.Connection = Conn
            If Not Trans Is Nothing Then oCmd.Transaction = Trans
            oDR = oCmd.ExecuteReader()
            If oDR.Read() Then
                ' ToString followed by Integer.Parse accepts whatever numeric type the driver
                ' returns. The DBNull check must come first, because AndAlso stops before the
                ' parse.
                retorno = oDR("EXISTE") IsNot DBNull.Value AndAlso Integer.Parse(oDR("EXISTE").ToString) = 1
            End If
            oDR.Close()
            oDR = Nothing
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            retval = New ApplicationException("Erro durante a carga do array de Encaminhamento. ", ex)
        Finally
            If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not (retval Is Nothing) Then Throw retval

        Return retorno
    End Function

    ''' <summary>
    ''' Lists zero-vacancy routings to active hospitals whose event happened in the last 24 hours by
    ''' the server clock. Rows are ordered newest first, then by patient name, since positions 1 and
    ''' 5 are DATA_HORA and PACIENTE. It opens and releases its own production connection and takes
    ''' no transaction.
    ''' </summary>
    Public Shared Function CarregaDTVagaZero() As DataTable
        Dim Conn As SqlConnection = Nothing
        Dim oCmd As SqlCommand
        Dim sb As StringBuilder
        Dim retval As ApplicationException = Nothing
        Dim dt As DataTable

        dt = New DataTable()

        Try
            Conn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException("Encaminhamento: Erro durante a conexão com o banco de dados. ", ex)
        End Try

        Try

            oCmd = New SqlCommand()
            sb = New StringBuilder()
            Dim sbLastEnc As StringBuilder = New StringBuilder()

            sb.AppendFormat("SELECT {0}", Environment.NewLine)
            sb.AppendFormat("  E.DATAHORA_EVENTO AS DATA_HORA {0}", Environment.NewLine)
            sb.AppendFormat(", ISNULL(CAST(E.COD_CHAMADO AS VARCHAR),'') AS CHAMADO {0}", Environment.NewLine)
            sb.AppendFormat(", E.COD_HOSPITAL_DESTINO AS COD_HOSPITAL {0}", Environment.NewLine)
            sb.AppendFormat(", E.NOME_HOSPITAL_DESTINO AS HOSPITAL {0}", Environment.NewLine)
            sb.AppendFormat(", E.NOME_PACIENTE AS PACIENTE {0}", Environment.NewLine)
            sb.AppendFormat(", E.SEXO {0}", Environment.NewLine)
            sb.AppendFormat(", CONVERT(VARCHAR, E.IDADE) AS IDADE {0}", Environment.NewLine)
            sb.AppendFormat(", E.TS_DESCRICAO AS TIPO_SOCORRO {0}", Environment.NewLine)
            sb.AppendFormat(", SA.NOME AS SERVICOAPOIO {0}", Environment.NewLine)
            sb.AppendFormat("FROM ENCAMINHAMENTOS E {0}", Environment.NewLine)
            sb.AppendFormat(" INNER JOIN HOSPITAIS H ON  H.COD_HOSPITAL = E.COD_HOSPITAL_DESTINO AND H.ATIVO = 1 {0}", Environment.NewLine)
            ' Unlike the outer join in the other panels, this is an inner join, so routings
            ' without a support service are left out.
            sb.AppendFormat(" INNER JOIN SERVICOS_APOIO SA ON E.COD_SERVICO = SA.COD_SERVICO {0}", Environment.NewLine)
            ' The window is relative to GETDATE() down to the moment, not calendar days: an event
            ' 23 hours ago is included, one 25 hours ago is not.
            sb.AppendFormat("WHERE E.DATAHORA_EVENTO > DATEADD(HOUR,-24,GETDATE()) {0}", Environment.NewLine)
            sb.AppendFormat(" AND E.EM_VAGA_ZERO = 1 {0}", Environment.NewLine)
            sb.AppendFormat("ORDER BY 1 DESC, 5 {0}", Environment.NewLine)

            oCmd.CommandText = sb.ToString
            oCmd.Connection = Conn

            Dim da As SqlDataAdapter = New SqlDataAdapter(oCmd)
            da.Fill(dt)
            da.Dispose()

        Catch ex As Exception
            retval = New ApplicationException("Erro durante a carga do data table de Encaminhamento. ", ex)
        Finally
            If Not oCmd Is Nothing Then CType(oCmd, IDisposable).Dispose()
        End Try

        DBControl.ReleaseDBConnection(Conn)

        If Not (retval Is Nothing) Then Throw retval

        Return dt
    End Function

End Class
