' Reads and writes rows of the TURNOS_HORARIOS table through SqlClient, and keeps a shared
' dictionary of every row for code-to-text lookups. SqlSelect supplies the common column list,
' MontaFiltros appends WHERE conditions and their parameters from a filter, and CarregaDR copies a
' reader row into a BOTurnoHorario; Carrega, CarregaArray and the list loaders combine these. Each
' public method takes an optional transaction: when one is given, its connection is used and the
' caller keeps ownership; when it is absent, the method opens its own connection and releases it
' before returning. Salva and Remove clear Cache after success, so Valor2Texto and CarregaCache
' rebuild it through CarregaArray on their next call.
Imports TeldeRex

'-----------------------------------------------------------
' Describe: Classe genérica de acesso a dados - Data Access Layer
' Table: TURNOS_HORARIOS
'-----------------------------------------------------------
Public Class DBTurnoHorario
    ''' <summary>
    ''' Shared by every caller and keyed by COD_TURNO_HORARIOS. It is filled on first use from all
    ''' rows, active and inactive. Salva and Remove reset it, so the next use reloads it.
    ''' </summary>
    Public Shared Cache As Dictionary(Of Integer, BOTurnoHorario) = Nothing

#Region "Valor2Texto"
    ''' <summary>
    ''' Turns a code into display text from Cache. If Cache is Nothing, it fills Cache first and
    ''' then calls itself once, so the lookup runs on the filled dictionary. Abreviada returns only
    ''' the abbreviation. Any other mode appends the start and end times in parentheses, e.g.
    ''' abbreviation M with 08:00:00 to 12:00:00 gives "M(08:00 - 12:00)".
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Cod_Horario As Integer, Optional Modo As BOTurnoHorario.enumTipoDescricao = BOTurnoHorario.enumTipoDescricao.Abreviada) As String
        If Cache Is Nothing Then
            ' An empty FiltroTurnoHorario makes MontaFiltros add no condition, which is what makes
            ' this load cover the whole table.
            Dim Lista As Array = CarregaArray(New FiltroTurnoHorario)
            Dim oCache As New Dictionary(Of Integer, BOTurnoHorario)
            Dim i As Integer
            Dim obj As BOTurnoHorario
            ' With no rows the array has LBound 0 and UBound -1, so the loop is skipped and Cache
            ' becomes an empty dictionary. Every later lookup then throws until Salva or Remove
            ' resets it.
            For i = LBound(Lista) To UBound(Lista)
                obj = Lista(i)
                ' Add throws on a duplicate key, and .Value throws for a row with a NULL code.
                ' Either case aborts the fill and leaves Cache as Nothing.
                oCache.Add(obj.CodTurnoHorarios.Value, obj)
            Next
            ' Cache is assigned only after the dictionary is complete, so this method never
            ' publishes a half-filled one.
            Cache = oCache
            Return Valor2Texto(Cod_Horario, Modo)
        Else
            If Modo = BOTurnoHorario.enumTipoDescricao.Abreviada Then
                ' Item throws KeyNotFoundException when the code is not in the cache.
                Return Cache.Item(Cod_Horario).Abreviatura
            Else
                ' A TIME value read as TimeSpan prints as hh:mm:ss, so Substring(0, 5) keeps hours
                ' and minutes; "07:30:00" becomes "07:30".
                Return Cache.Item(Cod_Horario).Abreviatura + "(" + Cache.Item(Cod_Horario).HorarioInicio.ToString.Substring(0, 5) + " - " + Cache.Item(Cod_Horario)._HorarioFinal.ToString.Substring(0, 5) + ")"
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the cached BOTurnoHorario for a code. When Cache is Nothing it fills it the same way
    ''' as Valor2Texto and re-enters once. A code not in Cache raises KeyNotFoundException from
    ''' Item.
    ''' </summary>
    Public Shared Function CarregaCache(ByVal Cod_Horario As Integer) As BOTurnoHorario
        If Cache Is Nothing Then
            Dim Lista As Array = CarregaArray(New FiltroTurnoHorario)
            Dim oCache As New Dictionary(Of Integer, BOTurnoHorario)
            Dim i As Integer
            Dim obj As BOTurnoHorario
            For i = LBound(Lista) To UBound(Lista)
                obj = Lista(i)
                oCache.Add(obj.CodTurnoHorarios.Value, obj)
            Next
            Cache = oCache
            Return CarregaCache(Cod_Horario)
        Else
            Return Cache.Item(Cod_Horario)
        End If
    End Function
