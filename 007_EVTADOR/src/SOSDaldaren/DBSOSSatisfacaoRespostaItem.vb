' Reads, lists, saves and deletes rows of SOS_SATISFACAO_RESPOSTAS_ITENS, copying values between
' the table's columns and the underscore fields of BOSOSSatisfacaoRespostaItem objects. Each
' public method either opens its own connection (from obj.CurrentDB or UseDB) and releases it at
' the end, or borrows the connection of a caller's transaction and leaves releasing it to the
' caller. Carrega, CarregaAK1 and CarregaArray share SqlSelect for the column list and CarregaDR
' for mapping a reader row onto an object. CarregaArray and the list loader also share
' MontaFiltros, which appends WHERE/AND conditions and their parameters to a query ending in a
' FROM clause aliased P. Salva and Remove run inside a transaction, beginning and finishing one
' themselves when none is passed, and Salva uses the TSTAMP column as an optimistic concurrency
' check.
Imports System.Data.SqlClient
Imports System.Text
Imports SyleNia
Imports EVTADOR.DBControl
Imports EVTADOR.BasesUtil
Imports TeldeRex.ML

Namespace SOSDaldaren
    Public Class DBSOSSatisfacaoRespostaItem
        Friend BOSOSSatisfacaoRespostaItem As Object

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Loads the row whose COD_SATISFACAO_RESPOSTA_ITEM equals the given key into obj and
        ''' returns True, or returns False and leaves obj's fields untouched when no row matches.
        ''' obj must not be Nothing, because its CurrentDB picks the database when no transaction is
        ''' passed.
        ''' </summary>
        Public Shared Function Carrega(ByRef obj As BOSOSSatisfacaoRespostaItem, _
                                       CodSatisfacaoRespostaItem As Integer, _
                                       Optional ByVal Trans As Object = Nothing) As Boolean
            Dim oCn As SqlConnection = Nothing
            Dim oSql As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bGotData As Boolean = False

            ' Cria a conexão com o banco de dados
            If Trans Is Nothing Then
                ' A connection failure is thrown at once, since no connection exists yet to
                ' release; later failures are held in oEx until the owned connection has been
                ' released.
                Try
                    oCn = GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(Valor("WErroDeConexaoBD"), _
                                      Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular")), ex)
                End Try
            Else
                ' With a transaction, its connection is reused and stays the caller's to close,
                ' and the command must also be enlisted in that same transaction, as done below.
                oCn = Trans.Connection
            End If

            Try
                oSql = New StringBuilder
                oSql.Append(SqlSelect)
                ' SqlSelect ends with "FROM ... P " and a trailing space and has no WHERE, so the
                ' condition can be appended directly.
                oSql.Append("WHERE  COD_SATISFACAO_RESPOSTA_ITEM = @COD_SATISFACAO_RESPOSTA_ITEM ")

                Using oCmd As New SqlCommand(oSql.ToString, oCn)
                    oCmd.Parameters.AddWithValue("@COD_SATISFACAO_RESPOSTA_ITEM", CodSatisfacaoRespostaItem)

                    ' Usa a transação que veio como parâmetro
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If

                    oDR = oCmd.ExecuteReader
                    ' Only the first row is read; the key is expected to match at most one row.
                    If oDR.Read Then
                        bGotData = True
                        CarregaDR(oDR, obj)
                    End If
                    oDR.Close()
                End Using

            Catch ex As Exception
                FechaDataReader(oDR)
                ' The error is stored rather than thrown so the owned connection below is released
                ' before the exception leaves the method.
                oEx = New ApplicationException( _
                    String.Format(Valor("WErroDuranteCargaDo"), _
                                  Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular")), ex)
            End Try

            ' Only a connection opened here is released; a borrowed transaction connection stays
            ' open for the caller.
            If Trans Is Nothing Then
                ReleaseDBConnection(oCn)
            End If

            If Not oEx Is Nothing Then
                Throw oEx
            End If

            Return bGotData

        End Function

        ''' <summary>
        ''' Loads by the question/response pair instead of the item key and returns True when a row
        ''' was found. Both arguments are read with .Value, so passing Nothing for either raises
        ''' inside the Try and surfaces as the load-error ApplicationException. Parameters are added
        ''' before the command text is set, which works because SqlCommand binds them by name only
        ''' at execution.
        ''' </summary>
        Public Shared Function CarregaAK1(ByRef obj As BOSOSSatisfacaoRespostaItem, _
                                          CodSatisfacaoQuestao As Integer?, _
                                          CodSatisfacaoResposta As Integer?, _
                                          Optional ByVal Trans As Object = Nothing)
            Dim oCn As SqlConnection = Nothing
            Dim oSql As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bGotData As Boolean = False

            ' Cria a conexão com o banco de dados
            If Trans Is Nothing Then
                Try
                    oCn = GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(Valor("WErroDeConexaoBD"), _
                                      Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular")), ex)
                End Try
            Else
                oCn = Trans.Connection
            End If

            Try
                Using oCmd As New SqlCommand
                    oSql = New StringBuilder
                    oSql.Append(SqlSelect)
                    oSql.Append("WHERE  COD_SATISFACAO_QUESTAO = @COD_SATISFACAO_QUESTAO ")
                    oCmd.Parameters.AddWithValue("@COD_SATISFACAO_QUESTAO", CodSatisfacaoQuestao.Value)
                    oSql.Append("AND  COD_SATISFACAO_RESPOSTA = @COD_SATISFACAO_RESPOSTA ")
                    oCmd.Parameters.AddWithValue("@COD_SATISFACAO_RESPOSTA", CodSatisfacaoResposta.Value)
                    oCmd.CommandText = oSql.ToString
                    oCmd.Connection = oCn

                    ' Usa a transação que veio como parâmetro
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If

                    oDR = oCmd.ExecuteReader
                    ' If several rows share the pair, only the first is mapped onto obj.
                    If oDR.Read Then
                        bGotData = True
                        CarregaDR(oDR, obj)
                    End If
                    oDR.Close()
                    oDR = Nothing
                End Using

            Catch ex As Exception
                FechaDataReader(oDR)
                oEx = New ApplicationException( _
                    String.Format(Valor("WErroDuranteCargaDo"), _
                                  Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular")), ex)
            End Try

            If Trans Is Nothing Then
                ReleaseDBConnection(oCn)
            End If

            If Not oEx Is Nothing Then
                Throw oEx
            End If

            Return bGotData

        End Function

        ''' <summary>
        ''' Fills oList.Items with one ListItem per row, text "question - response" and value the
        ''' item key, leaving out every key found in oExceptionList.Items. Both lists are late
        ''' bound, so any object exposing an Items collection works, and the exception items must be
        ''' ListItem. nMaxReg above zero limits the row count; UseDB chooses the database only when
        ''' no transaction is given.
        ''' </summary>
        Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, _
                                                 ByVal Filtro As FiltroSOSSatisfacaoRespostaItem, _
                                                 ByVal oExceptionList As Object, _
                                                 Optional ByVal nMaxReg As Int32 = 0, _
                                                 Optional ByVal Trans As Object = Nothing, _
                                                 Optional ByVal UseDB As eDatabases = eDatabases.Producao)

            Dim oCn As SqlConnection = Nothing
            Dim oSql As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bWhere As Boolean = False

            ' Cria a conexão com o banco de dados
            If Trans Is Nothing Then
                Try
                    oCn = GetDBConnection(UseDB)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(Valor("WErroDeConexaoBD"), _
                                      Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular")), ex)
                End Try
            Else
                oCn = Trans.Connection
            End If

            Try
                Using oCmd As New SqlCommand
                    oSql = New StringBuilder

                    ' TOP must follow SELECT directly, so the column list is built here instead of
                    ' reusing SqlSelect; nMaxReg 20 gives "SELECT TOP 20
                    ' COD_SATISFACAO_RESPOSTA_ITEM, ...".
                    oSql.Append("SELECT	")

                    If nMaxReg > 0 Then
                        oSql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                    End If
                    ' The codes are cast to VARCHAR(11) before joining, since adding ' - ' to an
                    ' INT would make SQL Server try to convert the text to a number; eleven
                    ' characters hold any INT with its sign, such as -2147483648.
                    oSql.Append("COD_SATISFACAO_RESPOSTA_ITEM, CAST(COD_SATISFACAO_QUESTAO AS VARCHAR(11)) + ' - ' + CAST(COD_SATISFACAO_RESPOSTA AS VARCHAR(11)) ")
                    ' The alias P is needed because MontaFiltros qualifies every column with P.
                    oSql.Append("FROM	SOS_SATISFACAO_RESPOSTAS_ITENS AS P ")

                    ' MontaFiltros sets bWhere when it writes a WHERE, so the exclusion below
                    ' knows whether to open with WHERE or AND.
                    MontaFiltros(Filtro, oSql, oCmd, bWhere)

                    ' A Nothing or empty exception list adds no clause at all, which avoids an
                    ' empty "NOT IN ( )" that SQL Server would reject.
                    If Not (oExceptionList Is Nothing) AndAlso oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            oSql.Append(" WHERE ")
                            bWhere = True
                        Else
                            oSql.Append(" AND ")
                        End If
                        oSql.Append(" COD_SATISFACAO_RESPOSTA_ITEM NOT IN ( ")
                        Dim sIDException As New StringBuilder
                        Dim oItemException As ListItem
                        Dim nException As Integer = 0
                        For Each oItemException In oExceptionList.Items
                            If sIDException.Length > 0 Then sIDException.Append(",")
                            ' Each excluded key gets its own numbered parameter: three exceptions
                            ' give "NOT IN ( @EXCECAO0,@EXCECAO1,@EXCECAO2 )". These names never
                            ' clash with MontaFiltros's parameter names.
                            sIDException.Append("@EXCECAO" & nException.ToString)
                            oCmd.Parameters.AddWithValue("@EXCECAO" & nException.ToString, oItemException.Value)
                            nException += 1
                        Next
                        oSql.Append(sIDException.ToString)
                        oSql.Append(" ) ")
                    End If

                    ' Orders by the second selected column, the joined text, so codes compare as
                    ' strings: "10 - 1" sorts before "2 - 1".
                    oSql.Append("ORDER BY 2 ")

                    oCmd.CommandText = oSql.ToString
                    oCmd.Connection = oCn

                    ' Usa a transação que veio como parâmetro
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If

                    oDR = oCmd.ExecuteReader
                    ' The list is cleared only after ExecuteReader succeeds, so a failing query
                    ' leaves the previous items in place, while a failure during the read loop can
                    ' leave a partial list.
                    oList.Items.Clear()
                    Do While oDR.Read
                        ' oDR(1) is the joined display text and oDR(0) the item key.
                        oList.Items.Add(New ListItem(oDR(1).ToString, oDR(0)))
                    Loop
                    oDR.Close()
                    oDR = Nothing
                End Using

            Catch ex As Exception
                FechaDataReader(oDR)
                oEx = New ApplicationException( _
                    String.Format(Valor("WErroDuranteCargaListaM"), _
                                  Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSPlural")), ex)
            End Try

            If Trans Is Nothing Then
                ReleaseDBConnection(oCn)
            End If

            If Not oEx Is Nothing Then
                Throw oEx
            End If

        End Sub

        ''' <summary>
        ''' Returns every row that passes Filtro as a BOSOSSatisfacaoRespostaItem array, empty when
        ''' nothing matches; a Nothing Filtro returns all rows, limited to nMaxReg when it is above
        ''' zero.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroSOSSatisfacaoRespostaItem, _
                                            Optional ByVal nMaxReg As Int32 = 0, _
                                            Optional ByVal UseDB As eDatabases = eDatabases.Producao, _
                                            Optional ByVal Trans As Object = Nothing) As BOSOSSatisfacaoRespostaItem()

            Dim oCn As SqlConnection = Nothing
            Dim oSql As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim oDR As SqlDataReader = Nothing
            Dim bWhere As Boolean = False
            Dim oTmpArray As New ArrayList
            Dim oTmp As BOSOSSatisfacaoRespostaItem

            ' Cria a conexão com o banco de dados
            If Trans Is Nothing Then
                Try
                    oCn = GetDBConnection(UseDB)
                Catch ex As Exception
                    ' Unlike the other methods, the error messages here are fixed text rather than
                    ' Valor keys.
                    Throw New ApplicationException( _
                              "SOSSatisfaçãoRespostaItem: Erro durante a conexão com o banco de dados. ", _
                              ex)
                End Try
            Else
                oCn = Trans.Connection
            End If

            Try
                Using oCmd As New SqlCommand
                    oSql = New StringBuilder
                    oSql.Append(SqlSelect)
                    If nMaxReg > 0 Then
                        oSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                    End If

                    MontaFiltros(Filtro, oSql, oCmd, bWhere)

                    oCmd.CommandText = oSql.ToString
                    oCmd.Connection = oCn

                    ' Usa a transação que veio como parâmetro
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If

                    oDR = oCmd.ExecuteReader
                    Do While oDR.Read
                        ' A new object per row, so each array entry holds its own values.
                        oTmp = New BOSOSSatisfacaoRespostaItem
                        CarregaDR(oDR, oTmp)
                        oTmpArray.Add(oTmp)
                    Loop
                    oDR.Close()
                    oDR = Nothing
                End Using

            Catch ex As Exception
                ' Closing the reader has its own Try so a failure while closing cannot replace the
                ' original error being wrapped below.
                Try
                    If Not oDR Is Nothing Then
                        oDR.Close()
                        oDR = Nothing
                    End If
                Catch ex0 As Exception

                End Try
                oEx = New ApplicationException( _
                          "Erro durante a carga do array de SOSSatisfaçãoRespostaItem. ", _
                          ex)
            End Try

            If Trans Is Nothing Then
                ReleaseDBConnection(oCn)
            End If

            If Not oEx Is Nothing Then
                Throw oEx
            End If

            ' ToArray with the element type produces a typed array, which the declared return type
            ' requires.
            Return oTmpArray.ToArray(GetType(BOSOSSatisfacaoRespostaItem))

        End Function

        Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSOSSatisfacaoRespostaItem, _
                                          ByRef sb As StringBuilder, _
                                          ByRef oCmd As SqlCommand, _
                                          ByRef bWhere As Boolean)

            If Not Filtro Is Nothing Then

                If Not Filtro.CodSatisfacaoQuestao Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SATISFACAO_QUESTAO = @CodSatisfacaoQuestao ")
                    oCmd.Parameters.AddWithValue("@CodSatisfacaoQuestao", Filtro.CodSatisfacaoQuestao.Value)
                End If

                If Not Filtro.CodSatisfacaoQuestaoI Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SATISFACAO_QUESTAO >= @CodSatisfacaoQuestaoI ")
                    oCmd.Parameters.AddWithValue("@CodSatisfacaoQuestaoI", Filtro.CodSatisfacaoQuestaoI.Value)
                End If

                If Not Filtro.CodSatisfacaoQuestaoF Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SATISFACAO_QUESTAO <= @CodSatisfacaoQuestaoF ")
                    oCmd.Parameters.AddWithValue("@CodSatisfacaoQuestaoF", Filtro.CodSatisfacaoQuestaoF.Value)
                End If

                If Not Filtro.CodSatisfacaoResposta Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SATISFACAO_RESPOSTA = @CodSatisfacaoResposta ")
                    oCmd.Parameters.AddWithValue("@CodSatisfacaoResposta", Filtro.CodSatisfacaoResposta.Value)
                End If

                If Not Filtro.CodSatisfacaoRespostaI Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SATISFACAO_RESPOSTA >= @CodSatisfacaoRespostaI ")
                    oCmd.Parameters.AddWithValue("@CodSatisfacaoRespostaI", Filtro.CodSatisfacaoRespostaI.Value)
                End If

                If Not Filtro.CodSatisfacaoRespostaF Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SATISFACAO_RESPOSTA <= @CodSatisfacaoRespostaF ")
                    oCmd.Parameters.AddWithValue("@CodSatisfacaoRespostaF", Filtro.CodSatisfacaoRespostaF.Value)
                End If

                If Not Filtro.CodSatisfacaoRespostaItem Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SATISFACAO_RESPOSTA_ITEM = @CodSatisfacaoRespostaItem ")
                    oCmd.Parameters.AddWithValue("@CodSatisfacaoRespostaItem", Filtro.CodSatisfacaoRespostaItem.Value)
                End If

                If Not Filtro.CodSatisfacaoRespostaItemI Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SATISFACAO_RESPOSTA_ITEM >= @CodSatisfacaoRespostaItemI ")
                    oCmd.Parameters.AddWithValue("@CodSatisfacaoRespostaItemI", Filtro.CodSatisfacaoRespostaItemI.Value)
                End If

                If Not Filtro.CodSatisfacaoRespostaItemF Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SATISFACAO_RESPOSTA_ITEM <= @CodSatisfacaoRespostaItemF ")
                    oCmd.Parameters.AddWithValue("@CodSatisfacaoRespostaItemF", Filtro.CodSatisfacaoRespostaItemF.Value)
                End If

                If Not Filtro.Valor Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.VALOR = @Valor ")
                    oCmd.Parameters.AddWithValue("@Valor", Filtro.Valor.Value)
                End If

                If Not Filtro.ValorI Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.VALOR >= @ValorI ")
                    oCmd.Parameters.AddWithValue("@ValorI", Filtro.ValorI.Value)
                End If

                If Not Filtro.ValorF Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.VALOR <= @ValorF ")
                    oCmd.Parameters.AddWithValue("@ValorF", Filtro.ValorF.Value)
                End If

                ' This table has no COD_CHAMADO column, so this filter keeps items whose
                ' COD_SATISFACAO_RESPOSTA appears among SOS_SATISFACAO_RESPOSTAS rows with the
                ' given COD_CHAMADO.
                If Not Filtro.CodChamado Is Nothing Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SATISFACAO_RESPOSTA IN (SELECT COD_SATISFACAO_RESPOSTA FROM SOS_SATISFACAO_RESPOSTAS WHERE COD_CHAMADO = @CodChamado) ")
                    oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Column list shared by Carrega, CarregaAK1 and CarregaArray. CarregaDR reads these five
        ''' columns by name, so dropping one here breaks the mapping. The text ends with "FROM ... P
        ''' " and no WHERE, so callers append conditions directly, and it contains SELECT only once,
        ''' which CarregaArray's TOP replacement relies on.
        ''' </summary>
        Protected Shared Function SqlSelect() As String
            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT	COD_SATISFACAO_QUESTAO ")
            sb.Append("	,COD_SATISFACAO_RESPOSTA ")
            sb.Append("	,COD_SATISFACAO_RESPOSTA_ITEM ")
            ' TSTAMP is returned as INT to fit obj._Tstamp, and Salva compares it as INT
            ' too.
            sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
            sb.Append("	,VALOR ")
            sb.Append("FROM	SOS_SATISFACAO_RESPOSTAS_ITENS P ")
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Copies the five columns of the reader's current row into obj's fields, turning DBNull
        ''' into Nothing so missing values show as empty nullable fields. Columns are read by name,
        ''' so the reader must come from a query built on SqlSelect; the list query in
        ''' CarregaListaAK1Excecao has other columns and does not use this.
        ''' </summary>
        Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSOSSatisfacaoRespostaItem)
            If oDR("COD_SATISFACAO_QUESTAO") IsNot DBNull.Value Then
                obj._CodSatisfacaoQuestao = oDR("COD_SATISFACAO_QUESTAO")
            Else
                obj._CodSatisfacaoQuestao = Nothing
            End If

            If oDR("COD_SATISFACAO_RESPOSTA") IsNot DBNull.Value Then
                obj._CodSatisfacaoResposta = oDR("COD_SATISFACAO_RESPOSTA")
            Else
                obj._CodSatisfacaoResposta = Nothing
            End If

            If oDR("COD_SATISFACAO_RESPOSTA_ITEM") IsNot DBNull.Value Then
                obj._CodSatisfacaoRespostaItem = oDR("COD_SATISFACAO_RESPOSTA_ITEM")
            Else
                obj._CodSatisfacaoRespostaItem = Nothing
            End If

            If oDR("TSTAMP") IsNot DBNull.Value Then
                obj._Tstamp = oDR("TSTAMP")
            Else
                obj._Tstamp = Nothing
            End If

            If oDR("VALOR") IsNot DBNull.Value Then
                obj._Valor = oDR("VALOR")
            Else
                obj._Valor = Nothing
            End If

        End Sub

        ''' <summary>
        ''' Inserts obj when its item key is Nothing, otherwise updates the row with that key and
        ''' the same TSTAMP. Afterwards obj._Tstamp holds the row's new stamp and, after an insert,
        ''' obj._CodSatisfacaoRespostaItem holds the generated key. Without a transaction argument
        ''' it opens a connection, begins its own transaction and commits or rolls it back; with one
        ''' it only enlists its commands and leaves commit and rollback to the caller.
        ''' </summary>
        Public Shared Sub Salva(ByRef obj As BOSOSSatisfacaoRespostaItem, _
                                Optional ByVal Trans As Object = Nothing)

            Dim oCn As SqlConnection = Nothing
            Dim oSql As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim bExternTrans As Boolean
            Dim bNew As Boolean

            ' Cria a conexão com o banco de dados
            If Trans Is Nothing Then
                bExternTrans = False
                Try
                    oCn = GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(Valor("WErroDeConexaoBD"), _
                                      Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular")), ex)
                End Try
            Else
                bExternTrans = True
                oCn = Trans.Connection
            End If

            Try
                If Not bExternTrans Then
                    ' The local transaction makes the write and the stamp and key reads that
                    ' follow one unit.
                    Trans = oCn.BeginTransaction
                End If
                Using oCmd As New SqlCommand
                    oCmd.Connection = oCn
                    oCmd.Transaction = Trans

                    oSql = New StringBuilder
                    With oCmd
                        ' The item key is never written: an insert leaves it to the database to
                        ' generate, and an update uses it only in the WHERE clause.
                        If obj._CodSatisfacaoRespostaItem Is Nothing Then
                            bNew = True
                            oSql.Append("INSERT INTO SOS_SATISFACAO_RESPOSTAS_ITENS( ")
                            oSql.Append("	COD_SATISFACAO_QUESTAO ")
                            oSql.Append("	,COD_SATISFACAO_RESPOSTA ")
                            oSql.Append("	,VALOR ")
                            oSql.Append(") VALUES ( ")
                            oSql.Append("	@COD_SATISFACAO_QUESTAO ")
                            oSql.Append("	,@COD_SATISFACAO_RESPOSTA ")
                            oSql.Append("	,@VALOR ")
                            oSql.Append(") ")

                        Else
                            oSql.Append("UPDATE SOS_SATISFACAO_RESPOSTAS_ITENS SET ")
                            oSql.Append("	COD_SATISFACAO_QUESTAO = @COD_SATISFACAO_QUESTAO ")
                            oSql.Append("	,COD_SATISFACAO_RESPOSTA = @COD_SATISFACAO_RESPOSTA ")
                            oSql.Append("	,VALOR = @VALOR ")
                            oSql.Append("WHERE	COD_SATISFACAO_RESPOSTA_ITEM = @COD_SATISFACAO_RESPOSTA_ITEM ")
                            .Parameters.AddWithValue("@COD_SATISFACAO_RESPOSTA_ITEM", obj._CodSatisfacaoRespostaItem.Value)
                            ' The select returns TSTAMP cast to INT, so the column is cast to INT
                            ' too for this comparison. If the row was changed or
                            ' deleted since it was loaded, no row matches and the zero-count
                            ' branch below reports it.
                            oSql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                            ' For an update this is the stamp read when obj was last loaded or
                            ' saved.
                            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                        End If

                        ' Each field is bound as its value or, when Nothing, as an Int parameter
                        ' holding DBNull, so the column is written as NULL.
                        If Not obj._CodSatisfacaoQuestao Is Nothing Then
                            .Parameters.AddWithValue("@COD_SATISFACAO_QUESTAO", obj._CodSatisfacaoQuestao.Value)
                        Else
                            .Parameters.Add("@COD_SATISFACAO_QUESTAO", SqlDbType.Int)
                            .Parameters("@COD_SATISFACAO_QUESTAO").Value = DBNull.Value
                        End If

                        If Not obj._CodSatisfacaoResposta Is Nothing Then
                            .Parameters.AddWithValue("@COD_SATISFACAO_RESPOSTA", obj._CodSatisfacaoResposta.Value)
                        Else
                            .Parameters.Add("@COD_SATISFACAO_RESPOSTA", SqlDbType.Int)
                            .Parameters("@COD_SATISFACAO_RESPOSTA").Value = DBNull.Value
                        End If

                        If Not obj._Valor Is Nothing Then
                            .Parameters.AddWithValue("@VALOR", obj._Valor.Value)
                        Else
                            .Parameters.Add("@VALOR", SqlDbType.Int)
                            .Parameters("@VALOR").Value = DBNull.Value
                        End If

                        .CommandText = oSql.ToString

                        ' Zero rows means the update found no row with this key and stamp. A
                        ' transaction begun here is rolled back; Exit Try still runs the Finally
                        ' block, which releases the connection, and the stored oEx is thrown after
                        ' the block. With an external transaction nothing is rolled back here.
                        If .ExecuteNonQuery = 0 Then
                            ' Não alterou o registro, provavelmente devido a alteração simultânea
                            oEx = New ApplicationException( _
                                      String.Format(Valor("WDadoAlteradoM"), _
                                                    Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular")))

                            ' Se foi iniciada uma transação aqui, desfaz, encerra e limpa a variável
                            If Not bExternTrans Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If
                            Exit Try
                        End If
                        ' Reads back the stamp the write just produced so the next Salva's
                        ' comparison matches. After an insert obj's key is still Nothing, so the
                        ' row is found through @@IDENTITY, the last identity value created in this
                        ' connection's session.
                        .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM SOS_SATISFACAO_RESPOSTAS_ITENS WHERE COD_SATISFACAO_RESPOSTA_ITEM = " & If(obj._CodSatisfacaoRespostaItem.HasValue, "@COD_SATISFACAO_RESPOSTA_ITEM", "@@IDENTITY")
                        obj._Tstamp = CInt(.ExecuteScalar)

                    End With

                    ' The key is read only after the stamp query; @@IDENTITY still returns the
                    ' inserted row's key because that SELECT creates no identity value.
                    If bNew Then
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodSatisfacaoRespostaItem = CInt(oCmd.ExecuteScalar)
                    End If

                End Using
                ' Commits only a transaction begun here; an external one stays open for the
                ' caller.
                If Not bExternTrans Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As SqlException
                Dim Msg As String
                ' Duplicate-key errors get a message saying question and response cannot repeat,
                ' the same pair CarregaAK1 loads by.
                If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                    Msg = String.Format(Valor("WErroJaCadastradoM"), _
                                        Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular"), _
                                        String.Format("{0} {1},{2}.", Valor("WNaoPodeHaverRepeticaoEntre"), _
                                                      Valor("frmSOSSatisfacoesRespostasItensColCOD_SATISFACAO_QUESTAO"), _
                                                      Valor("frmSOSSatisfacoesRespostasItensColCOD_SATISFACAO_RESPOSTA")))
                Else
                    Msg = String.Format(Valor("WErroDuranteGravacaoDo"), _
                                        Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular"))
                End If
                oEx = New ApplicationException(Msg, ex)
                If Not bExternTrans AndAlso Trans IsNot Nothing Then
                    ' A transaction's Connection becomes Nothing once the server has already ended
                    ' it, and Rollback would then fail, so it is skipped.
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                ' The Finally block still runs before this exception leaves, resetting the new key
                ' and releasing the connection.
                Throw oEx
            Catch ex As Exception
                oEx = New ApplicationException( _
                    String.Format(Valor("WErroDuranteGravacaoDo"), _
                                  Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular")), ex)
                If Not bExternTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw oEx
            Finally
                ' A failed insert leaves obj without a key, so a later retry inserts again instead
                ' of updating; a failed update keeps its key.
                If bNew AndAlso oEx IsNot Nothing Then obj._CodSatisfacaoRespostaItem = Nothing
                If Not bExternTrans Then
                    ReleaseDBConnection(oCn)
                End If
            End Try

            ' Reached with oEx set only after the zero-row Exit Try; both catch blocks have
            ' already thrown.
            If Not oEx Is Nothing Then
                Throw oEx
            End If

        End Sub

        ''' <summary>
        ''' Deletes the row with obj's item key, in its own transaction when none is passed. The key
        ''' must be set: .Value on Nothing raises inside the Try and becomes the removal-error
        ''' exception. The affected-row count is not read and TSTAMP is not compared, so deleting a
        ''' key with no row completes without error.
        ''' </summary>
        Public Shared Sub Remove(ByRef obj As BOSOSSatisfacaoRespostaItem, _
                                 Optional ByVal Trans As Object = Nothing)
            Dim oCn As SqlConnection = Nothing
            Dim oSql As StringBuilder
            Dim oEx As ApplicationException = Nothing
            Dim bExternTrans As Boolean

            ' Cria a conexão com o banco de dados
            If Trans Is Nothing Then
                bExternTrans = False
                Try
                    oCn = GetDBConnection(obj.CurrentDB)
                Catch ex As Exception
                    Throw New ApplicationException( _
                        String.Format(Valor("WErroDeConexaoBD"), _
                                      Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular")), ex)
                End Try
            Else
                bExternTrans = True
                oCn = Trans.Connection
            End If

            Try
                If Not bExternTrans Then
                    Trans = oCn.BeginTransaction
                End If

                Using oCmd As New SqlCommand
                    oCmd.Connection = oCn
                    oCmd.Transaction = Trans

                    With oCmd
                        oSql = New StringBuilder
                        oSql.Append("DELETE FROM SOS_SATISFACAO_RESPOSTAS_ITENS ")
                        oSql.Append("WHERE	COD_SATISFACAO_RESPOSTA_ITEM = @COD_SATISFACAO_RESPOSTA_ITEM ")
                        .Parameters.AddWithValue("@COD_SATISFACAO_RESPOSTA_ITEM", obj._CodSatisfacaoRespostaItem.Value)
                        .CommandText = oSql.ToString
                        .ExecuteNonQuery()
                    End With
                End Using

                If Not bExternTrans Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As SqlException
                ' Rows still referenced elsewhere get a dependency message instead of the generic
                ' removal message.
                If ex.Number = SQL_POSSUI_DEPENDENCIAS Then ' Foreign Key Constraint
                    oEx = New ApplicationException( _
                        String.Format(Valor("WErroDependenciaM"), _
                                      Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular")), ex)
                Else
                    oEx = New ApplicationException( _
                        String.Format(Valor("WErroDuranteRemocaoDo"), _
                                      Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular")), ex)
                End If
                If Not bExternTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As Exception
                oEx = New ApplicationException( _
                    String.Format(Valor("WErroDuranteRemocaoDo"), _
                                  Valor("TabSOS_SATISFACAO_RESPOSTAS_ITENSSingular")), ex)
                If Not bExternTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try

            ' Errors here are stored and thrown only after this release, so an owned connection is
            ' released on every path that got past opening it.
            If Not bExternTrans Then
                ReleaseDBConnection(oCn)
            End If

            If Not oEx Is Nothing Then
                Throw oEx
            End If

        End Sub

    End Class
End Namespace
