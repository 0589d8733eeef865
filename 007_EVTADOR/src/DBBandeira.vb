' Reads, lists, saves and deletes rows of the BANDEIRAS table, moving data between SQL Server and
' BOBandeira objects. Every public method follows one pattern: it uses the connection of a
' transaction the caller passes, or gets one from DBControl. It then runs a parameterized command
' and keeps any failure in a local ApplicationException. Finally it releases only a connection it
' obtained itself and throws. SqlSelect supplies the shared column list and CarregaDR maps each
' reader row onto BOBandeira's underscore fields, while MontaFiltros turns a FiltroBandeira into
' WHERE/AND clauses for the list and array loads. Salva and Remove open and finish their own
' transaction when none is given; with an external transaction the caller commits or rolls back.
#Region "Imports"
Imports System.Text
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex
#End Region

''' <summary>
''' Every method is Shared and receives the BOBandeira it works on, reading and writing that
''' object's underscore fields directly.
''' </summary>
Public Class DBBandeira
    'This class is a friend with the class BO, that is, it has access to the private members of BO

    Friend BOBandeira As Object

#Region "Carrega"
    ''' <summary>
    ''' Carrega dados de BOBandeira a partir da chave primária.
    ''' </summary>
    ''' <param name="obj">Objeto de BOBandeira a ser carregado.
    ''' Usar como entrada as chaves primárias.
    ''' </param>
    ''' <param name="CodBand"></param>
    ''' <param name="Trans">Objeto transação (Opcional)</param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function Carrega(ByRef obj As BOBandeira, ByVal CodBand As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim dbCon As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        ' A failure after the connection is obtained is stored here instead of thrown, so the
        ' connection can be released first and the exception raised at the end.
        Dim ApplicationException As ApplicationException = Nothing
        Dim _DR As SqlDataReader = Nothing
        Dim _Achou As Boolean = False


        ' If transaction was not supplied, opens a new connection
        If Trans Is Nothing Then
            ' A connection failure is thrown at once because nothing has been acquired yet that
            ' would need releasing.
            Try
                dbCon = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBANDEIRASSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so Connection is resolved at run time; whatever is passed
            ' must expose a SqlConnection and must itself cast to SqlTransaction when the command
            ' is bound to it.
            dbCon = CType(Trans.Connection, SqlConnection) ' If a transaction is supllied, just use it 
        End If

        Try
            ' Build command select by PK
            sbSQL = New StringBuilder
            ' SqlSelect ends at FROM BANDEIRAS with no alias, so this WHERE uses the bare column
            ' name.
            sbSQL.Append(SqlSelect)
            sbSQL.Append("WHERE  COD_BAND = @COD_BAND ")

            Using dbCmd As New SqlCommand(sbSQL.ToString, dbCon)
                dbCmd.Parameters.AddWithValue("@COD_BAND", CodBand)
                ' A command on a connection with a pending local transaction must be enlisted in
                ' it, so the transaction is attached whenever one was passed.
                If Trans IsNot Nothing Then dbCmd.Transaction = CType(Trans, SqlTransaction)
                _DR = dbCmd.ExecuteReader
                ' Only the first matching row is read; when none matches, obj is left untouched
                ' and False is returned.
                If _DR.Read Then
                    _Achou = True
                    CarregaDR(_DR, obj)
                End If
                _DR.Close()
            End Using
        Catch ex As Exception
            ' The reader is still Nothing if the failure came before ExecuteReader; it is passed
            ' to DBControl.FechaDataReader in either case.
            DBControl.FechaDataReader(_DR)
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabBANDEIRASSingular")), ex)
        End Try

        ' The connection is released only when this method obtained it; a caller-supplied
        ' transaction keeps its connection open.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(dbCon)
        End If

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        Else
            Return _Achou
        End If

    End Function

    ''' <summary>
    ''' Carrega dados de BOBandeira a partir do AK1.
    ''' </summary>
    ''' <param name="obj">Objeto de BOBandeira a ser carregado.
    ''' Usar como entrada os dados do AK1.
    ''' </param>
    ''' <param name="Posicao"></param>
    ''' <param name="Trans">Objeto transação (Opcional)</param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function CarregaAK1(ByRef obj As BOBandeira, ByVal Posicao As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing)

        Dim dbCon As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim ApplicationException As ApplicationException = Nothing
        Dim _DR As SqlDataReader = Nothing
        Dim _Achou As Boolean = False

        ' If transaction was not supplied, opens a new connection
        If Trans Is Nothing Then
            Try
                ' Without a transaction, this reads from obj.CurrentDB.
                dbCon = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBANDEIRASSingular")), ex)
            End Try
        Else
            dbCon = CType(Trans.Connection, SqlConnection) ' If a transaction is supllied, just use it 

        End If

        Try
            Using dbCmd As New SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append(SqlSelect)
                sbSQL.Append("WHERE  POSICAO = @POSICAO ")

                ' Posicao.Value throws when Posicao has no value; because this is inside the Try,
                ' that surfaces as the load-error ApplicationException.
                dbCmd.Parameters.AddWithValue("@POSICAO", Posicao.Value)

                dbCmd.CommandText = sbSQL.ToString
                dbCmd.Connection = dbCon
                If Trans IsNot Nothing Then dbCmd.Transaction = CType(Trans, SqlTransaction)
                _DR = dbCmd.ExecuteReader
                ' Same first-row rule as Carrega: True means obj was filled from the first row
                ' with that position.
                If _DR.Read Then
                    _Achou = True
                    CarregaDR(_DR, obj)
                End If
                _DR.Close()
                _DR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(_DR)
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabBANDEIRASSingular")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(dbCon)
        End If

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        Else
            ' The function has no declared return type, so this Boolean reaches callers as Object.
            Return _Achou
        End If

    End Function

    ''' <summary>
    ''' Carrega dados de BOBandeira a partir do AK2.
    ''' </summary>
    ''' <param name="obj">Objeto de BOBandeira a ser carregado.
    ''' Usar como entrada os dados do AK2.
    ''' </param>
    ''' <param name="Nome"></param>
    ''' <param name="Trans">Objeto transação (Opcional)</param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function CarregaAK2(ByRef obj As BOBandeira, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)

        Dim dbCon As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim ApplicationException As ApplicationException = Nothing
        Dim _DR As SqlDataReader = Nothing
        Dim _Achou As Boolean = False

        ' If transaction was not supplied, opens a new connection
        If Trans Is Nothing Then
            Try
                dbCon = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBANDEIRASSingular")), ex)
            End Try
        Else
            dbCon = CType(Trans.Connection, SqlConnection) ' If a transaction is supllied, just use it 

        End If

        Try
            Using dbCmd As New SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append(SqlSelect)
                sbSQL.Append("WHERE  NOME = @NOME ")

                ' The name is matched with =, not the LIKE used by MontaFiltros, so % and _ in
                ' Nome are not treated as wildcards here.
                dbCmd.Parameters.AddWithValue("@NOME", Nome)

                dbCmd.CommandText = sbSQL.ToString
                dbCmd.Connection = dbCon
                If Trans IsNot Nothing Then dbCmd.Transaction = CType(Trans, SqlTransaction)
                _DR = dbCmd.ExecuteReader
                If _DR.Read Then
                    _Achou = True
                    CarregaDR(_DR, obj)
                End If
                _DR.Close()
                _DR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(_DR)
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"), ML.Valor("TabBANDEIRASSingular")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(dbCon)
        End If

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        Else
            ' As in CarregaAK1, no return type is declared, so the found flag is returned as
            ' Object.
            Return _Achou
        End If

    End Function

    ''' <summary>
    ''' Carrega uma lista de objetos de Bandeira Excecao a partir do AK1
    ''' </summary>
    ''' <param name="oList">Objeto da tela List a ser carregada</param>
    ''' <param name="Filtro">Objeto com valores a serem filtrados</param>
    ''' <param name="oExceptionList">Objeto com valores a serem nao carregados. Este objeto deve
    ''' ser carregado com os codigos a nao serem carregados</param>
    ''' <param name="nMaxReg">(Opcional) Numero maximo de registros a serem carregados</param>
    ''' <param name="Trans">Transacao</param>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                                ByVal Filtro As FiltroBandeira, _
                                                ByVal oExceptionList As Object, _
                                                Optional ByVal nMaxReg As Integer = 0, _
                                                Optional ByVal Trans As Object = Nothing)

        Dim dbCon As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim ApplicationException As ApplicationException = Nothing
        Dim _DR As SqlDataReader = Nothing
        Dim _bWhere As Boolean = False

        ' If transaction was not supplied, opens a new connection
        If Trans Is Nothing Then
            Try
                ' List and array loads read eDatabases.Producao when no transaction is given,
                ' unlike the single-row loads, which follow obj.CurrentDB.
                dbCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBANDEIRASSingular")), ex)
            End Try
        Else
            dbCon = CType(Trans.Connection, SqlConnection) ' If a transaction is supllied, just use it 
        End If

        Try
            Using dbCmd As New SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append("SELECT	")

                ' An nMaxReg of 0 or less adds no TOP clause, so every matching row is loaded; 20
                ' gives SELECT TOP 20.
                If nMaxReg > 0 Then
                    sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If

                ' Column 1 becomes the display text, with position and name joined by a hyphen:
                ' position 7 and name X give 7-X. Column 0, the code, becomes the item value.
                sbSQL.Append("COD_BAND, CAST(POSICAO AS VARCHAR(2))+'-'+NOME ")
                ' The alias P is required because MontaFiltros qualifies every column with P.
                sbSQL.Append("FROM	BANDEIRAS AS P ")

                ' MontaFiltros sets _bWhere when it writes a WHERE, so the exclusion clause below
                ' knows whether to open with WHERE or AND.
                MontaFiltros(Filtro, sbSQL, dbCmd, _bWhere)

                ' oExceptionList is late-bound and needs an Items collection of ListItem; Nothing
                ' or an empty collection adds no exclusion.
                If oExceptionList IsNot Nothing Then
                    If oExceptionList.Items.Count > 0 Then
                        If Not _bWhere Then
                            sbSQL.Append(" WHERE ")
                            _bWhere = True
                        Else
                            sbSQL.Append(" AND ")
                        End If
                        sbSQL.Append(" COD_BAND NOT IN ( ")

                        Dim sTemp As New StringBuilder
                        Dim nExc As Integer = 0
                        ' Each excluded item gets its own numbered parameter. Two items produce
                        ' COD_BAND NOT IN ( @Exc0,@Exc1 ), with their Value properties bound to
                        ' those names.
                        For Each li As ListItem In oExceptionList.Items
                            If sTemp.Length > 0 Then sTemp.Append(",")
                            sTemp.Append("@Exc" & nExc.ToString)
                            dbCmd.Parameters.AddWithValue("@Exc" & nExc.ToString, li.Value)
                            nExc += 1
                        Next
                        sbSQL.Append(sTemp.ToString)
                        sbSQL.Append(" ) ")
                    End If
                End If

                ' Sorted by position, matching the position-first display text.
                sbSQL.Append("ORDER BY POSICAO ")

                dbCmd.CommandText = sbSQL.ToString
                dbCmd.Connection = dbCon
                If Trans IsNot Nothing Then dbCmd.Transaction = CType(Trans, SqlTransaction)
                _DR = dbCmd.ExecuteReader
                ' The target list is cleared only after the query has executed, so a query that
                ' fails to execute leaves the previous items in place.
                oList.Items.Clear()
                Do While _DR.Read
                    ' Convert.ToString turns a NULL display column into an empty string; the code
                    ' in column 0 is stored as the reader returns it.
                    oList.Items.Add(New ListItem(Convert.ToString(_DR.Item(1)), _DR.Item(0)))
                Loop
                _DR.Close()
                _DR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(_DR)
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabBANDEIRASPlural")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(dbCon)
        End If

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        Else
            Return
        End If

    End Sub

    ''' <summary>
    ''' Carrega uma lista de objetos de Bandeira Excecao a partir do AK2
    ''' </summary>
    ''' <param name="oList">Objeto da tela List a ser carregada</param>
    ''' <param name="Filtro">Objeto com valores a serem filtrados</param>
    ''' <param name="oExceptionList">Objeto com valores a serem nao carregados. Este objeto deve
    ''' ser carregado com os codigos a nao serem carregados</param>
    ''' <param name="nMaxReg">(Opcional) Numero maximo de registros a serem carregados</param>
    ''' <param name="Trans">Transacao</param>
    Public Shared Sub CarregaListaAK2Excecao(ByVal oList As Object, _
                                                ByVal Filtro As FiltroBandeira, _
                                                ByVal oExceptionList As Object, _
                                                Optional ByVal nMaxReg As Integer = 0, _
                                                Optional ByVal Trans As Object = Nothing)

        Dim dbCon As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim ApplicationException As ApplicationException = Nothing
        Dim _DR As SqlDataReader = Nothing
        Dim _bWhere As Boolean = False

        ' If transaction was not supplied, opens a new connection
        If Trans Is Nothing Then
            Try
                dbCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBANDEIRASSingular")), ex)
            End Try
        Else
            dbCon = CType(Trans.Connection, SqlConnection) ' If a transaction is supllied, just use it 
        End If

        Try
            Using dbCmd As New SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append("SELECT	")

                If nMaxReg > 0 Then
                    sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If

                ' The display text is the name alone; this list differs from the AK1 variant only
                ' in this column and in its ordering.
                sbSQL.Append("COD_BAND, NOME ")
                sbSQL.Append("FROM	BANDEIRAS AS P ")

                MontaFiltros(Filtro, sbSQL, dbCmd, _bWhere)

                ' The exclusion clause is built exactly as in CarregaListaAK1Excecao, continuing
                ' from MontaFiltros' WHERE state.
                If oExceptionList IsNot Nothing Then
                    If oExceptionList.Items.Count > 0 Then
                        If Not _bWhere Then
                            sbSQL.Append(" WHERE ")
                            _bWhere = True
                        Else
                            sbSQL.Append(" AND ")
                        End If
                        sbSQL.Append(" COD_BAND NOT IN ( ")

                        Dim sTemp As New StringBuilder
                        Dim nExc As Integer = 0
                        For Each li As ListItem In oExceptionList.Items
                            If sTemp.Length > 0 Then sTemp.Append(",")
                            sTemp.Append("@Exc" & nExc.ToString)
                            dbCmd.Parameters.AddWithValue("@Exc" & nExc.ToString, li.Value)
                            nExc += 1
                        Next
                        sbSQL.Append(sTemp.ToString)
                        sbSQL.Append(" ) ")
                    End If
                End If

                ' ORDER BY 2 sorts on the second selected column, NOME.
                sbSQL.Append("ORDER BY 2 ")

                dbCmd.CommandText = sbSQL.ToString
                dbCmd.Connection = dbCon
                If Trans IsNot Nothing Then dbCmd.Transaction = CType(Trans, SqlTransaction)
                _DR = dbCmd.ExecuteReader
                oList.Items.Clear()
                Do While _DR.Read
                    oList.Items.Add(New ListItem(Convert.ToString(_DR.Item(1)), _DR.Item(0)))
                Loop
                _DR.Close()
                _DR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(_DR)
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF"), ML.Valor("TabBANDEIRASPlural")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(dbCon)
        End If

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        Else
            Return
        End If

    End Sub

    ''' <summary>
    ''' Carrega um array de objetos de Bandeira
    ''' </summary>
    ''' <param name="Filtro">Objeto com valores a serem filtrados</param>
    ''' <param name="nMaxReg">(Opcional) Numero maximo de registros a serem carregados</param>
    ''' <param name="Trans">Transacao</param>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroBandeira, _
                                        Optional ByVal nMaxReg As Integer = 0, _
                                        Optional ByVal Trans As Object = Nothing) As BOBandeira()

        Dim dbCon As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim ApplicationException As ApplicationException = Nothing
        Dim _DR As SqlDataReader = Nothing
        Dim _bWhere As Boolean = False

        Dim _array As New ArrayList
        Dim obj As BOBandeira

        ' If transaction was not supplied, opens a new connection
        If Trans Is Nothing Then
            Try
                dbCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                ' This method uses fixed Portuguese messages rather than ML.Valor lookups.
                Throw New ApplicationException("Bandeira: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            dbCon = CType(Trans.Connection, SqlClient.SqlConnection) ' If a transaction is supllied, just use it 
        End If

        Try
            Using dbCmd As New SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append(SqlSelect)
                ' Appended right after SqlSelect's FROM BANDEIRAS to give the table the alias P
                ' that MontaFiltros expects.
                sbSQL.Append("AS P ")

                If nMaxReg > 0 Then
                    ' TOP is spliced in by text replacement because SqlSelect already opens the
                    ' statement. Its text contains SELECT only as the opening keyword, so 5 gives
                    ' SELECT TOP 5 followed by the column list.
                    sbSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' No ORDER BY is added, so the array follows whatever order the server returns.
                MontaFiltros(Filtro, sbSQL, dbCmd, _bWhere)

                dbCmd.CommandText = sbSQL.ToString
                dbCmd.Connection = dbCon
                If Not Trans Is Nothing Then dbCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                _DR = dbCmd.ExecuteReader
                Do While _DR.Read
                    ' A new BOBandeira per row, so each array element is a separate object.
                    obj = New BOBandeira
                    CarregaDR(_DR, obj)
                    _array.Add(obj)
                Loop
                _DR.Close()
                _DR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(_DR)
            ApplicationException = New ApplicationException("Erro durante a carga do array de bandeiras. ", ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(dbCon)
        End If

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        Else
            ' ToArray with the element type yields a typed BOBandeira array; when nothing matches,
            ' the result is an empty array rather than Nothing.
            Return CType(_array.ToArray(GetType(BOBandeira)), BOBandeira())
        End If

    End Function

#End Region

#Region "Métodos Auxiliares"

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroBandeira, _
                                             ByRef sb As StringBuilder, _
                                             ByRef oCmd As SqlCommand, _
                                             ByRef bWhere As Boolean)

        If Filtro IsNot Nothing Then

            If Filtro.CodBand.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAND = @CodBand ")
                oCmd.Parameters.AddWithValue("@CodBand", Filtro.CodBand.Value)
            End If

            If Filtro.CodBandI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAND >= @CodBandI ")
                oCmd.Parameters.AddWithValue("@CodBandI", Filtro.CodBandI.Value)
            End If

            If Filtro.CodBandF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_BAND <= @CodBandF ")
                oCmd.Parameters.AddWithValue("@CodBandF", Filtro.CodBandF.Value)
            End If

            If Filtro.CodCa.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CA = @CodCa ")
                oCmd.Parameters.AddWithValue("@CodCa", Filtro.CodCa.Value)
            End If

            ' Text fields count as unset when empty; in VB, comparing Nothing with String.Empty is
            ' True, so Nothing is skipped too.
            If Filtro.Descricao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' LIKE uses the value exactly as given; no % is added, so text without wildcards
                ' acts as an equality test.
                sb.Append("	P.DESCRICAO LIKE @Descricao ")
                oCmd.Parameters.AddWithValue("@Descricao", Filtro.Descricao)
            End If

            If Filtro.FlagOff <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.FLAG_OFF LIKE @FlagOff ")
                oCmd.Parameters.AddWithValue("@FlagOff", Filtro.FlagOff)
            End If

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

            ' Posicao, PosicaoI and PosicaoF follow the same exact, lower-bound and upper-bound
            ' pattern as the code fields.
            If Filtro.Posicao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.POSICAO = @Posicao ")
                oCmd.Parameters.AddWithValue("@Posicao", Filtro.Posicao.Value)
            End If

            If Filtro.PosicaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.POSICAO >= @PosicaoI ")
                oCmd.Parameters.AddWithValue("@PosicaoI", Filtro.PosicaoI.Value)
            End If

            If Filtro.PosicaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.POSICAO <= @PosicaoF ")
                oCmd.Parameters.AddWithValue("@PosicaoF", Filtro.PosicaoF.Value)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the shared SELECT of the eight columns and stops at FROM BANDEIRAS, with no alias or
    ''' WHERE, so each caller appends its own. CarregaDR reads every one of these columns by name,
    ''' so removing one here makes each load that uses CarregaDR fail.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sbSQL As New StringBuilder
        sbSQL.Append("SELECT	COD_BAND ")
        sbSQL.Append("	,COD_CA ")
        sbSQL.Append("	,DESCRICAO ")
        sbSQL.Append("	,FLAG_OFF ")
        sbSQL.Append("	,FLAG_ON ")
        sbSQL.Append("	,NOME ")
        sbSQL.Append("	,SQLBANDEIRA ")
        sbSQL.Append("	,POSICAO ")
        sbSQL.Append("FROM	BANDEIRAS ")

        Return sbSQL.ToString
    End Function

    ''' <summary>
    ''' Copies the reader's current row onto obj. NULL numbers and byte arrays become Nothing and
    ''' NULL text becomes String.Empty. Salva writes empty text back as NULL, so text survives a
    ''' save-and-load cycle unchanged. The reader must already be positioned on a row.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOBandeira)

        If oDR("COD_BAND") IsNot DBNull.Value Then
            ' The boxed value is unboxed as Integer?, which requires the column to come back as a
            ' 32-bit integer.
            obj._CodBand = CType(oDR("COD_BAND"), Integer?)
        Else
            obj._CodBand = Nothing
        End If

        If oDR("COD_CA") IsNot DBNull.Value Then
            obj._CodCa = CType(oDR("COD_CA"), Integer?)
        Else
            obj._CodCa = Nothing
        End If

        If oDR("DESCRICAO") IsNot DBNull.Value Then
            obj._Descricao = CType(oDR("DESCRICAO"), String)
        Else
            obj._Descricao = String.Empty
        End If

        If oDR("FLAG_OFF") IsNot DBNull.Value Then
            ' Binary columns are kept as the raw Byte() returned by the reader.
            obj._FlagOff = CType(oDR("FLAG_OFF"), Byte())
        Else
            obj._FlagOff = Nothing
        End If

        If oDR("FLAG_ON") IsNot DBNull.Value Then
            obj._FlagOn = CType(oDR("FLAG_ON"), Byte())
        Else
            obj._FlagOn = Nothing
        End If

        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If

        If oDR("SQLBANDEIRA") IsNot DBNull.Value Then
            obj._SQLBandeira = CType(oDR("SQLBANDEIRA"), String)
        Else
            obj._SQLBandeira = String.Empty
        End If

        If oDR("POSICAO") IsNot DBNull.Value Then
            obj._Posicao = CType(oDR("POSICAO"), Integer?)
        Else
            obj._Posicao = Nothing
        End If

    End Sub