#End Region

#Region "Carrega"
    ''' <summary>
    ''' Loads one row by primary key into the caller's obj and returns True when a row was found.
    ''' With no row, obj is left unchanged and the result is False. The connection comes from
    ''' obj.CurrentDB unless Trans is given; Trans is typed Object, so its Connection is reached
    ''' late-bound.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTurnoHorario, ByVal CodTurnoHorarios As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim ExceptionCarrega As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim Encontrou As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exConn As Exception
                ' A connection failure is wrapped and thrown at once, since there is no connection
                ' yet to release.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOS_HORARIOSSingular")), exConn)
            End Try
        Else
            cn = Trans.Connection
        End If
        Try

            sql = New Text.StringBuilder
            sql.Append(SqlSelect())
            sql.Append("WHERE  COD_TURNO_HORARIOS = @COD_TURNO_HORARIOS ")

            Using cmdGet As New SqlClient.SqlCommand(sql.ToString, cn)
                cmdGet.Parameters.AddWithValue("@COD_TURNO_HORARIOS", CodTurnoHorarios)

                ' A command on a connection with an open local transaction must be enlisted in it,
                ' or SqlClient refuses to execute it.
                If Trans IsNot Nothing Then cmdGet.Transaction = Trans
                dr = cmdGet.ExecuteReader
                ' Only the first row is read, so a second row with the same code would be ignored.
                If dr.Read Then
                    Encontrou = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch exGet As Exception
            DBControl.FechaDataReader(dr)
            ' The error is held instead of rethrown, so the connection release below still runs
            ' before the wrapped exception reaches the caller.
            ExceptionCarrega = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTURNOS_HORARIOSSingular")), exGet)
        End Try

        ' Only a connection that this method opened is released; a caller's transaction keeps its
        ' connection open.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If ExceptionCarrega IsNot Nothing Then Throw ExceptionCarrega

        Return Encontrou
    End Function
#End Region

#Region "CarregaListaAK1  "
    ''' <summary>
    ''' Appends one item per active row to oList.Items without clearing it first. Each item's text
    ''' is "start - end - abbreviation", e.g. "08:00 - 12:00 - M", and its value is the code. The
    ''' query always uses the fixed ATIVO = 1 condition on the Producao database. oList is
    ''' late-bound, so any object whose Items accepts the added ListItem works.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroBase, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim ExceptionCarrega As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch exConn As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBASESSingular")), exConn)
            End Try
        Else
            cn = Trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand
                ' monta instrução sql
                sql = New Text.StringBuilder
                sql.Append(SqlSelect())
                sql.Append("WHERE  ATIVO = @ATIVO ")
                cmd.Parameters.AddWithValue("@ATIVO", 1)

                cmd.CommandText = sql.ToString
                cmd.Connection = cn
                If Trans IsNot Nothing Then cmd.Transaction = Trans
                'execute sql
                dr = cmd.ExecuteReader
                'executa o laço de repetição para adicionar as entidades na lista
                While dr.Read
                    'monta entidades e adiciona à lista
                    oList.Items.Add(New SyleNia.ListItem(dr("HORARIO_INICIO_STR") & " - " & dr("HORARIO_FINAL_STR") + " - " + dr("ABREVIATURA"), dr("COD_TURNO_HORARIOS")))

                End While

                dr.Close()
                ' dr is cleared after Close, so an error raised after this point passes Nothing to
                ' FechaDataReader instead of the closed reader.
                dr = Nothing

            End Using
        Catch exGet As Exception
            DBControl.FechaDataReader(dr)
            ExceptionCarrega = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabBASESSingular")), exGet)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If ExceptionCarrega IsNot Nothing Then Throw ExceptionCarrega
    End Sub
#End Region

