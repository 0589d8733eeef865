' Reads and writes rows of the PRESCRICOES_NOVAS table for BOPrescricoesNovas objects through
' shared methods. The load methods start from the SqlSelect query, narrow it with MontaFiltros and
' an optional FiltroPrescricaoNova, and copy each row into an object through CarregaDR. Salva and
' Remove write back by the COD_PRESCRICAO_NOVAS key. When no transaction object is passed in, each
' method takes a connection from DBControl and releases it itself; when one is passed in, the
' method runs on that transaction's connection and leaves it open. Salva compares the TSTAMP held
' in the object on UPDATE, so that value must come from an earlier load or save of the same row.
Imports SAPHPBO
Imports TeldeRex
Public Class DBPrescricoesNovas

    Friend BOPrescricoesNovas As Object

#Region "CRUD Padrão..."

    ''' <summary>
    ''' Carrega um objeto BOPrescricoesNovas.
    ''' </summary>
    ''' <param name="obj">Objeto BOPrescricoesNovas</param>
    ''' <returns>Retorna parametro Preenchido e True se conseguiu carregar</returns>
    ''' <remarks>O objeto deve exitir na tabela PRESCRICOES_NOVAS.</remarks>
    Public Overloads Shared Function Carrega(ByRef obj As BOPrescricoesNovas, _
                                              ByVal CodPrescricaoNova As Integer, _
                                              Optional ByVal Trans As Object = Nothing) As Boolean

        ' Loads the single row whose COD_PRESCRICAO_NOVAS equals CodPrescricaoNova into obj and
        ' returns True, or returns False with obj untouched when no row matches. Without Trans,
        ' obj.CurrentDB chooses the database, so obj must already exist and carry that value. With
        ' Trans, the caller's connection and transaction are reused and left open.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing

        Dim bOK As Boolean = False

        If Trans Is Nothing Then
            'Obtem a conexão..
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' A failure to connect is thrown at once, since there is no connection to release
                ' yet.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
            End Try
        Else
            ' Trans is late-bound, so its Connection is read at run time. It is cast to
            ' SqlTransaction for the command below, so in practice it must be one.
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            sb = New Text.StringBuilder()
            'Cria o texto do SQL
            sb.Append(SqlSelect())
            ' SqlSelect ends with a trailing space after the alias P, which lets this WHERE be
            ' appended directly.
            sb.Append("WHERE  COD_PRESCRICAO_NOVAS = @COD_PRESCRICAO_NOVAS ")


            Using oCmd As New SqlClient.SqlCommand(sb.ToString(), cn)
                oCmd.Parameters.AddWithValue("@COD_PRESCRICAO_NOVAS", CodPrescricaoNova)
                ' A command on a connection with a pending local transaction must be enlisted in
                ' it, or SqlClient refuses to execute it.
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                oDR = oCmd.ExecuteReader()

                ' Only the first row is read, because the key is expected to identify at most one
                ' row.
                If oDR.Read Then
                    bOK = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' On failure the reader may still be open, so it is closed through DBControl first.
            ' The error is stored rather than thrown, so the connection below is released before
            ' it leaves the method.
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
        End Try

        ' Only a connection obtained by this method is released; a caller's transaction connection
        ' stays open.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If oException IsNot Nothing Then Throw oException

        Return bOK
    End Function


#End Region