#End Region

#Region "Salva"
    ''' <summary>
    ''' Salva um objeto de BOBandeira no banco de dados
    ''' </summary>
    ''' <param name="obj">Objeto de BOBandeira</param>
    ''' <param name="Trans">Objeto transação (Opcional)</param>
    ''' <remarks></remarks>
    Public Shared Sub Salva(ByRef obj As BOBandeira, Optional ByVal Trans As Object = Nothing)

        Dim dbCon As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim ApplicationException As ApplicationException = Nothing
        ' True when the caller supplied the transaction; it decides who commits, rolls back and
        ' releases the connection.
        Dim TransExterna As Boolean
        Dim bIsInsert As Boolean

        ' If transaction was not supplied, opens a new connection
        If Trans Is Nothing Then
            TransExterna = False
            Try
                dbCon = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBANDEIRASSingular")), ex)
            End Try
        Else
            TransExterna = True
            dbCon = CType(Trans.Connection, SqlConnection)
        End If

        Try
            ' Without an external transaction, the write and the identity read run in a
            ' transaction this method owns.
            If Not TransExterna Then Trans = dbCon.BeginTransaction
            Using _Cmd As New SqlCommand
                _Cmd.Connection = dbCon
                _Cmd.Transaction = CType(Trans, SqlTransaction)
                sbSQL = New StringBuilder
                With _Cmd
                    ' A missing _CodBand selects INSERT and lets the database generate the code; a
                    ' present one selects an UPDATE of that row.
                    If Not obj._CodBand.HasValue Then
                        bIsInsert = True
                        sbSQL.Append("INSERT INTO BANDEIRAS( ")
                        sbSQL.Append("	COD_CA ")
                        sbSQL.Append("	,DESCRICAO ")
                        sbSQL.Append("	,FLAG_OFF ")
                        sbSQL.Append("	,FLAG_ON ")
                        sbSQL.Append("	,NOME ")
                        sbSQL.Append("	,SQLBANDEIRA ")
                        sbSQL.Append("	,POSICAO ")
                        sbSQL.Append(") VALUES ( ")
                        sbSQL.Append("	@COD_CA ")
                        sbSQL.Append("	,@DESCRICAO ")
                        sbSQL.Append("	,@FLAG_OFF ")
                        sbSQL.Append("	,@FLAG_ON ")
                        sbSQL.Append("	,@NOME ")
                        sbSQL.Append("	,@SQLBANDEIRA ")
                        sbSQL.Append("	,@POSICAO ")
                        sbSQL.Append(") ")
                    Else
                        sbSQL.Append("UPDATE BANDEIRAS SET ")
                        sbSQL.Append("	COD_CA = @COD_CA ")
                        sbSQL.Append("	,DESCRICAO = @DESCRICAO ")
                        sbSQL.Append("	,FLAG_OFF = @FLAG_OFF ")
                        sbSQL.Append("	,FLAG_ON = @FLAG_ON ")
                        sbSQL.Append("	,NOME = @NOME ")
                        sbSQL.Append("	,SQLBANDEIRA = @SQLBANDEIRA ")
                        sbSQL.Append("	,POSICAO = @POSICAO ")
                        sbSQL.Append("WHERE	COD_BAND = @COD_BAND ")
                        .Parameters.AddWithValue("@COD_BAND", obj._CodBand.Value)
                    End If

                    If obj._CodCa.HasValue Then
                        .Parameters.AddWithValue("@COD_CA", obj._CodCa.Value)
                    Else
                        .Parameters.Add("@COD_CA", SqlDbType.Int)
                        .Parameters("@COD_CA").Value = DBNull.Value
                    End If

                    ' Empty text is stored as NULL, matching CarregaDR, which reads NULL back as
                    ' String.Empty.
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        ' NULL parameters get an explicit type because there is no value to infer
                        ' one from.
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If

                    If obj._FlagOff IsNot Nothing Then
                        ' Both flag byte arrays are bound as Image; the two branches differ only
                        ' in the value assigned.
                        .Parameters.Add("@FLAG_OFF", SqlDbType.Image)
                        .Parameters("@FLAG_OFF").Value = obj._FlagOff
                    Else
                        .Parameters.Add("@FLAG_OFF", SqlDbType.Image)
                        .Parameters("@FLAG_OFF").Value = DBNull.Value
                    End If

                    If obj._FlagOn IsNot Nothing Then
                        .Parameters.Add("@FLAG_ON", SqlDbType.Image)
                        .Parameters("@FLAG_ON").Value = obj._FlagOn
                    Else
                        .Parameters.Add("@FLAG_ON", SqlDbType.Image)
                        .Parameters("@FLAG_ON").Value = DBNull.Value
                    End If

                    If obj._Nome <> String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = DBNull.Value
                    End If

                    If obj._SQLBandeira <> String.Empty Then
                        .Parameters.AddWithValue("@SQLBANDEIRA", obj._SQLBandeira)
                    Else
                        .Parameters.Add("@SQLBANDEIRA", SqlDbType.VarChar)
                        .Parameters("@SQLBANDEIRA").Value = DBNull.Value
                    End If

                    If obj._Posicao.HasValue Then
                        .Parameters.AddWithValue("@POSICAO", obj._Posicao.Value)
                    Else
                        .Parameters.Add("@POSICAO", SqlDbType.Int)
                        .Parameters("@POSICAO").Value = DBNull.Value
                    End If

                    .CommandText = sbSQL.ToString
                    ' Zero affected rows, such as an UPDATE whose COD_BAND no longer exists, is
                    ' reported as data changed by someone else. An owned transaction is rolled
                    ' back here; an external one is left to the caller.
                    If .ExecuteNonQuery = 0 Then
                        ApplicationException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"), ML.Valor("TabBANDEIRASSingular")))
                        If Not TransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' The jump leaves the Try, so Finally still runs: it clears the code after
                        ' a failed insert and releases an owned connection before the exception is
                        ' thrown at EndFinally.
                        GoTo EndFinally
                    End If
                End With

                If bIsInsert Then
                    _Cmd.Parameters.Clear()
                    ' Runs on the same connection and transaction as the INSERT; the key it
                    ' returns is written back into obj.
                    _Cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodBand = CInt(_Cmd.ExecuteScalar)
                End If
            End Using

            If Not TransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' Duplicate-key errors get specific messages. A violation naming BANDEIRAS_POSICAO
            ' reports a repeated position; any other says position or name cannot repeat.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                If ex.Message.Contains("BANDEIRAS_POSICAO") Then
                    ApplicationException = New ApplicationException(String.Format("A operação foi cancelada porque não podemos ter duas bandeiras com a mesma {0}", ML.Valor("frmBandeirasColPOSICAO")), ex)
                Else
                    ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF"), ML.Valor("TabBANDEIRASSingular"), String.Format("{0} {1} {2} {3}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmBandeirasColPOSICAO"), ML.Valor("WOu"), ML.Valor("frmBandeirasColNOME"))), ex)
                End If
            Else
                ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabBANDEIRASSingular")), ex)
            End If

            ' Only an owned transaction is rolled back. A Nothing Connection means the transaction
            ' has already ended, so Rollback is skipped and the transaction is only disposed.
            If Not TransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Thrown from the Catch, so Finally still resets the code and releases the connection.
            Throw ApplicationException
        Catch ex As Exception
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"), ML.Valor("TabBANDEIRASSingular")), ex)
            If Not TransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw ApplicationException
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If bIsInsert AndAlso ApplicationException IsNot Nothing Then obj._CodBand = Nothing
            If Not TransExterna Then
                DBControl.ReleaseDBConnection(dbCon)
            End If
        End Try