#Region "CarregaArray"
    ''' <summary>
    ''' Returns every row the filter matches as a typed array, capped at nMaxReg rows when nMaxReg
    ''' is above zero; zero or a negative value means no cap. No ORDER BY is added, so row order is
    ''' whatever the server returns. With no match the result is an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTurnoHorario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTurnoHorario()
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim ExceptionCarrega As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim aList As New ArrayList
        Dim obj As BOTurnoHorario

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch exConn As Exception
                Throw New ApplicationException("TurnoHorario: Erro durante a conexão com o banco de dados. ", exConn)
            End Try
        Else
            cn = Trans.Connection
        End If
        Try

            Using cmd As New SqlClient.SqlCommand

                ' monta instrução sql
                sql = New Text.StringBuilder
                sql.Append(SqlSelect())

                ' Replace acts on every "SELECT" in the text, and SqlSelect contains it once. So
                ' nMaxReg = 20 turns the start into "SELECT TOP 20" followed by the column list.
                If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                ' bWhere starts False because SqlSelect ends without a WHERE, so the first filter
                ' condition opens one.
                MontaFiltros(Filtro, sql, cmd, bWhere)

                cmd.CommandText = sql.ToString
                cmd.Connection = cn
                If Trans IsNot Nothing Then cmd.Transaction = Trans
                'execute sql
                dr = cmd.ExecuteReader
                'executa o laço de repetição para adicionar as entidades na lista
                While dr.Read
                    'monta entidades e adiciona à lista
                    obj = New BOTurnoHorario
                    CarregaDR(dr, obj)
                    aList.Add(obj)
                End While

                dr.Close()
                dr = Nothing

            End Using

        Catch exGet As Exception
            DBControl.FechaDataReader(dr)
            ExceptionCarrega = New ApplicationException("Erro durante a carga do array de TurnoHorario. ", exGet)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If ExceptionCarrega IsNot Nothing Then Throw ExceptionCarrega

        ' ToArray with the element type builds an array of BOTurnoHorario rather than Object,
        ' matching the declared return type.
        Return aList.ToArray(GetType(BOTurnoHorario))
    End Function
#End Region

#Region "MontaFiltros"
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTurnoHorario, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
            ' In VB a Nothing string compares equal to String.Empty, so both an empty and an unset
            ' text skip this condition. The value goes to LIKE unchanged, so any wildcards must
            ' come from the caller.
            If Filtro.Abreviatura <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ABREVIATURA LIKE @Abreviatura ")
                oCmd.Parameters.AddWithValue("@Abreviatura", Filtro.Abreviatura)
            End If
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
            If Filtro.CodTurnoHorarios.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TURNO_HORARIOS = @CodTurnoHorarios ")
                oCmd.Parameters.AddWithValue("@CodTurnoHorarios", Filtro.CodTurnoHorarios.Value)
            End If
            ' CodTurnoHorariosI and CodTurnoHorariosF form an inclusive range, and either bound
            ' may be set alone. With I = 3 and F = 7, only codes 3 through 7 pass.
            If Filtro.CodTurnoHorariosI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TURNO_HORARIOS >= @CodTurnoHorariosI ")
                oCmd.Parameters.AddWithValue("@CodTurnoHorariosI", Filtro.CodTurnoHorariosI.Value)
            End If
            If Filtro.CodTurnoHorariosF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TURNO_HORARIOS <= @CodTurnoHorariosF ")
                oCmd.Parameters.AddWithValue("@CodTurnoHorariosF", Filtro.CodTurnoHorariosF.Value)
            End If
            ' Descricao follows the same rule as Abreviatura: Nothing and empty are skipped, and
            ' the caller supplies any wildcards.
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If
        End If
    End Sub
#End Region

#Region "SqlSelect"
    ''' <summary>
    ''' Builds the column list shared by Carrega, CarregaArray and CarregaListaAK1. It has no WHERE,
    ''' so callers append their own conditions. The _STR columns cast each TIME to text and keep
    ''' five characters for list captions, e.g. 14:00:00 becomes "14:00".
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New Text.StringBuilder

        sb.Append("SELECT	ABREVIATURA ")
        sb.Append("	,ATIVO ")
        sb.Append("	,COD_TURNO_HORARIOS ")
        sb.Append("	,DESCRICAO ")
        sb.Append("	,HORARIO_FINAL ")
        sb.Append("	,HORARIO_INICIO ")
        sb.Append("	,SUBSTRING(CAST(HORARIO_INICIO  AS VARCHAR(50)),1,5) AS HORARIO_INICIO_STR ")
        sb.Append("	,SUBSTRING(CAST(HORARIO_FINAL AS VARCHAR(50)),1,5) AS HORARIO_FINAL_STR ")
        ' The alias P is what MontaFiltros' P.-qualified conditions refer to.
        sb.Append("FROM	TURNOS_HORARIOS AS P ")

        Return sb.ToString
    End Function