#Region "Funções de CarregaAK#..."


    ''' <summary>
    ''' Verifica se entrada de Prescricoes_Novas existe e já preenche o objeto.
    ''' </summary>
    ''' <param name="CodPaciente">Código do paciente</param>
    ''' <returns>Retorna parametro Preenchido e True se conseguiu carregar</returns>
    ''' <remarks>Se Não existir recordset a tabela permanece inalterada.</remarks>
    Public Overloads Shared Function CarregaAK1(ByRef obj As BOPrescricoesNovas, _
                                           ByVal CodPaciente As Integer?, _
                                           Optional ByVal Trans As Object = Nothing)

        ' Loads into obj the first row whose COD_PACIENTE equals CodPaciente and returns True, or
        ' returns False leaving obj as it was. It follows the same connection, transaction and
        ' error pattern as Carrega, with obj.CurrentDB choosing the database when no Trans is
        ' given.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing

        Dim bOK As Boolean = False

        If Trans Is Nothing Then
            'Obtem a conexão..
            Try
                cn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            'Cria o comando Command..
            Using oCmd As New SqlClient.SqlCommand()

                sb = New Text.StringBuilder()
                sb.Append(SqlSelect())
                sb.Append("WHERE  COD_PACIENTE = @COD_PACIENTE ")
                ' CodPaciente must hold a value. Reading .Value of an empty Integer? throws inside
                ' the Try, so the caller gets the wrapped load error instead of False.
                oCmd.Parameters.AddWithValue("@COD_PACIENTE", CodPaciente.Value)

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = cn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                'Executa a execução do Select
                oDR = oCmd.ExecuteReader()
                'verifica se retornou algum resultado
                If oDR.Read Then
                    bOK = True
                    ' If several rows share the patient code, only the first one the reader
                    ' returns is copied. With no ORDER BY, which row that is depends on the
                    ' server.
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' oDR is cleared after closing, so if an error follows, the catch block gets
                ' Nothing rather than the closed reader.
                oDR = Nothing

            End Using 'Libera o SqlCommand..

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
        End Try

        ' The connection is released before any stored error is thrown, so a failed load does not
        ' hold it.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If oException IsNot Nothing Then Throw oException

        Return bOK
    End Function

#End Region

#Region "Funções de CarregaListaAK1..."


    ''' <summary>
    ''' Carrega uma lista não ordenada com items pertencentes à função.
    ''' </summary>
    ''' <param name="oList">Lista a preencher.</param>
    ''' <param name="nMaxReg">Máximo de registro a serem carregados.</param>
    ''' <remarks>Caso não seja informado o máximo de objetos carrega todos.</remarks>
    Public Overloads Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                            ByVal Filtro As FiltroPrescricaoNova, _
                                            ByVal oExceptionList As Object, _
                                            Optional ByVal nMaxReg As Integer = 0, _
                                            Optional ByVal Trans As Object = Nothing, _
                                            Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        ' Fills oList with one item per matching row, ordered by patient code, and leaves out
        ' every COD_PRESCRICAO_NOVAS already present as a value in oExceptionList. oList and
        ' oExceptionList are late-bound: each must expose Items, and the exception items are read
        ' as SyleNia.ListItem. Unlike Carrega, the database comes from UseDB, which defaults to
        ' Producao.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing

        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            'Obtem a conexão..
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            'Cria o comando Command..
            Using oCmd As New SqlClient.SqlCommand()

                'Cria o texto do SQL
                sb = New Text.StringBuilder()
                sb.Append("SELECT	")
                ' An nMaxReg of 0 or less means no limit. A value of 20, for instance, turns the
                ' head into SELECT TOP 20 COD_PRESCRICAO_NOVAS, COD_PACIENTE.
                If nMaxReg > 0 Then sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
                sb.Append("COD_PRESCRICAO_NOVAS, COD_PACIENTE ")
                ' The alias P is required, because MontaFiltros writes its conditions as P.column.
                sb.Append("FROM	PRESCRICOES_NOVAS AS P ")

                ' bWhere comes back True when MontaFiltros wrote a WHERE, so the exclusion below
                ' knows whether to open with WHERE or with AND.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' A Nothing or empty exception list adds no condition, which avoids an empty NOT
                ' IN ().
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                    sb.Append(" COD_PRESCRICAO_NOVAS NOT IN ( ")
                    Dim s As New Text.StringBuilder
                    Dim nExc As Integer = 0
                    ' Each excluded value gets its own numbered parameter. Three items build NOT
                    ' IN ( @EXC0,@EXC1,@EXC2 ) with three matching parameters.
                    For Each li As SyleNia.ListItem In oExceptionList.Items
                        If s.Length > 0 Then s.Append(",")
                        s.Append("@EXC" & nExc.ToString())
                        oCmd.Parameters.AddWithValue("@EXC" & nExc.ToString(), li.Value)
                        nExc += 1
                    Next
                    sb.Append(s.ToString())
                    sb.Append(" ) ")
                End If
                ' Sorts by the second selected column, COD_PACIENTE, which becomes the item text.
                sb.Append("ORDER BY 2 ")

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = cn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                oDR = oCmd.ExecuteReader
                ' The list is cleared only after the query has run. A failure in ExecuteReader
                ' leaves the old items in place, while a failure during reading leaves a partial
                ' list.
                oList.Items.Clear()

                Do While oDR.Read
                    ' Column 1 is COD_PACIENTE, empty when NULL, and column 0 is COD_PRESCRICAO_NOVAS.
                    oList.Items.Add(New SyleNia.ListItem(oDR(1).ToString(), CStr(oDR(0))))
                Loop

                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            ' Any error, from filter building through reading, becomes the same list-load error
            ' once the reader is closed.
            oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If oException IsNot Nothing Then Throw oException
    End Sub