EndFinally:
        ' Reached only through the zero-rows jump or normal completion; after normal completion
        ' the variable is Nothing and nothing is thrown.
        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        End If

    End Sub

#End Region

#Region "Remove"

    ''' <summary>
    ''' Remove um objeto de BOBandeira do banco de dados
    ''' </summary>
    ''' <param name="obj">Objeto de BOBandeira</param>
    ''' <param name="Trans">Objeto transação (Opcional)</param>
    ''' <remarks></remarks>
    Public Shared Sub Remove(ByRef obj As BOBandeira, Optional ByVal Trans As Object = Nothing)

        Dim dbCon As SqlConnection = Nothing
        Dim sbSQL As StringBuilder
        Dim ApplicationException As ApplicationException = Nothing
        Dim TransExterna As Boolean

        ' If transaction was not supplied, opens a new connection
        If Trans Is Nothing Then
            TransExterna = False
            Try
                dbCon = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabBANDEIRASSingular")), ex)
            End Try
        Else
            TransExterna = True
            dbCon = CType(Trans.Connection, SqlConnection)
        End If

        Try

            If Not TransExterna Then Trans = dbCon.BeginTransaction

            Using _cmd As New SqlCommand
                _cmd.Connection = dbCon
                _cmd.Transaction = CType(Trans, SqlTransaction)

                With _cmd
                    sbSQL = New StringBuilder
                    sbSQL.Append("DELETE FROM BANDEIRAS ")
                    sbSQL.Append("WHERE	COD_BAND = @COD_BAND ")
                    ' _CodBand.Value throws when obj has no code; inside the Try, that becomes the
                    ' removal-error ApplicationException.
                    .Parameters.AddWithValue("@COD_BAND", obj._CodBand.Value)
                    .CommandText = sbSQL.ToString
                    ' The affected-row count is not checked, so removing a code that no longer
                    ' exists completes without error, unlike the zero-row check in Salva.
                    .ExecuteNonQuery()
                End With
            End Using


            If Not TransExterna Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' SQL_POSSUI_DEPENDENCIAS selects the dependency message; any other SQL error gets the
            ' generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"), ML.Valor("TabBANDEIRASSingular")), ex)
            Else
                ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabBANDEIRASSingular")), ex)
            End If
            ' Same owned-transaction rollback as in Salva; an external transaction is left for the
            ' caller to roll back.
            If Not TransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            ApplicationException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabBANDEIRASSingular")), ex)
            If Not TransExterna AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Unlike Salva, nothing is thrown from the Catch blocks here; the connection is released
        ' first and the stored exception is raised afterwards.
        If Not TransExterna Then
            DBControl.ReleaseDBConnection(dbCon)
        End If

        If ApplicationException IsNot Nothing Then
            Throw ApplicationException
        End If

    End Sub
#End Region

End Class