#End Region

#Region "CarregaDR"
    ''' <summary>
    ''' Copies one reader row into obj. NULL text columns become String.Empty and NULL nullable
    ''' columns become Nothing. Salva turns String.Empty back into NULL, so an empty text and a NULL
    ''' round-trip the same way. Columns are read by name, so any SELECT passed here must return all
    ''' six.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOTurnoHorario)
        If oDR("ABREVIATURA") IsNot DBNull.Value Then
            obj._Abreviatura = oDR("ABREVIATURA")
        Else
            obj._Abreviatura = String.Empty
        End If
        If oDR("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = oDR("ATIVO")
        Else
            obj._Ativo = Nothing
        End If
        If oDR("COD_TURNO_HORARIOS") IsNot DBNull.Value Then
            obj._CodTurnoHorarios = oDR("COD_TURNO_HORARIOS")
        Else
            obj._CodTurnoHorarios = Nothing
        End If
        If oDR("DESCRICAO") IsNot DBNull.Value Then
            obj._Descricao = oDR("DESCRICAO")
        Else
            obj._Descricao = String.Empty
        End If
        If oDR("HORARIO_FINAL") IsNot DBNull.Value Then
            obj._HorarioFinal = oDR("HORARIO_FINAL")
        Else
            obj._HorarioFinal = Nothing
        End If
        If oDR("HORARIO_INICIO") IsNot DBNull.Value Then
            obj._HorarioInicio = oDR("HORARIO_INICIO")
        Else
            obj._HorarioInicio = Nothing
        End If
    End Sub
#End Region

#Region "Salva"
    ''' <summary>
    ''' Inserts obj when it has no code and updates it otherwise, then clears Cache. After an
    ''' insert, the new identity value is written back into obj. When Trans is Nothing, the method
    ''' begins, commits or rolls back its own transaction on a connection from obj.CurrentDB.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTurnoHorario, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim ExceptionSalva As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        Dim bInsert As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exConn As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOS_HORARIOSSingular")), exConn)
            End Try
        Else
            ' bExternalTrans = True means the caller owns the transaction. This method then never
            ' commits, rolls back or releases the connection.
            bExternalTrans = True
            cn = Trans.Connection
        End If

        Try
            ' The local transaction must exist before the command is set up, because
            ' cmd.Transaction is taken from Trans just below.
            If Not bExternalTrans Then Trans = cn.BeginTransaction

            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = cn
                cmd.Transaction = Trans

                sb = New Text.StringBuilder
                With cmd
                    If Not obj._CodTurnoHorarios.HasValue Then
                        bInsert = True
                        sb.Append("INSERT INTO TURNOS_HORARIOS( ")
                        sb.Append("	ABREVIATURA ")
                        sb.Append("	,ATIVO ")
                        sb.Append("	,DESCRICAO ")
                        sb.Append("	,HORARIO_FINAL ")
                        sb.Append("	,HORARIO_INICIO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@ABREVIATURA ")
                        sb.Append("	,@ATIVO ")
                        sb.Append("	,@DESCRICAO ")
                        sb.Append("	,@HORARIO_FINAL ")
                        sb.Append("	,@HORARIO_INICIO ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE TURNOS_HORARIOS SET ")
                        sb.Append("	ABREVIATURA = @ABREVIATURA ")
                        sb.Append("	,ATIVO = @ATIVO ")
                        sb.Append("	,DESCRICAO = @DESCRICAO ")
                        sb.Append("	,HORARIO_FINAL = @HORARIO_FINAL ")
                        sb.Append("	,HORARIO_INICIO = @HORARIO_INICIO ")
                        sb.Append("WHERE	COD_TURNO_HORARIOS = @COD_TURNO_HORARIOS ")
                        .Parameters.AddWithValue("@COD_TURNO_HORARIOS", obj._CodTurnoHorarios.Value)
                    End If

                    ' Empty text and unset values are sent as NULL, each through a parameter added
                    ' with an explicit SqlDbType for its column kind.
                    If obj._Abreviatura <> String.Empty Then
                        .Parameters.AddWithValue("@ABREVIATURA", obj._Abreviatura)
                    Else
                        .Parameters.Add("@ABREVIATURA", SqlDbType.VarChar)
                        .Parameters("@ABREVIATURA").Value = DBNull.Value
                    End If
                    If obj._Ativo.HasValue Then
                        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
                    Else
                        .Parameters.Add("@ATIVO", SqlDbType.Bit)
                        .Parameters("@ATIVO").Value = DBNull.Value
                    End If
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If
                    If obj._HorarioFinal.HasValue Then
                        .Parameters.AddWithValue("@HORARIO_FINAL", obj._HorarioFinal.Value)
                    Else
                        .Parameters.Add("@HORARIO_FINAL", SqlDbType.Time)
                        .Parameters("@HORARIO_FINAL").Value = DBNull.Value
                    End If
                    If obj._HorarioInicio.HasValue Then
                        .Parameters.AddWithValue("@HORARIO_INICIO", obj._HorarioInicio.Value)
                    Else
                        .Parameters.Add("@HORARIO_INICIO", SqlDbType.Time)
                        .Parameters("@HORARIO_INICIO").Value = DBNull.Value
                    End If

                    ' executando
                    .CommandText = sb.ToString
                    ' Zero rows affected means, for an update, that no row has this code. The held
                    ' error sends control through Finally and then to the final throw. Cache is
                    ' not reset on this path.
                    If .ExecuteNonQuery = 0 Then
                        ExceptionSalva = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTURNOS_HORARIOSSingular")))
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
                    ' @@IDENTITY returns the last identity value produced on this connection. It
                    ' therefore runs on the same connection and transaction, before the commit
                    ' below.
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodTurnoHorarios = CInt(cmd.ExecuteScalar)
                End If
            End Using
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Cache is reset only on the success path; every error path throws before reaching
            ' this line.
            Cache = Nothing
        Catch dbex As SqlClient.SqlException
            ' Both duplicate-key error numbers map to the already-registered message. Any other
            ' SqlException gets the generic save message.
            If dbex.Number = SQL_CHAVE_DUPLICADA Or dbex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ExceptionSalva = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTURNOS_HORARIOSSingular"), String.Empty), dbex)
            Else
                ExceptionSalva = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTURNOS_HORARIOSSingular")), dbex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' Rollback is attempted only while the transaction still has a connection; a
                ' SqlTransaction whose Connection is Nothing has already ended.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ExceptionSalva
        Catch ex As Exception
            ExceptionSalva = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTURNOS_HORARIOSSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ExceptionSalva
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If bInsert AndAlso ExceptionSalva IsNot Nothing Then obj._CodTurnoHorarios = Nothing
            ' Finally runs on every path, including Exit Try and the rethrows, so a connection
            ' this method opened is always released.
            If Not bExternalTrans Then DBControl.ReleaseDBConnection(cn)
        End Try

        ' This line is reached only from the Exit Try path, where the zero-rows error was held
        ' rather than thrown.
        If ExceptionSalva IsNot Nothing Then Throw ExceptionSalva
    End Sub
#End Region

#Region "Remove"
    ''' <summary>
    ''' Deletes the row with obj's code and clears Cache. obj must have a code; without one, .Value
    ''' throws and the error is reported as a removal error. The affected row count is not checked,
    ''' so a code with no row completes normally.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTurnoHorario, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim ExceptionRemove As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch exConn As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTURNOS_HORARIOSSingular")), exConn)
            End Try
        Else
            bExternalTrans = True
            cn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then Trans = cn.BeginTransaction

            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = cn
                cmd.Transaction = Trans

                With cmd
                    sb = New Text.StringBuilder
                    sb.Append("DELETE FROM TURNOS_HORARIOS ")
                    sb.Append("WHERE	COD_TURNO_HORARIOS = @COD_TURNO_HORARIOS ")
                    .Parameters.AddWithValue("@COD_TURNO_HORARIOS", obj._CodTurnoHorarios.Value)

                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            Cache = Nothing
        Catch dbex As SqlClient.SqlException
            ' The SQL_POSSUI_DEPENDENCIAS error number selects the dependency message. Other
            ' SqlExceptions get the generic removal text.
            If dbex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ExceptionRemove = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTURNOS_HORARIOSSingular")), dbex)
            Else
                ExceptionRemove = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTURNOS_HORARIOSSingular")), dbex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            ExceptionRemove = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTURNOS_HORARIOSSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Errors here are held rather than thrown from the catch blocks, so this single release
        ' covers every path before the rethrow.
        If Not bExternalTrans Then DBControl.ReleaseDBConnection(cn)

        If ExceptionRemove IsNot Nothing Then Throw ExceptionRemove
    End Sub
#End Region

    ''' <summary>
    ''' Fills oList with one item per matching code, with the abbreviation as text. It applies the
    ''' filter, leaves out every code already in oExceptionList, and sorts the rows by start time.
    ''' This query has its own column list, which is why it reads columns by position instead of
    ''' through CarregaDR.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTurnoHorario, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim ExceptionCarrega As ApplicationException = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch exConn As Exception
                Throw New ApplicationException("TurnoHorario: Erro durante a conexão com o banco de dados. ", exConn)
            End Try
        Else
            cn = Trans.Connection
        End If
        Try
            Using cmd As New SqlClient.SqlCommand

                ' monta instrução sql
                sql = New Text.StringBuilder

                sql.Append("SELECT	")
                ' AppendFormat places TOP right after SELECT; e.g. nMaxReg = 5 gives "SELECT TOP 5
                ' COD_TURNO_HORARIOS, ...". A value of zero or less adds no cap.
                If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sql.Append("COD_TURNO_HORARIOS, ABREVIATURA, ")
                sql.Append("HORARIO_INICIO, HORARIO_FINAL, DESCRICAO, ATIVO ")
                sql.Append("FROM	TURNOS_HORARIOS AS P ")

                MontaFiltros(Filtro, sql, cmd, bWhere)

                ' Each excluded code gets its own numbered parameter, e.g. two items give
                ' "COD_TURNO_HORARIOS NOT IN ( @Exc0,@Exc1 )". A Nothing or empty list adds no
                ' clause, because AndAlso skips the Count check when the list is Nothing.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    sql.Append(" COD_TURNO_HORARIOS NOT IN ( ")
                    Dim sIn As New Text.StringBuilder
                    Dim nExc As Integer = 0
                    ' Every item in oExceptionList must be a SyleNia.ListItem, or the loop's cast
                    ' fails.
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        ' The comma goes before every parameter name except the first.
                        If sIn.Length > 0 Then sIn.Append(",")
                        sIn.Append("@Exc" & nExc.ToString)
                        cmd.Parameters.AddWithValue("@Exc" & nExc.ToString, oItem.Value)
                        nExc += 1
                    Next
                    sql.Append(sIn.ToString)
                    sql.Append(" ) ")
                End If

                ' Column 3 of this SELECT is HORARIO_INICIO, so rows come back sorted by start
                ' time. ORDER BY must follow every WHERE condition, which is why it is appended
                ' last.
                sql.Append("ORDER BY 3 ")

                cmd.CommandText = sql.ToString
                cmd.Connection = cn
                If Trans IsNot Nothing Then cmd.Transaction = Trans
                'execute sql
                dr = cmd.ExecuteReader
                ' The list is cleared only after ExecuteReader succeeds, so a failing query leaves
                ' the old items in place.
                oList.Items.Clear()
                'executa o laço de repetição para adicionar as entidades na lista
                While dr.Read
                    'monta entidades e adiciona à lista
                    oList.Items.Add(New SyleNia.ListItem(dr(1), dr(0)))
                End While

                dr.Close()
                dr = Nothing

            End Using
        Catch exGet As Exception
            DBControl.FechaDataReader(dr)
            ExceptionCarrega = New ApplicationException("Erro durante a carga do Turnos_Horarios. ", exGet)
        End Try

        ' Release happens before the held error is thrown, and only for a connection this method
        ' opened.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If ExceptionCarrega IsNot Nothing Then Throw ExceptionCarrega
    End Sub
End Class