#End Region

#Region "Funções de CarregaArray..."

    ''' <summary>
    ''' Carrega um array de objetos BOPrescricoesNovas.
    ''' </summary>
    ''' <param name="Filtro">Filtro a ser aplicado.</param>
    ''' <param name="nMaxReg">Número máximo de registros a serem obtidos.</param>
    ''' <returns>BOPrescricoesNovas()</returns>
    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroPrescricaoNova, _
                                                  Optional ByVal nMaxReg As Integer = 0, _
                                                  Optional ByVal Trans As Object = Nothing, _
                                                  Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOPrescricoesNovas()

        ' Returns one BOPrescricoesNovas per row matching Filtro, in the order the server returns
        ' them. No match gives an empty array, not Nothing.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing

        Dim bWhere As Boolean = False

        Dim aList As New ArrayList()
        Dim obj As BOPrescricoesNovas

        If Trans Is Nothing Then
            'Obtem a conexão..
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            'Cria o comando Command..
            Using oCmd As New SqlClient.SqlCommand()

                'Cria o texto do SQL
                sb = New Text.StringBuilder()
                sb.Append(SqlSelect())
                ' Replace runs before MontaFiltros, so it can only touch the single SELECT that
                ' SqlSelect produces. With nMaxReg = 5 the query starts SELECT TOP 5 followed by
                ' COD_PRESCRICAO_NOVAS.
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = cn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                oDR = oCmd.ExecuteReader

                Do While oDR.Read
                    obj = New BOPrescricoesNovas
                    ' Each object records UseDB in CurrentDB, so a later Carrega or CarregaAK1 on
                    ' it reads from the same database it came from.
                    obj.CurrentDB = UseDB
                    CarregaDR(oDR, obj)
                    aList.Add(obj)
                Loop

                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If oException IsNot Nothing Then Throw oException

        ' ToArray with the element type builds a typed array, which the CType then only
        ' reinterprets.
        Return CType(aList.ToArray(GetType(BOPrescricoesNovas)), BOPrescricoesNovas())
    End Function

#End Region

#Region "Funções de CarregaDT..."

    ''' <summary>
    ''' Carrega um DataTable não tipado com o resultado da consulta
    ''' </summary>
    ''' <param name="Filtro">Filtro a ser aplicado.</param>
    ''' <param name="nMaxReg">Número máximo de registros a serem obtidos.</param>
    ''' <returns>DataTable</returns>
    Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroPrescricaoNova, _
                                               Optional ByVal nMaxReg As Integer = 0, _
                                               Optional ByVal Trans As Object = Nothing, _
                                               Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable

        ' Runs the same filtered query as CarregaArray but returns the raw rows in an untyped
        ' DataTable. Its columns are those of SqlSelect, with TSTAMP already as INT.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim dt As New DataTable
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            'Obtem a conexão..
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
            End Try
        Else
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            'Cria o comando Command..
            Using oCmd As New SqlClient.SqlCommand()

                'Cria o texto do SQL
                sb = New Text.StringBuilder()
                sb.Append(SqlSelect())
                If nMaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = cn
                If Trans IsNot Nothing Then oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                'Preenche o DataTable..
                Dim oDA As New SqlClient.SqlDataAdapter(oCmd)
                ' SqlDataAdapter.Fill drives its own reader, so no reader is closed on failure. If
                ' Fill throws, the half-filled table is not returned, because the wrapped error is
                ' thrown instead.
                oDA.Fill(dt)
                oDA.Dispose()
            End Using

        Catch ex As Exception
            oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)

        If oException IsNot Nothing Then Throw oException

        Return dt
    End Function

#End Region

#Region "Rotinas Auxiliares"

    Protected Overloads Shared Sub MontaFiltros(ByVal Filtro As FiltroPrescricaoNova, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then

            If Filtro.CodPrescricaoNova.HasValue Then
                ' In a single-line If, both statements after Then run together. The WHERE path
                ' therefore also sets bWhere, while the Else path only appends AND.
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_PRESCRICAO_NOVAS = @CodPrescricaoNova ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoNova", Filtro.CodPrescricaoNova.Value)
            End If

            If Filtro.CodPrescricaoNovaI.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_PRESCRICAO_NOVAS >= @CodPrescricaoNovaI ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoNovaI", Filtro.CodPrescricaoNovaI.Value)
            End If

            If Filtro.CodPrescricaoNovaF.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_PRESCRICAO_NOVAS <= @CodPrescricaoNovaF ")
                oCmd.Parameters.AddWithValue("@CodPrescricaoNovaF", Filtro.CodPrescricaoNovaF.Value)
            End If

            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_CHAMADO = @CodChamado ")
                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If

            If Filtro.CodChamadoI.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
                oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
            End If

            If Filtro.CodChamadoF.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
                oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
            End If

            If Filtro.CodPaciente.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_PACIENTE = @CodPaciente ")
                oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
            End If

            If Filtro.CodPacienteI.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_PACIENTE >= @CodPacienteI ")
                oCmd.Parameters.AddWithValue("@CodPacienteI", Filtro.CodPacienteI.Value)
            End If

            If Filtro.CodPacienteF.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                sb.Append("	P.COD_PACIENTE <= @CodPacienteF ")
                oCmd.Parameters.AddWithValue("@CodPacienteF", Filtro.CodPacienteF.Value)
            End If

            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then sb.Append(" WHERE ") : bWhere = True Else sb.Append(" AND ")
                ' Keeps rows whose TSTAMP, cast to INT the same way SqlSelect does, is greater
                ' than the given value.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

        End If
    End Sub

    ''' <summary>Retorna o SELECT básico da tabela</summary>
    Protected Overloads Shared Function SqlSelect() As String
        ' Builds the common select list and FROM with alias P, with no WHERE. Every fragment ends
        ' in a space, so callers can append a key test or MontaFiltros conditions directly.
        Dim sb As New Text.StringBuilder
        sb.Append("SELECT	COD_PRESCRICAO_NOVAS ")
        sb.Append("	,COD_CHAMADO ")
        sb.Append("	,COD_PACIENTE ")
        sb.Append("	,LIDO ")
        ' TSTAMP is returned as INT, so CarregaDR can read it into an Integer? and Salva can
        ' compare against the same form.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	PRESCRICOES_NOVAS P ")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Carrega o objeto com o resultado da consulta a ser chamada quando necessário.
    ''' </summary>
    ''' <param name="oDR">Resultado da consulta.</param>
    ''' <param name="obj">Objeto a ser preenchido.</param>
    ''' <remarks>O DataReader deve estar na posição Read().</remarks>
    Protected Overloads Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOPrescricoesNovas)
        'COD_PRESCRICAO_NOVAS
        If oDR("COD_PRESCRICAO_NOVAS") IsNot DBNull.Value Then
            ' Copies the current row into obj's fields by column name, so the query must return
            ' all five SqlSelect columns, in any order. Each DBNull becomes Nothing. The reader is
            ' not advanced here, so callers call Read first and decide how many rows to take.
            obj._CodPrescricaoNovas = CType(oDR("COD_PRESCRICAO_NOVAS"), Integer?)
        Else
            obj._CodPrescricaoNovas = Nothing
        End If

        'COD_CHAMADO
        If oDR("COD_CHAMADO") IsNot DBNull.Value Then
            obj._CodChamado = CType(oDR("COD_CHAMADO"), Integer?)
        Else
            obj._CodChamado = Nothing
        End If

        'COD_PACIENTE
        If oDR("COD_PACIENTE") IsNot DBNull.Value Then
            obj._CodPaciente = CType(oDR("COD_PACIENTE"), Integer?)
        Else
            obj._CodPaciente = Nothing
        End If

        'LIDO
        If oDR("LIDO") IsNot DBNull.Value Then
            ' LIDO is read as Boolean?, matching the Bit type Salva gives the parameter when it
            ' writes Nothing.
            obj._Lido = CType(oDR("LIDO"), Boolean?)
        Else
            obj._Lido = Nothing
        End If

        'TSTAMP
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub


#End Region

#Region "CRUD Padrão..."

    ''' <summary>
    ''' Salva um objeto BOPrescricoesNovas na persistencia.
    ''' </summary>
    ''' <param name="obj">Objeto BOPrescricoesNovas</param>
    Public Overloads Shared Sub Salva(ByRef obj As BOPrescricoesNovas, _
                                   Optional ByVal Trans As Object = Nothing)
        'Variaveis auxiliares
        Dim bInsert As Boolean
        ' Inserts obj when it has no COD_PRESCRICAO_NOVAS and updates it otherwise, then stores
        ' the new key (on insert) and the row's current TSTAMP back into obj. Without Trans it
        ' always connects to Producao, not obj.CurrentDB. It also wraps every step in its own
        ' transaction and commits only if all of them succeed.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        ' boTransControl is True when the caller owns the transaction. In that case this method
        ' never commits, rolls back or releases the connection.
        Dim boTransControl As Boolean

        'Verifica se está sendo passado um objeto de transação.. 
        If Trans Is Nothing Then
            boTransControl = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
            End Try
        Else
            boTransControl = True
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            'Se não estamos usando transação inicia uma Transaction
            If Not boTransControl Then Trans = cn.BeginTransaction()

            ' The command is enlisted in whichever transaction Trans now holds, either the
            ' caller's or the one just begun.
            Using oCmd As New SqlClient.SqlCommand()
                'Carrega o comando com a conexão e a transação...
                oCmd.Connection = cn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                'Blocos de instrução SQL e parametros..
                sb = New Text.StringBuilder
                With oCmd

                    'Cria instruções Sql
                    If Not obj._CodPrescricaoNovas.HasValue Then
                        'Se o código é Nothing = INSERT
                        bInsert = True
                        ' The key column is left out because the database generates it; it is read
                        ' back after the insert.
                        sb.Append("INSERT INTO PRESCRICOES_NOVAS( ")
                        sb.Append("	COD_CHAMADO ")
                        sb.Append("	,COD_PACIENTE ")
                        sb.Append("	,LIDO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_CHAMADO ")
                        sb.Append("	,@COD_PACIENTE ")
                        sb.Append("	,@LIDO ")
                        sb.Append(") ")
                    Else
                        'Se o código não é Nothing = UPDATE
                        sb.Append("UPDATE PRESCRICOES_NOVAS SET ")
                        sb.Append("	COD_CHAMADO = @COD_CHAMADO ")
                        sb.Append("	,COD_PACIENTE = @COD_PACIENTE ")
                        sb.Append("	,LIDO = @LIDO ")
                        sb.Append("WHERE	COD_PRESCRICAO_NOVAS = @COD_PRESCRICAO_NOVAS ")
                        'Parametros chave da tabela
                        .Parameters.AddWithValue("@COD_PRESCRICAO_NOVAS", obj._CodPrescricaoNovas.Value)
                        ' Optimistic concurrency: the UPDATE matches only while the row's TSTAMP
                        ' still equals the value read at load time. SqlSelect hands TSTAMP out as
                        ' INT, so the column is cast to INT here for the comparison. If another
                        ' writer changed the row in between, no row matches.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    'Campos da tabela

                    'COD_CHAMADO
                    If obj._CodChamado.HasValue Then
                        ' A missing value is sent as DBNull with an explicit Int type, so the
                        ' column is set to NULL through a typed parameter.
                        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    Else
                        .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                        .Parameters("@COD_CHAMADO").Value = DBNull.Value
                    End If

                    'COD_PACIENTE
                    If obj._CodPaciente.HasValue Then
                        .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
                    Else
                        .Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
                        .Parameters("@COD_PACIENTE").Value = DBNull.Value
                    End If

                    'LIDO
                    If obj._Lido.HasValue Then
                        .Parameters.AddWithValue("@LIDO", obj._Lido.Value)
                    Else
                        .Parameters.Add("@LIDO", SqlDbType.Bit)
                        .Parameters("@LIDO").Value = DBNull.Value
                    End If

                    'Executa o comando
                    .CommandText = sb.ToString()
                    'Verifica o update/insert..
                    If .ExecuteNonQuery() = 0 Then
                        ' Zero affected rows is treated as a conflict. For an UPDATE it means no
                        ' row still had this key and stamp, because another writer changed it or
                        ' it was deleted.
                        oException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabPRESCRICOES_NOVASSingular")))
                        ' Only a transaction begun here is rolled back. With a caller's
                        ' transaction, undoing the work is left to the caller, who receives the
                        ' error.
                        If Not boTransControl Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the reads and the commit and goes straight to Finally;
                        ' the stored error is thrown after the Try block.
                        Exit Try
                    End If

                End With

                If bInsert Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' SELECT @@IDENTITY on the same connection returns the last identity value
                    ' created in this session, which becomes the object's key.
                    obj._CodPrescricaoNovas = CInt(oCmd.ExecuteScalar())
                End If

                ' Reads the row's current TSTAMP back into obj, so the next Salva on the same
                ' object compares against the value just written.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PRESCRICOES_NOVAS WHERE COD_PRESCRICAO_NOVAS = @COD_PRESCRICAO_NOVAS"
                oCmd.Parameters.AddWithValue("@COD_PRESCRICAO_NOVAS", obj._CodPrescricaoNovas.Value)
                ' The row was just written in this transaction, so the query finds it and CInt
                ' gets a value.
                obj._Tstamp = CInt(oCmd.ExecuteScalar())

            End Using

            'Se não estamos usando transação commita o SQL
            If Not boTransControl Then
                ' Committing only after the key and stamp are read means a failure in those reads
                ' also undoes the write.
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            'Verifica se o erro é de chave duplicado..
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                ' The duplicate-key message names COD_PACIENTE as the column that may not repeat.
                oException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabPRESCRICOES_NOVASSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("COD_PACIENTE"))), ex)
            Else
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
            End If
            If Not boTransControl AndAlso Trans IsNot Nothing Then
                ' Rollback is attempted only while the transaction still has a connection; a
                ' transaction that is already completed has none.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing inside the Catch still runs Finally, which clears a failed insert's key and
            ' releases the connection.
            Throw oException

        Catch ex As Exception
            oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
            If Not boTransControl AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oException

        Finally
            ' After a failed insert the key is cleared, so obj again counts as new and a later
            ' Salva issues an INSERT rather than an UPDATE.
            If bInsert AndAlso oException IsNot Nothing Then obj._CodPrescricaoNovas = Nothing
            If Not boTransControl Then
                DBControl.ReleaseDBConnection(cn)
            End If
        End Try

        ' Reached after Exit Try, carrying the stored concurrency error.
        If oException IsNot Nothing Then Throw oException

    End Sub

    ''' <summary>
    ''' Remove registro da tabela PRESCRICOES_NOVAS na persistencia através do parametro de chave.
    ''' </summary>
    ''' <param name="obj">Objeto BOPrescricoesNovas</param>
    Public Overloads Shared Sub Remove(ByRef obj As BOPrescricoesNovas, _
                                    Optional ByVal Trans As Object = Nothing)
        'Variaveis auxiliares
        Dim cn As SqlClient.SqlConnection = Nothing
        ' Deletes the row whose key is obj's COD_PRESCRICAO_NOVAS, using its own Producao
        ' connection and transaction when no Trans is given. obj is left unchanged. A key with no
        ' matching row deletes nothing and is not treated as an error.
        Dim sb As Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim boTransControl As Boolean

        'Verifica se está sendo passado um objeto de transação.. 
        If Trans Is Nothing Then
            boTransControl = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
            End Try
        Else
            boTransControl = True
            cn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
            'Se não estamos usando transação inicia uma Transaction
            If Not boTransControl Then Trans = cn.BeginTransaction()

            Using oCmd As New SqlClient.SqlCommand()

                oCmd.Connection = cn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)

                With oCmd
                    'Blocos de instrução SQL e parametros.
                    sb = New Text.StringBuilder
                    'Cria instruções Sql
                    sb.Append("DELETE FROM PRESCRICOES_NOVAS ")
                    ' obj must have a key. An empty _CodPrescricaoNovas throws when its Value is
                    ' read, and that surfaces as the generic removal error.
                    sb.Append("WHERE	COD_PRESCRICAO_NOVAS = @COD_PRESCRICAO_NOVAS ")
                    'Define Parametros
                    .Parameters.AddWithValue("@COD_PRESCRICAO_NOVAS", obj._CodPrescricaoNovas.Value)

                    'Executa o comando
                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()

                End With
            End Using

            'Se não estamos usando transação commita o SQL
            If Not boTransControl Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' A delete blocked by rows that depend on this one gets a dependency message instead
            ' of the generic one.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
            Else
                oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
            End If
            If Not boTransControl AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            oException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabPRESCRICOES_NOVASSingular")), ex)
            If Not boTransControl AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Unlike Salva, the catch blocks here only store the error, so the connection is released
        ' at this point before the error is thrown.
        If Not boTransControl Then DBControl.ReleaseDBConnection(cn)

        If oException IsNot Nothing Then Throw oException
    End Sub

#End Region


End Class
