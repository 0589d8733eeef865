' Reads and writes rows of the EVENTOS table over SQL Server. Single rows and row lists are mapped
' onto BOEvento objects, key lists, counts or DataTables, and Salva and Remove insert, update or
' delete one row. Every method follows one connection rule: with no Trans it opens its own
' connection through DBControl and releases it before returning; otherwise it borrows
' Trans.Connection and enlists its command in that transaction. SqlSelect supplies the columns
' that CarregaDR maps by name, MontaFiltros turns a FiltroEvento into a parameterized WHERE
' clause, and Salva's concurrency check relies on the INT-cast TSTAMP that CarregaDR loads.
Imports TeldeRex
Public Class DBEvento

    Friend BOEvento As Object

#Region " Metodos Gerados "

    ''' <summary>
    ''' Carrega um objeto Evento.
    ''' </summary>
    ''' <param name="obj">Objeto a ser carregado.</param>
    ''' <param name="CodEvento">Chave do registro a ser carregado.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada 
    ''' para carga do objeto não participará de transação alguma.</param>
    Public Shared Function Carrega(ByRef obj As BOEvento, ByVal CodEvento As _
        Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal oDatabase As eDatabases? = Nothing _
    ) As Boolean
        ' Finds the row whose COD_EVENTO equals CodEvento, copies it into obj through CarregaDR
        ' and returns True. With no such row it returns False and leaves obj's fields as they
        ' were, because CarregaDR is never called. When Trans is Nothing, obj must not be Nothing,
        ' since its CurrentDB picks the database. Query errors are held in myException rather than
        ' thrown at once, so the connection is released before they are rethrown.
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim fRegistroEncontrado As Boolean = False

        ' A connection failure is wrapped and thrown at once, since nothing has been opened yet
        ' that needs releasing. Trans is typed Object, so .Connection in the Else branch is
        ' resolved at run time and expects an SqlTransaction.
        If Trans Is Nothing Then
            Try
                Dim dbUse As eDatabases = obj.CurrentDB
                ' oDatabase, when it has a value, replaces obj.CurrentDB. It is read only in this
                ' branch, so it has no effect when a Trans is given; that connection is used
                ' whatever database it points to.
                If oDatabase.HasValue Then
                    dbUse = oDatabase.Value
                End If
                Conn = DBControl.GetDBConnection(dbUse)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            sb = New System.Text.StringBuilder

            ' SqlSelect ends with the FROM clause, the alias P and a trailing space, so the WHERE
            ' appended next follows it directly and the words stay apart.
            sb.Append(SqlSelect)

            sb.Append("WHERE  ")
            sb.Append("COD_EVENTO = @COD_EVENTO ")

            Using Cmd As New SqlClient.SqlCommand(sb.ToString(), Conn)

                Cmd.Parameters.AddWithValue("@COD_EVENTO", CodEvento)

                ' A command on a connection with an open local transaction must be given that
                ' transaction, or SqlClient refuses to execute it. The DirectCast fails if Trans
                ' holds anything other than an SqlTransaction.
                If Not Trans Is Nothing Then
                    Cmd.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                DR = Cmd.ExecuteReader()
                ' Only the first row returned is loaded. If no row comes back, fRegistroEncontrado
                ' stays False and becomes the result.
                If DR.Read() Then
                    fRegistroEncontrado = True
                    CarregaDR(DR, obj)
                End If
                DR.Close()
            End Using

        Catch ex As Exception
            ' DR may still be Nothing here when the failure came before ExecuteReader returned.
            ' The Using block has already disposed the command by the time this Catch runs.
            DBControl.FechaDataReader(DR)
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabEVENTOSSingular")), ex)
        End Try

        ' The connection is released only when this method opened it. A borrowed Trans.Connection
        ' stays open for the rest of the caller's transaction.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not myException Is Nothing Then Throw myException

        Return fRegistroEncontrado
    End Function

    ''' <summary>
    ''' Carrega uma coleção de Eventos e retorna seus códigos em um Array de inteiros.
    ''' </summary>
    ''' <param name="Chaves">Lista com as chaves a serem pesquisadas.</param>
    ''' <param name="nMaxReg">O número máximo de registros a serem carregados.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada
    ''' para carga do objeto não participará de transação alguma.</param>
    ''' <returns>Array de inteiros com os códigos dos registros satisfeitos pelos parâmetros da pesquisa.</returns>
    Public Overloads Shared Function CarregaArrayCodigos( _
        ByVal Chaves As System.Collections.Generic.List(Of Integer), _
        Optional ByVal nMaxReg As Integer = 0, _
        Optional ByVal Trans As Object = Nothing, _
        Optional ByVal UseDB As eDatabases = eDatabases.Producao _
    ) As Integer()
        ' Returns the COD_EVENTO values of the rows whose keys are in Chaves, or of all rows when
        ' Chaves is Nothing or empty, capped at nMaxReg rows when nMaxReg is above zero. Unlike
        ' the filter-based loaders, it writes the keys into the SQL text as literals and calls no
        ' MontaFiltros.
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim myArray As New System.Collections.ArrayList

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using sqlComm As New SqlClient.SqlCommand()

                sb = New System.Text.StringBuilder
                sb.Append("SELECT COD_EVENTO ")
                sb.Append("FROM EVENTOS P ")

                ' Replace rewrites every SELECT in the builder. At this point the text holds only
                ' the one outer SELECT, so nMaxReg 50 yields SELECT TOP 50 COD_EVENTO FROM EVENTOS
                ' P.
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                If Chaves IsNot Nothing AndAlso Chaves.Count > 0 Then

                    sb.Append(" WHERE COD_EVENTO IN ( ")

                    ' With Chaves 5, 9 and 12, sbC becomes "5, 9, 12, " and the Substring cuts the
                    ' last comma and space, giving WHERE COD_EVENTO IN ( 5, 9, 12 ). The Count
                    ' check above keeps Substring from running on an empty string, where Length -
                    ' 2 would be negative. A duplicate key only repeats a literal in the list, and
                    ' IN still returns each matching row once.
                    Dim sbC As New System.Text.StringBuilder
                    For Each primaryKey As Integer In Chaves
                        sbC.Append(String.Format("{0}, ", primaryKey))
                    Next
                    Dim Ins As String = sbC.ToString
                    Ins = Ins.Substring(0, Ins.Length - 2)
                    sb.Append(Ins)

                    sb.Append(" ) ")

                End If

                sqlComm.CommandText = sb.ToString()
                sqlComm.Connection = Conn

                If Not Trans Is Nothing Then
                    sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                DR = sqlComm.ExecuteReader()

                ' DR(0) comes back boxed in the column's own type. ToArray(GetType(Integer)) at
                ' the end needs every element to be an Integer, the same type CarregaDR casts
                ' COD_EVENTO to.
                Do While (DR.Read())
                    myArray.Add(DR(0))
                Loop
                DR.Close()
                DR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEVENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not myException Is Nothing Then Throw myException

        ' ToArray with a type copies the elements into a typed Integer array. An empty list gives
        ' a zero-length array, not Nothing.
        Return DirectCast(myArray.ToArray(GetType(Integer)), Integer())
    End Function

    ''' <summary>
    ''' Carrega um objeto Evento com o primeiro dos registros de acordo com o filtro.
    ''' </summary>
    ''' <param name="obj">Objeto a ser carregado.</param>
    ''' <param name="Filtro">Filtros que compõem a cláusula WHERE.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada 
    ''' para carga do objeto não participará de transação alguma.</param>
    Public Overloads Shared Function CarregaPrimeiroResultado(ByRef obj As BOEvento, ByVal Filtro As FiltroEvento, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Loads into obj the filtered row with the latest DATAHORA and returns whether any row
        ' matched. When no Trans is given it always connects to the Producao database and does not
        ' consult obj.CurrentDB. The query has no TOP, so the server orders every matching row,
        ' and only the first is read before the reader is closed.
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing

        Dim fRegistroEncontrado As Boolean = False
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using sqlComm As New SqlClient.SqlCommand()

                ' prepara consulta
                sb = New System.Text.StringBuilder

                sb.Append(SqlSelect)

                ' bWhere starts False because SqlSelect ends without a WHERE. MontaFiltros then
                ' emits WHERE for the first active filter and AND for each later one; a Nothing
                ' Filtro adds nothing, so every row qualifies.
                MontaFiltros(Filtro, sb, sqlComm, bWhere)

                ' The ORDER BY must come after all filters. With DATAHORA DESC the first row read
                ' is the newest; rows sharing the same DATAHORA come back in no set order, so any
                ' of them can be the one loaded.
                sb.Append(" ORDER BY DATAHORA DESC")

                If Not Trans Is Nothing Then
                    sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                sqlComm.CommandText = sb.ToString()
                sqlComm.Connection = Conn

                DR = sqlComm.ExecuteReader()
                If DR.Read() Then
                    fRegistroEncontrado = True
                    CarregaDR(DR, obj)
                End If
                DR.Close()

            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabEVENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not myException Is Nothing Then Throw myException

        Return fRegistroEncontrado
    End Function

    ''' <summary>
    ''' Rotina auxiliar para montagem dos filtros via Where a serem injetados nas consultas ao BD. 
    ''' </summary>
    ''' <param name="Filtro">Objeto com os filtros a serem injetados no Where. Seu conteudo pode ser manipulado em sua propriedade SaveAs para determinar a necessidade de restringir a montagem do Where apenas para a Chave Primária.</param>
    ''' <param name="sb">Variável de trabalho com o comando SQL já montado pela rotina solicitante. Deve referenciá-la pois é nela que os filtros de Where serão injetados.</param>
    ''' <param name="oCmd">Objeto que receberá os parametros SQL que previnem SQL Injection</param>
    ''' <param name="bWhere">Variável de trabalho já instanciada e controlada pela rotina solicitante.</param>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroEvento, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        ' Each active property of Filtro adds one condition joined with AND, so the filters only
        ' narrow the result. bWhere is ByRef: False on entry means the caller's SQL has no WHERE
        ' yet, and it comes back True once any condition was written. Every condition names the
        ' EVENTOS row through the alias P, so each caller must alias EVENTOS as P. Every parameter
        ' name is distinct, which lets any mix of filters share one command; a new filter needs a
        ' name of its own.
        If Filtro Is Nothing Then Exit Sub
        If Filtro.CodDecisao IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_DECISAO = @CodDecisao ")
            oCmd.Parameters.AddWithValue("@CodDecisao", Filtro.CodDecisao.Value)
        End If

        If Filtro.CodDecisaoI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_DECISAO >= @CodDecisaoI ")
            oCmd.Parameters.AddWithValue("@CodDecisaoI", Filtro.CodDecisaoI.Value)
        End If

        If Filtro.CodDecisaoF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_DECISAO <= @CodDecisaoF ")
            oCmd.Parameters.AddWithValue("@CodDecisaoF", Filtro.CodDecisaoF.Value)
        End If

        If Filtro.CodEquipe IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_EQUIPE = @CodEquipe ")
            oCmd.Parameters.AddWithValue("@CodEquipe", Filtro.CodEquipe.Value)
        End If

        If Filtro.CodEquipeI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_EQUIPE >= @CodEquipeI ")
            oCmd.Parameters.AddWithValue("@CodEquipeI", Filtro.CodEquipeI.Value)
        End If

        If Filtro.CodEquipeF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_EQUIPE <= @CodEquipeF ")
            oCmd.Parameters.AddWithValue("@CodEquipeF", Filtro.CodEquipeF.Value)
        End If

        If Filtro.CodEvento IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_EVENTO = @CodEvento ")
            oCmd.Parameters.AddWithValue("@CodEvento", Filtro.CodEvento.Value)
        End If

        If Filtro.CodEventoI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_EVENTO >= @CodEventoI ")
            oCmd.Parameters.AddWithValue("@CodEventoI", Filtro.CodEventoI.Value)
        End If

        If Filtro.CodEventoF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_EVENTO <= @CodEventoF ")
            oCmd.Parameters.AddWithValue("@CodEventoF", Filtro.CodEventoF.Value)
        End If

        ' CodEventoMenorQue is a strict upper bound, unlike CodEventoF: a value of 100 keeps keys
        ' up to 99, where CodEventoF 100 would also keep 100.
        If Filtro.CodEventoMenorQue IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_EVENTO < @CodEventoMenorQue ")
            oCmd.Parameters.AddWithValue("@CodEventoMenorQue", Filtro.CodEventoMenorQue.Value)
        End If

        If Filtro.CodUsuario IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_USUARIO = @CodUsuario ")
            oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
        End If

        If Filtro.CodUsuarioI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
            oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
        End If

        If Filtro.CodUsuarioF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
            oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
        End If

        If Filtro.Combustivel IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COMBUSTIVEL = @Combustivel ")
            oCmd.Parameters.AddWithValue("@Combustivel", Filtro.Combustivel.Value)
        End If

        If Filtro.CombustivelI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COMBUSTIVEL >= @CombustivelI ")
            oCmd.Parameters.AddWithValue("@CombustivelI", Filtro.CombustivelI.Value)
        End If

        If Filtro.CombustivelF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COMBUSTIVEL <= @CombustivelF ")
            oCmd.Parameters.AddWithValue("@CombustivelF", Filtro.CombustivelF.Value)
        End If

        If Filtro.Confirmado IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.CONFIRMADO = @Confirmado ")
            oCmd.Parameters.AddWithValue("@Confirmado", Filtro.Confirmado.Value)
        End If

        If Filtro.ConfirmadoI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.CONFIRMADO >= @ConfirmadoI ")
            oCmd.Parameters.AddWithValue("@ConfirmadoI", Filtro.ConfirmadoI.Value)
        End If

        If Filtro.ConfirmadoF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.CONFIRMADO <= @ConfirmadoF ")
            oCmd.Parameters.AddWithValue("@ConfirmadoF", Filtro.ConfirmadoF.Value)
        End If

        If Filtro.Datahora IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA = @Datahora ")
            oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
        End If

        If Filtro.DatahoraI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA >= @DatahoraI ")
            oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
        End If

        ' DatahoraF is the one F bound that is exclusive. With DatahoraI at midnight of a day and
        ' DatahoraF at midnight of the next, that day's events qualify and an event stamped
        ' exactly at the second midnight does not.
        If Filtro.DatahoraF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA < @DatahoraF ")
            oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
        End If

        ' Descricao is compared with LIKE using the caller's text as the pattern, so any wildcard
        ' such as % must already be in it. VB treats Nothing as equal to String.Empty, so both
        ' leave this filter off.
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

        If Filtro.ErroRecebido IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ERRO_RECEBIDO = @ErroRecebido ")
            oCmd.Parameters.AddWithValue("@ErroRecebido", Filtro.ErroRecebido.Value)
        End If

        If Filtro.ErroRecebidoI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ERRO_RECEBIDO >= @ErroRecebidoI ")
            oCmd.Parameters.AddWithValue("@ErroRecebidoI", Filtro.ErroRecebidoI.Value)
        End If

        If Filtro.ErroRecebidoF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ERRO_RECEBIDO <= @ErroRecebidoF ")
            oCmd.Parameters.AddWithValue("@ErroRecebidoF", Filtro.ErroRecebidoF.Value)
        End If

        If Filtro.Evento IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.EVENTO = @Evento ")
            oCmd.Parameters.AddWithValue("@Evento", Filtro.Evento.Value)
        End If

        If Filtro.EventoI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.EVENTO >= @EventoI ")
            oCmd.Parameters.AddWithValue("@EventoI", Filtro.EventoI.Value)
        End If

        If Filtro.EventoF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.EVENTO <= @EventoF ")
            oCmd.Parameters.AddWithValue("@EventoF", Filtro.EventoF.Value)
        End If

        If Filtro.Odometro IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ODOMETRO = @Odometro ")
            oCmd.Parameters.AddWithValue("@Odometro", Filtro.Odometro.Value)
        End If

        If Filtro.OdometroI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ODOMETRO >= @OdometroI ")
            oCmd.Parameters.AddWithValue("@OdometroI", Filtro.OdometroI.Value)
        End If

        If Filtro.OdometroF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ODOMETRO <= @OdometroF ")
            oCmd.Parameters.AddWithValue("@OdometroF", Filtro.OdometroF.Value)
        End If

        If Filtro.OrigemEvento IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ORIGEM_EVENTO = @OrigemEvento ")
            oCmd.Parameters.AddWithValue("@OrigemEvento", Filtro.OrigemEvento.Value)
        End If

        If Filtro.MetodoEnvioSmartphone IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.METODO_ENVIO_SMARTPHONE = @MetodoEnvioSmartphone ")
            oCmd.Parameters.AddWithValue("@MetodoEnvioSmartphone", Filtro.MetodoEnvioSmartphone.Value)
        End If

        If Filtro.SucessoEnvioSmartphone IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.SUCESSO_ENVIO_SMARTPHONE = @SucessoEnvioSmartphone ")
            oCmd.Parameters.AddWithValue("@SucessoEnvioSmartphone", Filtro.SucessoEnvioSmartphone.Value)
        End If

        If Filtro.DatahoraBanco IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA_BANCO = @DatahoraBanco ")
            oCmd.Parameters.AddWithValue("@DatahoraBanco", Filtro.DatahoraBanco.Value)
        End If

        If Filtro.DatahoraBancoI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA_BANCO >= @DatahoraBancoI ")
            oCmd.Parameters.AddWithValue("@DatahoraBancoI", Filtro.DatahoraBancoI.Value)
        End If

        If Filtro.DatahoraBancoF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA_BANCO <= @DatahoraBancoF ")
            oCmd.Parameters.AddWithValue("@DatahoraBancoF", Filtro.DatahoraBancoF.Value)
        End If

        If Filtro.DatahoraEnvioSmartphone IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA_ENVIO_SMARTPHONE = @DatahoraEnvioSmartphone ")
            oCmd.Parameters.AddWithValue("@DatahoraEnvioSmartphone", Filtro.DatahoraEnvioSmartphone.Value)
        End If

        If Filtro.DatahoraEnvioSmartphoneI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA_ENVIO_SMARTPHONE >= @DatahoraEnvioSmartphoneI ")
            oCmd.Parameters.AddWithValue("@DatahoraEnvioSmartphoneI", Filtro.DatahoraEnvioSmartphoneI.Value)
        End If

        If Filtro.DatahoraEnvioSmartphoneF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA_ENVIO_SMARTPHONE <= @DatahoraEnvioSmartphoneF ")
            oCmd.Parameters.AddWithValue("@DatahoraEnvioSmartphoneF", Filtro.DatahoraEnvioSmartphoneF.Value)
        End If

        If Filtro.DatahoraRecebimentoSmartphone IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA_RECEBIMENTO_SMARTPHONE = @DatahoraRecebimentoSmartphone ")
            oCmd.Parameters.AddWithValue("@DatahoraRecebimentoSmartphone", Filtro.DatahoraRecebimentoSmartphone.Value)
        End If

        If Filtro.DatahoraRecebimentoSmartphoneI IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA_RECEBIMENTO_SMARTPHONE >= @DatahoraRecebimentoSmartphoneI ")
            oCmd.Parameters.AddWithValue("@DatahoraRecebimentoSmartphoneI", Filtro.DatahoraRecebimentoSmartphoneI.Value)
        End If

        If Filtro.DatahoraRecebimentoSmartphoneF IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA_RECEBIMENTO_SMARTPHONE <= @DatahoraRecebimentoSmartphoneF ")
            oCmd.Parameters.AddWithValue("@DatahoraRecebimentoSmartphoneF", Filtro.DatahoraRecebimentoSmartphoneF.Value)
        End If

        If Filtro.Timestamp IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The Timestamp value is formatted into the SQL text instead of being added to oCmd.
            ' The condition keeps rows whose TSTAMP, cast to INT as in SqlSelect, is greater than
            ' that value.
            sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
        End If

        'JOINs e Filtros de Chave Estrangeira
        If Filtro.CodChamado IsNot Nothing And Filtro.CodDecisao Is Nothing Then
            ' This block runs only when CodDecisao is Nothing; with CodDecisao set, only its
            ' equality filter restricts COD_DECISAO. It keeps events whose decision belongs to a
            ' LOCAIS row of the given COD_CHAMADO, going from EVENTOS to DECISOES to LOCAIS
            ' through nested IN subqueries.
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_DECISAO IN (SELECT COD_DECISAO FROM DECISOES WITH (NOLOCK) " & _
                "WHERE COD_LOCAL IN (SELECT COD_LOCAL FROM LOCAIS WITH (NOLOCK) " & _
                " WHERE COD_CHAMADO = @CodChamado)) ")
            oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
        End If

        'JOINs e Filtros de Chave Estrangeira
        If Filtro.CodPaciente IsNot Nothing Then
            ' Keeps events whose decision row in DECISOES has the given COD_PACIENTE. Unlike
            ' CodChamado, it is added even when CodDecisao is set, and then both conditions must
            ' hold.
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_DECISAO IN (SELECT COD_DECISAO FROM DECISOES WITH (NOLOCK) " & _
                " WHERE COD_PACIENTE = @CodPaciente) ")
            oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
        End If

        If Filtro.SituacaoEquipe IsNot Nothing Then
            ' The connective here comes from DBUtil.WhereAnd, called with bWhere, while every
            ' other block writes WHERE or AND inline and sets bWhere itself.
            sb.Append(DBUtil.WhereAnd(bWhere))
            sb.Append("	P.SITUACAO_EQUIPE = @SituacaoEquipe ")
            oCmd.Parameters.AddWithValue("@SituacaoEquipe", Filtro.SituacaoEquipe.Value)
        End If

        If Filtro.UltimoEventoEquipe IsNot Nothing Then
            ' The team key for this subquery is taken from Filtro.CodEquipe, which has already
            ' added its own P.COD_EQUIPE condition above. The subquery returns the event that the
            ' team's EQUIPES row points to through COD_EVENTO, so at most that event survives.
            ' With CodEquipe unset the parameter is DBNull, a comparison with NULL is never true,
            ' and no row matches; SqlDbType.Int is given because DBNull carries no type of its
            ' own.
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(" P.COD_EVENTO = (SELECT EV.COD_EVENTO FROM EVENTOS EV WITH (NOLOCK) " & _
                      "INNER JOIN EQUIPES E ON EV.COD_EVENTO = E.COD_EVENTO WHERE E.COD_EQUIPE = @CodEquipeUE)")
            oCmd.Parameters.Add("@CodEquipeUE", SqlDbType.Int).Value = If(Filtro.CodEquipe IsNot Nothing, CObj(Filtro.CodEquipe.Value), DBNull.Value)
        End If

        If Filtro.EEC IsNot Nothing Then
            ' EEC carries a team key and a call key. It keeps events of that team whose decision
            ' belongs to a location of that call; both conditions are written in this one block,
            ' joined by a literal AND.
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(" P.COD_DECISAO IN (SELECT COD_DECISAO FROM DECISOES WITH (NOLOCK) " & _
                "WHERE COD_LOCAL IN (SELECT COD_LOCAL FROM LOCAIS WITH (NOLOCK) " & _
                "WHERE COD_CHAMADO = @CodChamadoEEC))")
            sb.Append("AND P.COD_EQUIPE = @CodEquipeEEC ")
            oCmd.Parameters.AddWithValue("@CodEquipeEEC", Filtro.EEC.codequipe)
            oCmd.Parameters.AddWithValue("@CodChamadoEEC", Filtro.EEC.codchamado)
        End If

        If Filtro.UEP IsNot Nothing Then
            ' For the team and patient in UEP, the subquery takes the highest COD_EVENTO among
            ' that team's events whose decision belongs to that patient, and keeps only that
            ' event. For example, if the team has events 40, 52 and 61, and only 40 and 52 are on
            ' that patient's decisions, the result is event 52.
            If Not bWhere Then
                sb.Append("WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_EVENTO = (SELECT MAX(COD_EVENTO) " & _
                      "FROM EVENTOS E WITH (NOLOCK)  " & _
                      "INNER JOIN DECISOES D WITH (NOLOCK)  " & _
                      "ON D.COD_DECISAO = E.COD_DECISAO " & _
                      "WHERE E.COD_EQUIPE = @CodEquipeU AND D.COD_PACIENTE = @CodPacienteU) ")
            oCmd.Parameters.AddWithValue("@CodEquipeU", Filtro.UEP.codequipe)
            oCmd.Parameters.AddWithValue("@CodPacienteU", Filtro.UEP.codpaciente)
        End If

        ' MissionID counts only when CodEquipe is also set. The team is looked up by MISSION_ID
        ' with TOP 1, and since the CodEquipe equality has already been added, an event matches
        ' only when the team found for the mission is that same CodEquipe; otherwise the result is
        ' empty.
        If Filtro.MissionID IsNot Nothing And Filtro.CodEquipe IsNot Nothing Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.Append("	P.COD_EQUIPE = (SELECT TOP 1 COD_EQUIPE FROM EQUIPES WITH (NOLOCK) WHERE MISSION_ID = @MissionID ) ")
            oCmd.Parameters.AddWithValue("@MissionID", Filtro.MissionID.Value)
        End If

        If Filtro.ForaDeMissao Then
            ' When set, keeps only events with no decision. Combined with CodDecisao or any other
            ' COD_DECISAO filter it yields no rows, because a NULL COD_DECISAO fails every
            ' comparison.
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_DECISAO IS NULL ")
        End If

        'NOVOS FILTROS PARA ATVIDADES BAIXAS NO BANCO DE DADOS
        ' ---------------------------------------------------- 
        If Not String.IsNullOrEmpty(Filtro.sListaCodEquipe) Then

            ' The comma list becomes one parameter per item through ParametrosLista: "3, 7" gives
            ' P.COD_EQUIPE IN (@ListaCodEquipe0, @ListaCodEquipe1). An item that is not an integer
            ' makes Integer.Parse throw, and each caller's Catch reports that as a load error.
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.AppendFormat("	P.COD_EQUIPE IN ({0}) ", ParametrosLista(Filtro.sListaCodEquipe, "@ListaCodEquipe", oCmd))
        End If

        ' A nullable flag with three states: Nothing leaves ERRO_RECEBIDO unfiltered, True keeps
        ' rows where it is NULL, and False keeps rows where it holds any value.
        If Not Filtro.ErroRecebidoNull Is Nothing Then

            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            If Filtro.ErroRecebidoNull Then
                sb.Append("	P.ERRO_RECEBIDO IS NULL ")
            Else
                sb.Append("	P.ERRO_RECEBIDO IS NOT NULL ")
            End If
        End If

        If Not String.IsNullOrEmpty(Filtro.sListaCodDecisao) Then

            ' Uses its own prefix, so its parameter names never clash with those of the team list
            ' when both lists are set.
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If

            sb.AppendFormat("	P.COD_DECISAO IN ({0}) ", ParametrosLista(Filtro.sListaCodDecisao, "@ListaCodDecisao", oCmd))
        End If

        If Filtro.SemEventosAtuaisDasEquipes IsNot Nothing AndAlso Filtro.SemEventosAtuaisDasEquipes Then
            ' Drops events that any EQUIPES row references through COD_EVENTO, COD_EVENTO_URGENCIA
            ' or COD_EVENTO_SELECAO, leaving only events no team points at. Nothing and False both
            ' leave the filter off.
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(" NOT EXISTS ")
            sb.Append(" ( ")
            sb.Append(" SELECT E.COD_EVENTO FROM EQUIPES E (NOLOCK) WHERE E.COD_EVENTO = P.COD_EVENTO ")
            sb.Append(" UNION ")
            sb.Append(" SELECT E.COD_EVENTO_URGENCIA FROM EQUIPES E (NOLOCK) WHERE E.COD_EVENTO_URGENCIA = P.COD_EVENTO ")
            sb.Append(" UNION ")
            sb.Append(" SELECT E.COD_EVENTO_SELECAO FROM EQUIPES E (NOLOCK) WHERE E.COD_EVENTO_SELECAO = P.COD_EVENTO ")
            sb.Append(" ) ")
        End If

        If Filtro.SemAlertas IsNot Nothing AndAlso Filtro.SemAlertas Then
            ' Drops events that have at least one ALERTAS_CERCA row. Nothing and False leave the
            ' filter off.
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(" NOT EXISTS ")
            sb.Append(" ( ")
            sb.Append("   SELECT 1 ")
            sb.Append("   FROM ALERTAS_CERCA A ")
            sb.Append("   WHERE A.COD_EVENTO = P.COD_EVENTO ")
            sb.Append(" ) ")
        End If

        If Filtro.ExisteEventoGPS IsNot Nothing Then
            ' A two-way filter: True keeps events with at least one EVENTOS_GPS row, and False
            ' keeps those with none, by putting NOT before the same EXISTS subquery.
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            If Not Filtro.ExisteEventoGPS Then
                sb.Append(" NOT ")
            End If
            sb.Append(" EXISTS ")
            sb.Append(" ( ")
            sb.Append("   SELECT 1 ")
            sb.Append("   FROM EVENTOS_GPS X ")
            sb.Append("   WHERE X.COD_EVENTO = P.COD_EVENTO ")
            sb.Append(" ) ")
        End If
    End Sub

    ''' <summary>
    ''' Rotina auxiliar que converte uma lista de códigos separados por vírgula em parâmetros SQL.
    ''' </summary>
    ''' <param name="Lista">Códigos inteiros separados por vírgula.</param>
    ''' <param name="Prefixo">Prefixo dos nomes dos parâmetros.</param>
    ''' <param name="oCmd">Objeto que receberá os parâmetros SQL.</param>
    ''' <returns>Nomes dos parâmetros separados por vírgula.</returns>
    Private Shared Function ParametrosLista(ByVal Lista As String, ByVal Prefixo As String, ByVal oCmd As SqlClient.SqlCommand) As String
        ' Each item gets the next zero-based name, so prefix @X with Lista "4, 8, 15" adds @X0 =
        ' 4, @X1 = 8 and @X2 = 15 to oCmd and returns "@X0, @X1, @X2". Items are trimmed and
        ' parsed with the invariant culture, which allows a leading sign. An empty item, as in
        ' "4,,8" or after a trailing comma, and an empty Lista, whose Split still yields one empty
        ' item, make Integer.Parse throw FormatException. A Nothing Lista fails on Split.
        Dim nomes As New System.Collections.Generic.List(Of String)
        For Each item As String In Lista.Split(","c)
            Dim nome As String = Prefixo & nomes.Count.ToString(System.Globalization.CultureInfo.InvariantCulture)
            oCmd.Parameters.AddWithValue(nome, Integer.Parse(item.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture))
            nomes.Add(nome)
        Next
        Return String.Join(", ", nomes)
    End Function

    ''' <summary>
    ''' Rotina auxiliar que monta o código SQL que carrega as informações do objeto.
    ''' </summary>
    ''' <returns>Código SQL com o SELECT e seus campos.</returns>
    Protected Shared Function SqlSelect() As String
        ' Builds the full column list for one EVENTOS row, with tabs, Chr(9), between the words.
        ' CarregaDR reads every column by name, so the order here can change freely, but a column
        ' removed here makes CarregaDR fail. The FROM clause ends the text and names the table P,
        ' as MontaFiltros requires; callers append WHERE, ORDER BY or a TOP replacement after it.
        Dim sb As New System.Text.StringBuilder

        sb.Append("SELECT" & Chr(9) & "COD_DECISAO ")
        sb.Append(Chr(9) & ",COD_EQUIPE ")
        sb.Append(Chr(9) & ",COD_EVENTO ")
        sb.Append(Chr(9) & ",COD_USUARIO ")
        sb.Append(Chr(9) & ",COMBUSTIVEL ")
        sb.Append(Chr(9) & ",CONFIRMADO ")
        sb.Append(Chr(9) & ",DATAHORA ")
        sb.Append(Chr(9) & ",DESCRICAO ")
        sb.Append(Chr(9) & ",ERRO_RECEBIDO ")
        sb.Append(Chr(9) & ",EVENTO ")
        sb.Append(Chr(9) & ",ODOMETRO ")
        sb.Append(Chr(9) & ",ORIGEM_EVENTO ")
        sb.Append(Chr(9) & ",DATAHORA_BANCO ")
        sb.Append(Chr(9) & ",DATAHORA_ENVIO_SMARTPHONE ")
        sb.Append(Chr(9) & ",METODO_ENVIO_SMARTPHONE ")
        sb.Append(Chr(9) & ",SUCESSO_ENVIO_SMARTPHONE ")
        sb.Append(Chr(9) & ",DATAHORA_RECEBIMENTO_SMARTPHONE ")
        sb.Append(Chr(9) & ",SITUACAO_EQUIPE ")
        ' TSTAMP comes back cast to INT so that CarregaDR can read it as Integer?. Salva casts the
        ' column the same way for its concurrency check.
        sb.Append(Chr(9) & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' The NOLOCK hint reads without waiting on other transactions' locks, so rows still
        ' uncommitted elsewhere can be returned.
        sb.Append("FROM" & Chr(9) & "EVENTOS P with (nolock) ")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Rotina auxiliar que carrega o objeto com as informações retornadas pelo DataReader.
    ''' </summary>
    ''' <param name="oDR">DataReader com as informações do objeto.</param>
    ''' <param name="obj">Objeto a ter seus membros populados conforme informações do DataReader.</param>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOEvento)
        ' Copies one reader row into obj's private fields, mapping DBNull to Nothing for every
        ' column except DESCRICAO. DirectCast to Integer?, DateTime? or Boolean? succeeds only
        ' when the boxed value has exactly that type, so each of these columns must come back as
        ' Integer, DateTime or Boolean. obj must already exist; every field is overwritten, so no
        ' value from an earlier load survives.
        If oDR.Item("COD_DECISAO") IsNot System.DBNull.Value Then
            obj._CodDecisao = DirectCast(oDR.Item("COD_DECISAO"), Integer?)
        Else
            obj._CodDecisao = Nothing
        End If

        If oDR.Item("COD_EQUIPE") IsNot System.DBNull.Value Then
            obj._CodEquipe = DirectCast(oDR.Item("COD_EQUIPE"), Integer?)
        Else
            obj._CodEquipe = Nothing
        End If

        If oDR.Item("COD_EVENTO") IsNot System.DBNull.Value Then
            obj._CodEvento = DirectCast(oDR.Item("COD_EVENTO"), Integer?)
        Else
            obj._CodEvento = Nothing
        End If

        If oDR.Item("COD_USUARIO") IsNot System.DBNull.Value Then
            obj._CodUsuario = DirectCast(oDR.Item("COD_USUARIO"), Integer?)
        Else
            obj._CodUsuario = Nothing
        End If

        ' Unlike the DirectCast calls around it, CType converts the stored value to Single, so a
        ' decimal value is accepted here. Salva sends the null case of this column as
        ' SqlDbType.Money.
        If oDR.Item("COMBUSTIVEL") IsNot System.DBNull.Value Then
            obj._Combustivel = CType(oDR.Item("COMBUSTIVEL"), Single)
        Else
            obj._Combustivel = Nothing
        End If

        If oDR.Item("CONFIRMADO") IsNot System.DBNull.Value Then
            obj._Confirmado = DirectCast(oDR.Item("CONFIRMADO"), DateTime?)
        Else
            obj._Confirmado = Nothing
        End If

        If oDR.Item("DATAHORA") IsNot System.DBNull.Value Then
            obj._Datahora = DirectCast(oDR.Item("DATAHORA"), DateTime?)
        Else
            obj._Datahora = Nothing
        End If

        ' A NULL DESCRICAO becomes String.Empty, never Nothing. Salva writes an empty description
        ' back as NULL, so the value survives a load and save unchanged.
        If oDR.Item("DESCRICAO") IsNot System.DBNull.Value Then
            obj._Descricao = CType(oDR.Item("DESCRICAO"), String)
        Else
            obj._Descricao = String.Empty
        End If

        If oDR.Item("ERRO_RECEBIDO") IsNot System.DBNull.Value Then
            obj._ErroRecebido = DirectCast(oDR.Item("ERRO_RECEBIDO"), Integer?)
        Else
            obj._ErroRecebido = Nothing
        End If

        If oDR.Item("EVENTO") IsNot System.DBNull.Value Then
            obj._Evento = DirectCast(oDR.Item("EVENTO"), Integer?)
        Else
            obj._Evento = Nothing
        End If

        If oDR.Item("ODOMETRO") IsNot System.DBNull.Value Then
            obj._Odometro = DirectCast(oDR.Item("ODOMETRO"), Integer?)
        Else
            obj._Odometro = Nothing
        End If

        If oDR.Item("ORIGEM_EVENTO") IsNot System.DBNull.Value Then
            obj._OrigemEvento = DirectCast(oDR.Item("ORIGEM_EVENTO"), Integer?)
        Else
            obj._OrigemEvento = Nothing
        End If

        If oDR.Item("DATAHORA_BANCO") IsNot System.DBNull.Value Then
            obj._DatahoraBanco = DirectCast(oDR.Item("DATAHORA_BANCO"), DateTime?)
        Else
            obj._DatahoraBanco = Nothing
        End If

        If oDR.Item("DATAHORA_ENVIO_SMARTPHONE") IsNot System.DBNull.Value Then
            obj._DatahoraEnvioSmartphone = DirectCast(oDR.Item("DATAHORA_ENVIO_SMARTPHONE"), DateTime?)
        Else
            obj._DatahoraEnvioSmartphone = Nothing
        End If

        If oDR.Item("METODO_ENVIO_SMARTPHONE") IsNot System.DBNull.Value Then
            obj._MetodoEnvioSmartphone = DirectCast(oDR.Item("METODO_ENVIO_SMARTPHONE"), Integer?)
        Else
            obj._MetodoEnvioSmartphone = Nothing
        End If

        If oDR.Item("SUCESSO_ENVIO_SMARTPHONE") IsNot System.DBNull.Value Then
            obj._SucessoEnvioSmartphone = DirectCast(oDR.Item("SUCESSO_ENVIO_SMARTPHONE"), Boolean?)
        Else
            obj._SucessoEnvioSmartphone = Nothing
        End If

        If oDR.Item("DATAHORA_RECEBIMENTO_SMARTPHONE") IsNot System.DBNull.Value Then
            obj._DatahoraRecebimentoSmartphone = DirectCast(oDR.Item("DATAHORA_RECEBIMENTO_SMARTPHONE"), DateTime?)
        Else
            obj._DatahoraRecebimentoSmartphone = Nothing
        End If

        If oDR.Item("SITUACAO_EQUIPE") IsNot System.DBNull.Value Then
            obj._SituacaoEquipe = DirectCast(oDR.Item("SITUACAO_EQUIPE"), Integer?)
        Else
            obj._SituacaoEquipe = Nothing
        End If

        If oDR.Item("TSTAMP") IsNot System.DBNull.Value Then
            obj._Tstamp = DirectCast(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Salva o objeto no banco de dados. Objetos com a propriedade SaveAs configurada como True serão inseridos no BD, desconsiderando a existência pré-
    ''' via da Chave Primária.
    ''' </summary>
    ''' <param name="obj">Objeto a ser salvo.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada 
    ''' para carga do objeto não participará de transação alguma.</param>
    Public Shared Sub Salva(ByRef obj As BOEvento, Optional ByVal Trans As Object = Nothing)
        ' Inserts obj when _CodEvento is Nothing or SaveAs is True, and otherwise updates the row
        ' with that key, all inside one transaction: its own, begun and committed here, or the
        ' caller's Trans. After success obj holds the key assigned by the database when one was
        ' read back, and the row's current TSTAMP unless SaveAs is set. Every failure is rethrown
        ' as ApplicationException; with its own transaction the work is rolled back first, and
        ' with the caller's the rollback is left to the caller.
        Dim newKey As Boolean
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        ' bExternalTrans is True when the caller supplied Trans. In that case Salva begins, commits, rolls
        ' back and releases nothing. Trans is ByVal, so setting it to Nothing below does not touch
        ' the caller's variable.
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                ' obj.CurrentDB picks the database only when Salva opens its own connection. With
                ' a caller's Trans, the row goes to whatever database that connection points to.
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format( _
                    ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            Conn = Trans.Connection
        End If

        Try
            ' BeginTransaction runs inside the Try, so a failure here also reaches the Catch
            ' blocks, where Trans is still Nothing and no rollback is tried.
            If Not bExternalTrans Then
                Trans = Conn.BeginTransaction
            End If

            Using sqlComm As New SqlClient.SqlCommand

                sqlComm.Connection = Conn
                ' Transaction is always set here, since by now Trans holds either the caller's
                ' transaction or the one just begun.
                sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)

                sb = New System.Text.StringBuilder
                With sqlComm
                    ' Read case by case: no key inserts, a key with SaveAs inserts a copy, and a
                    ' key without SaveAs updates. newKey starts True for both inserts, so that the
                    ' identity value can be read back after the INSERT.
                    If obj._CodEvento Is Nothing Or (obj.SaveAs And obj._CodEvento IsNot Nothing) Then
                        newKey = True
                        'INSERT
                        sb.Append("INSERT INTO EVENTOS( ")
                        sb.Append(Chr(9) & "COD_DECISAO ")
                        sb.Append(Chr(9) & ",COD_EQUIPE ")
                        sb.Append(Chr(9) & ",COD_USUARIO ")
                        sb.Append(Chr(9) & ",COMBUSTIVEL ")
                        sb.Append(Chr(9) & ",CONFIRMADO ")
                        sb.Append(Chr(9) & ",DATAHORA ")
                        sb.Append(Chr(9) & ",DESCRICAO ")
                        sb.Append(Chr(9) & ",ERRO_RECEBIDO ")
                        sb.Append(Chr(9) & ",EVENTO ")
                        sb.Append(Chr(9) & ",ODOMETRO ")
                        sb.Append(Chr(9) & ",ORIGEM_EVENTO ")
                        sb.Append(Chr(9) & ",DATAHORA_BANCO ")
                        sb.Append(Chr(9) & ",DATAHORA_ENVIO_SMARTPHONE ")
                        sb.Append(Chr(9) & ",METODO_ENVIO_SMARTPHONE ")
                        sb.Append(Chr(9) & ",SUCESSO_ENVIO_SMARTPHONE ")
                        sb.Append(Chr(9) & ",DATAHORA_RECEBIMENTO_SMARTPHONE ")
                        sb.Append(Chr(9) & ",SITUACAO_EQUIPE ")
                        sb.Append(") VALUES ( ")
                        sb.Append(Chr(9) & "@COD_DECISAO ")
                        sb.Append(Chr(9) & ",@COD_EQUIPE ")
                        sb.Append(Chr(9) & ",@COD_USUARIO ")
                        sb.Append(Chr(9) & ",@COMBUSTIVEL ")
                        sb.Append(Chr(9) & ",@CONFIRMADO ")
                        sb.Append(Chr(9) & ",@DATAHORA ")
                        sb.Append(Chr(9) & ",@DESCRICAO ")
                        sb.Append(Chr(9) & ",@ERRO_RECEBIDO ")
                        sb.Append(Chr(9) & ",@EVENTO ")
                        sb.Append(Chr(9) & ",@ODOMETRO ")
                        sb.Append(Chr(9) & ",@ORIGEM_EVENTO ")
                        sb.Append(Chr(9) & ",@DATAHORA_BANCO ")
                        sb.Append(Chr(9) & ",@DATAHORA_ENVIO_SMARTPHONE ")
                        sb.Append(Chr(9) & ",@METODO_ENVIO_SMARTPHONE ")
                        sb.Append(Chr(9) & ",@SUCESSO_ENVIO_SMARTPHONE ")
                        sb.Append(Chr(9) & ",@DATAHORA_RECEBIMENTO_SMARTPHONE ")
                        sb.Append(Chr(9) & ",@SITUACAO_EQUIPE ")
                        sb.Append(") ")

                        If obj.SaveAs AndAlso obj._CodEvento IsNot Nothing Then
                            ' With SaveAs and a key the key comes from the object, so no identity
                            ' value is read back after the insert. With no key SaveAs stays a
                            ' plain insert.
                            newKey = False
                            ' The Replace calls put COD_EVENTO into both lists right after
                            ' COD_EQUIPE, so column and value positions stay aligned. This works
                            ' because ,COD_EQUIPE occurs once, in the column list, and
                            ' ,@COD_EQUIPE occurs once, in VALUES.
                            sb.Replace(",COD_EQUIPE", ",COD_EQUIPE ,COD_EVENTO ")
                            sb.Replace(",@COD_EQUIPE", ",@COD_EQUIPE ,@COD_EVENTO ")
                        End If
                    Else
                        'UPDATE
                        sb.Append("UPDATE EVENTOS SET ")
                        sb.Append(Chr(9) & "COD_DECISAO = @COD_DECISAO ")
                        sb.Append(Chr(9) & ",COD_EQUIPE = @COD_EQUIPE ")
                        sb.Append(Chr(9) & ",COD_USUARIO = @COD_USUARIO ")
                        sb.Append(Chr(9) & ",COMBUSTIVEL = @COMBUSTIVEL ")
                        sb.Append(Chr(9) & ",CONFIRMADO = @CONFIRMADO ")
                        sb.Append(Chr(9) & ",DATAHORA = @DATAHORA ")
                        sb.Append(Chr(9) & ",DESCRICAO = @DESCRICAO ")
                        sb.Append(Chr(9) & ",ERRO_RECEBIDO = @ERRO_RECEBIDO ")
                        sb.Append(Chr(9) & ",EVENTO = @EVENTO ")
                        sb.Append(Chr(9) & ",ODOMETRO = @ODOMETRO ")
                        sb.Append(Chr(9) & ",ORIGEM_EVENTO = @ORIGEM_EVENTO ")
                        sb.Append(Chr(9) & ",DATAHORA_BANCO = @DATAHORA_BANCO ")
                        sb.Append(Chr(9) & ",DATAHORA_ENVIO_SMARTPHONE = @DATAHORA_ENVIO_SMARTPHONE ")
                        sb.Append(Chr(9) & ",METODO_ENVIO_SMARTPHONE = @METODO_ENVIO_SMARTPHONE ")
                        sb.Append(Chr(9) & ",SUCESSO_ENVIO_SMARTPHONE = @SUCESSO_ENVIO_SMARTPHONE ")
                        sb.Append(Chr(9) & ",DATAHORA_RECEBIMENTO_SMARTPHONE = @DATAHORA_RECEBIMENTO_SMARTPHONE ")
                        sb.Append(Chr(9) & ",SITUACAO_EQUIPE = @SITUACAO_EQUIPE ")
                        sb.Append("WHERE" & Chr(9) & "COD_EVENTO = @COD_EVENTO ")
                        .Parameters.AddWithValue("@COD_EVENTO", obj._CodEvento.Value)
                        ' Optimistic concurrency. The UPDATE matches only while TSTAMP is
                        ' unchanged since the object was loaded. _Tstamp holds the INT cast that
                        ' SqlSelect returns, so the column is cast the same way here for the
                        ' comparison. _Tstamp must therefore come from a previous load or save
                        ' of this row.
                        sb.Append("AND" & Chr(9) & "CAST([TSTAMP] AS INT) = @TSTAMP ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' Only an explicit-key INSERT names @COD_EVENTO with SaveAs True, since
                    ' SaveAs never takes the UPDATE branch and splices the key in only when
                    ' _CodEvento is set.
                    If obj.SaveAs Then
                        If obj._CodEvento IsNot Nothing Then
                            .Parameters.AddWithValue("@COD_EVENTO", obj._CodEvento.Value)
                        End If
                    End If

                    ' Each nullable field goes through AddWithValue when set. When it is Nothing,
                    ' the parameter is added with an explicit SqlDbType and DBNull, because DBNull
                    ' alone gives SqlClient no column type. The same parameters serve the INSERT
                    ' and the UPDATE, since both texts use the same names.
                    If obj._CodDecisao IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_DECISAO", obj._CodDecisao.Value)
                    Else
                        .Parameters.Add("@COD_DECISAO", SqlDbType.Int)
                        .Parameters("@COD_DECISAO").Value = DBNull.Value
                    End If

                    If obj._CodEquipe IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_EQUIPE", obj._CodEquipe.Value)
                    Else
                        .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
                        .Parameters("@COD_EQUIPE").Value = DBNull.Value
                    End If

                    If obj._CodUsuario IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                        .Parameters("@COD_USUARIO").Value = DBNull.Value
                    End If

                    If obj._Combustivel IsNot Nothing Then
                        .Parameters.AddWithValue("@COMBUSTIVEL", obj._Combustivel.Value)
                    Else
                        .Parameters.Add("@COMBUSTIVEL", SqlDbType.Money)
                        .Parameters("@COMBUSTIVEL").Value = DBNull.Value
                    End If

                    If obj._Confirmado IsNot Nothing Then
                        .Parameters.AddWithValue("@CONFIRMADO", obj._Confirmado.Value)
                    Else
                        .Parameters.Add("@CONFIRMADO", SqlDbType.DateTime)
                        .Parameters("@CONFIRMADO").Value = DBNull.Value
                    End If

                    If obj._Datahora IsNot Nothing Then
                        .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
                    Else
                        .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                        .Parameters("@DATAHORA").Value = DBNull.Value
                    End If

                    ' Empty text and Nothing both take the Else branch under VB string comparison,
                    ' and both are written as NULL.
                    If obj._Descricao <> String.Empty Then
                        .Parameters.AddWithValue("@DESCRICAO", obj._Descricao)
                    Else
                        .Parameters.Add("@DESCRICAO", SqlDbType.VarChar)
                        .Parameters("@DESCRICAO").Value = DBNull.Value
                    End If

                    If obj._ErroRecebido IsNot Nothing Then
                        .Parameters.AddWithValue("@ERRO_RECEBIDO", obj._ErroRecebido.Value)
                    Else
                        .Parameters.Add("@ERRO_RECEBIDO", SqlDbType.Int)
                        .Parameters("@ERRO_RECEBIDO").Value = DBNull.Value
                    End If

                    If obj._Evento IsNot Nothing Then
                        .Parameters.AddWithValue("@EVENTO", obj._Evento.Value)
                    Else
                        .Parameters.Add("@EVENTO", SqlDbType.Int)
                        .Parameters("@EVENTO").Value = DBNull.Value
                    End If

                    If obj._Odometro IsNot Nothing Then
                        .Parameters.AddWithValue("@ODOMETRO", obj._Odometro.Value)
                    Else
                        .Parameters.Add("@ODOMETRO", SqlDbType.Int)
                        .Parameters("@ODOMETRO").Value = DBNull.Value
                    End If

                    If obj._OrigemEvento IsNot Nothing Then
                        .Parameters.AddWithValue("@ORIGEM_EVENTO", obj._OrigemEvento.Value)
                    Else
                        .Parameters.Add("@ORIGEM_EVENTO", SqlDbType.Int)
                        .Parameters("@ORIGEM_EVENTO").Value = DBNull.Value
                    End If

                    If obj._DatahoraBanco IsNot Nothing Then
                        .Parameters.AddWithValue("@DATAHORA_BANCO", obj._DatahoraBanco.Value)
                    Else
                        .Parameters.Add("@DATAHORA_BANCO", SqlDbType.DateTime)
                        .Parameters("@DATAHORA_BANCO").Value = DBNull.Value
                    End If

                    If obj._DatahoraEnvioSmartphone IsNot Nothing Then
                        .Parameters.AddWithValue("@DATAHORA_ENVIO_SMARTPHONE", obj._DatahoraEnvioSmartphone.Value)
                    Else
                        .Parameters.Add("@DATAHORA_ENVIO_SMARTPHONE", SqlDbType.DateTime)
                        .Parameters("@DATAHORA_ENVIO_SMARTPHONE").Value = DBNull.Value
                    End If

                    If obj._MetodoEnvioSmartphone IsNot Nothing Then
                        .Parameters.AddWithValue("@METODO_ENVIO_SMARTPHONE", obj._MetodoEnvioSmartphone.Value)
                    Else
                        .Parameters.Add("@METODO_ENVIO_SMARTPHONE", SqlDbType.Int)
                        .Parameters("@METODO_ENVIO_SMARTPHONE").Value = DBNull.Value
                    End If

                    If obj._SucessoEnvioSmartphone IsNot Nothing Then
                        .Parameters.AddWithValue("@SUCESSO_ENVIO_SMARTPHONE", obj._SucessoEnvioSmartphone.Value)
                    Else
                        .Parameters.Add("@SUCESSO_ENVIO_SMARTPHONE", SqlDbType.Bit)
                        .Parameters("@SUCESSO_ENVIO_SMARTPHONE").Value = DBNull.Value
                    End If

                    If obj._DatahoraRecebimentoSmartphone IsNot Nothing Then
                        .Parameters.AddWithValue("@DATAHORA_RECEBIMENTO_SMARTPHONE", obj._DatahoraRecebimentoSmartphone.Value)
                    Else
                        .Parameters.Add("@DATAHORA_RECEBIMENTO_SMARTPHONE", SqlDbType.DateTime)
                        .Parameters("@DATAHORA_RECEBIMENTO_SMARTPHONE").Value = DBNull.Value
                    End If

                    If obj._SituacaoEquipe IsNot Nothing Then
                        .Parameters.AddWithValue("@SITUACAO_EQUIPE", obj._SituacaoEquipe.Value)
                    Else
                        .Parameters.Add("@SITUACAO_EQUIPE", SqlDbType.Int)
                        .Parameters("@SITUACAO_EQUIPE").Value = DBNull.Value
                    End If

                    .CommandText = sb.ToString()
                    ' Zero affected rows means the UPDATE found no row with this key and this
                    ' TSTAMP, because the row is gone or another save changed its stamp. The
                    ' WDadoAlteradoM message is prepared and an own transaction is rolled back.
                    ' GoTo leaves the Using and the Try, so the command is disposed and the
                    ' Finally block still runs before Termina rethrows.
                    If .ExecuteNonQuery() = 0 Then
                        myException = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), _
                            ML.Valor("TabEVENTOSSingular")))

                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If

                        GoTo Termina
                    End If
                End With

                ' The identity read runs on the same command, connection and transaction right
                ' after the INSERT. Parameters.Clear removes the INSERT's parameters, so the bare
                ' SELECT @@IDENTITY carries none; CInt converts the numeric value returned by
                ' ExecuteScalar.
                If newKey Then
                    sqlComm.Parameters.Clear()
                    sqlComm.CommandText = "SELECT @@IDENTITY"
                    obj._CodEvento = CInt(sqlComm.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    ' Runs after updates and after key-assigning inserts alike. By now _CodEvento
                    ' is set in both cases: the update path needs it to run, and the insert path
                    ' has just read it back.
                    sqlComm.Parameters.Clear()
                    sqlComm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM EVENTOS WHERE COD_EVENTO = @COD_EVENTO"
                    sqlComm.Parameters.AddWithValue("@COD_EVENTO", obj._CodEvento.Value)
                    obj._Tstamp = CInt(sqlComm.ExecuteScalar())
                End If
            End Using

            ' Only a transaction begun here is committed. A caller's Trans stays open, so the
            ' caller decides whether this write becomes permanent.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' SqlException is handled separately so that a duplicate key can be told apart from
            ' other write failures by its error Number. Both paths roll back an own transaction
            ' and rethrow, keeping the original exception as InnerException.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then 'Violação de chave primária ou unicidade
                myException = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), _
                                                                     ML.Valor("TabEVENTOSSingular"), _
                                                                     String.Empty), _
                                                       ex)
            Else
                myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' Connection is checked first because an SqlTransaction already ended by the
                ' server reports Nothing there, and calling Rollback on it would throw and hide
                ' myException.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw myException
        Catch ex As Exception
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                ML.Valor("TabEVENTOSSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw myException
        Finally
            ' After any failure of a key-assigning insert without SaveAs, the key and stamp read
            ' back are cleared, so obj looks unsaved again and a retry inserts rather than
            ' updating a row that may not exist. This runs whether or not the transaction belongs
            ' to the caller, and also on the GoTo path, where myException is already set.
            If newKey AndAlso Not obj.SaveAs AndAlso myException IsNot Nothing Then obj._CodEvento = Nothing : obj._Tstamp = Nothing
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(Conn)
            End If
        End Try

' Reached either by falling through after success, with myException Nothing, or by the GoTo
' carrying the zero-row message; the Catch blocks throw before getting here.
Termina:

        If Not myException Is Nothing Then Throw myException

    End Sub

    ''' <summary>
    ''' Remove o objeto e seus relacionamentos do banco de dados.
    ''' </summary>
    ''' <param name="obj">Objeto a ser removido.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada 
    ''' para carga do objeto não participará de transação alguma.</param>
    Public Shared Sub Remove(ByRef obj As BOEvento, Optional ByVal Trans As Object = Nothing)
        ' Deletes the row whose COD_EVENTO is obj._CodEvento, inside its own transaction or the
        ' caller's; obj itself is left unchanged. A Nothing _CodEvento makes .Value throw inside
        ' the Try, and that is reported as a removal error. The DELETE checks neither TSTAMP nor
        ' the affected row count, so a key with no row completes without error.
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Conn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            Conn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                Trans = Conn.BeginTransaction
            End If
            Using sqlComm As New SqlClient.SqlCommand
                sqlComm.Connection = Conn
                sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                With sqlComm
                    sb = New System.Text.StringBuilder
                    sb.Append("DELETE FROM EVENTOS ")
                    sb.Append("WHERE" & Chr(9) & "COD_EVENTO = @COD_EVENTO ")
                    .Parameters.AddWithValue("@COD_EVENTO", obj._CodEvento.Value)
                    .CommandText = sb.ToString()
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            ' SQL_POSSUI_DEPENDENCIAS marks a delete blocked by rows that reference this one, and
            ' it gets its own message. Unlike in Salva, the Catch blocks only record myException;
            ' the connection release and the rethrow happen after the Try.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then 'Foreign Key conflict
                myException = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            Else
                myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                ML.Valor("TabEVENTOSSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(Conn)
        End If
        If Not myException Is Nothing Then Throw myException
    End Sub


    ''' <summary>
    ''' Carrega uma coleção de Eventos e os retorna encapsulados em objetos.
    ''' </summary>
    ''' <param name="Filtro">Filtros que compõem a cláusula WHERE.</param>
    ''' <param name="nMaxReg">O número máximo de registros a serem carregados.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada
    ''' para carga do objeto não participará de transação alguma.</param>
    ''' <returns>Array de objetos Evento com os registros satisfeitos pelos parâmetros da pesquisa.</returns>
    Public Overloads Shared Function CarregaArray( _
        ByVal Filtro As FiltroEvento, _
        Optional ByVal nMaxReg As Integer = 0, _
        Optional ByVal Trans As Object = Nothing, _
        Optional ByVal UseDB As eDatabases = eDatabases.Producao _
    ) As BOEvento()
        ' Returns each row matching Filtro as a new BOEvento filled by CarregaDR, in the order the
        ' reader delivers them. A Nothing Filtro loads every row, and no match gives a zero-length
        ' array.
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        Dim myArray As New System.Collections.ArrayList
        Dim myObj As BOEvento

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using sqlComm As New SqlClient.SqlCommand()

                ' prepara a consulta
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect)

                ' The TOP replacement must stay before MontaFiltros: placed after it, Replace
                ' would also rewrite the SELECT keywords of the filter subqueries. With no ORDER
                ' BY, which nMaxReg rows are kept is left to the server.
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sb, sqlComm, bWhere)

                sqlComm.CommandText = sb.ToString()
                sqlComm.Connection = Conn

                If Not Trans Is Nothing Then
                    sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                DR = sqlComm.ExecuteReader()
                Do While (DR.Read())
                    myObj = New BOEvento
                    CarregaDR(DR, myObj)
                    myArray.Add(myObj)
                Loop
                DR.Close()
                DR = Nothing

            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabEVENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not myException Is Nothing Then Throw myException

        Return DirectCast(myArray.ToArray(GetType(BOEvento)), BOEvento())
    End Function

    ''' <summary>
    ''' Carrega uma coleção de Eventos e retorna os códigos de decisão em um Array de inteiros.
    ''' </summary>
    ''' <param name="Filtro">Filtros que compõem a cláusula WHERE.</param>
    ''' <param name="nMaxReg">O número máximo de registros a serem carregados.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada
    ''' para carga do objeto não participará de transação alguma.</param>
    ''' <returns>Array de inteiros com os códigos dos registros satisfeitos pelos parâmetros da pesquisa.</returns>
    Public Overloads Shared Function CarregaArrayCodDecisao(ByVal Filtro As FiltroEvento, Optional ByVal nMaxReg As Integer = 0, _
        Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer()
        ' Returns the COD_DECISAO of each matching event, so a decision with several events
        ' appears once per event, and duplicates are kept. FROM EVENTOS P keeps the alias that
        ' MontaFiltros needs.
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        Dim myArray As New System.Collections.ArrayList

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using sqlComm As New SqlClient.SqlCommand()

                ' prepara a consulta
                sb = New System.Text.StringBuilder
                sb.Append("SELECT COD_DECISAO ")
                sb.Append("FROM EVENTOS P ")

                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sb, sqlComm, bWhere)

                sqlComm.CommandText = sb.ToString()
                sqlComm.Connection = Conn

                If Not Trans Is Nothing Then
                    sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                DR = sqlComm.ExecuteReader()

                Do While (DR.Read())
                    ' Rows with a NULL COD_DECISAO are skipped because ToArray(GetType(Integer))
                    ' at the end cannot hold DBNull. nMaxReg therefore limits the rows read, and
                    ' the array can come back shorter than that.
                    If DR.IsDBNull(0) Then Continue Do
                    myArray.Add(DR(0))
                Loop
                DR.Close()
                DR = Nothing

            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEVENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not myException Is Nothing Then Throw myException

        Return DirectCast(myArray.ToArray(GetType(Integer)), Integer())
    End Function

    ''' <summary>
    ''' Carrega uma coleção de Eventos e retorna seus códigos em um Array de inteiros.
    ''' </summary>
    ''' <param name="Filtro">Filtros que compõem a cláusula WHERE.</param>
    ''' <param name="nMaxReg">O número máximo de registros a serem carregados.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada
    ''' para carga do objeto não participará de transação alguma.</param>
    ''' <returns>Array de inteiros com os códigos dos registros satisfeitos pelos parâmetros da pesquisa.</returns>
    Public Overloads Shared Function CarregaArrayCod(ByVal Filtro As FiltroEvento, Optional ByVal nMaxReg As Integer = 0,
    Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer()
        ' Same key query as CarregaArrayCodigos, but the rows are chosen by MontaFiltros from
        ' Filtro instead of by a key list. A Nothing Filtro returns all keys, up to nMaxReg when
        ' it is above zero.
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        Dim myArray As New System.Collections.ArrayList

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                    ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using sqlComm As New SqlClient.SqlCommand()

                ' prepara a consulta
                sb = New System.Text.StringBuilder
                sb.Append("SELECT COD_EVENTO ")
                sb.Append("FROM EVENTOS P ")

                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sb, sqlComm, bWhere)
                sqlComm.CommandText = sb.ToString()
                sqlComm.Connection = Conn

                If Not Trans Is Nothing Then
                    sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                DR = sqlComm.ExecuteReader()

                Do While (DR.Read())
                    myArray.Add(DR(0))
                Loop
                DR.Close()
                DR = Nothing

            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(DR)
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEVENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not myException Is Nothing Then Throw myException

        Return DirectCast(myArray.ToArray(GetType(Integer)), Integer())

    End Function


#Region "DATATABLE"

    ''' <summary>
    ''' Carrega uma coleção de Eventos encapsulados em objetos DataTable, contendo todas as informações relevantes da classe.
    ''' </summary>
    ''' <param name="Filtro">Filtros que compõem a cláusula WHERE.</param>
    ''' <param name="nMaxReg">O número máximo de registros a serem carregados.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada
    ''' para carga do objeto não participará de transação alguma.</param>
    ''' <returns>DataTable com os registros satisfeitos pelos parâmetros da pesquisa.</returns>
    Public Overloads Shared Function CarregaDT(ByVal Filtro As FiltroEvento, Optional ByVal nMaxReg As Integer = 0, _
        Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As System.Data.DataTable
        ' Returns a DataTable of matching events joined with their user, team and team type, one
        ' row per event. The inner joins drop events whose COD_USUARIO or COD_EQUIPE has no match,
        ' and those whose team has no matching type. The left join keeps users with no PESSOAS
        ' row, whose USUARIO column then falls back to LOGIN.
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing

        Dim bWhere As Boolean = False
        Dim myDT As New System.Data.DataTable

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using sqlComm As New SqlClient.SqlCommand

                ' prepara a consulta
                sb = New System.Text.StringBuilder

                ' TOP is written directly after SELECT here instead of by Replace, so the filter
                ' subqueries added later are untouched. nMaxReg of 0 or below means no limit.
                sb.Append("SELECT" & Chr(9))
                If nMaxReg > 0 Then

                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)

                End If
                sb.Append("P.COD_EVENTO, ")
                sb.Append("P.EVENTO, ")
                sb.Append("P.DATAHORA, ")
                sb.Append("P.DESCRICAO, ")
                sb.Append("P.ODOMETRO, ")
                sb.Append("P.COMBUSTIVEL, ")
                sb.Append("P.ORIGEM_EVENTO, ")
                sb.Append("P.DATAHORA_BANCO, ")
                sb.Append("P.DATAHORA_ENVIO_SMARTPHONE, ")
                sb.Append("P.METODO_ENVIO_SMARTPHONE, ")
                sb.Append("P.SUCESSO_ENVIO_SMARTPHONE, ")
                sb.Append("P.DATAHORA_RECEBIMENTO_SMARTPHONE, ")
                sb.Append("ISNULL(P1.NOME,U.LOGIN) AS USUARIO, ")
                sb.Append("E.NOME AS EQUIPE, ")
                sb.Append("P.SITUACAO_EQUIPE AS SITUACAO_EQUIPE, ")
                sb.Append("TE.NOME AS TIPO, ")
                sb.Append("E.COD_EQUIPE, ")
                sb.Append("P.COD_DECISAO, ")
                sb.Append("TE.AMBULATORIAL ")
                sb.Append("FROM" & Chr(9) & "EVENTOS P WITH(NOLOCK) ")
                sb.Append("     INNER JOIN USUARIOS U  WITH (NOLOCK)     ON P.COD_USUARIO = U.COD_USUARIO ")
                sb.Append("     LEFT OUTER JOIN PESSOAS P1  WITH (NOLOCK)     ON U.COD_PESSOA = P1.COD_PESSOA ")
                sb.Append("     INNER JOIN EQUIPES E WITH (NOLOCK) ON P.COD_EQUIPE = E.COD_EQUIPE ")
                sb.Append("     INNER JOIN TIPOS_EQUIPES TE   WITH (NOLOCK)    ON E.COD_TIPO_EQUIPE = TE.COD_TIPO_EQUIPE ")

                MontaFiltros(Filtro, sb, sqlComm, bWhere)

                ' ORDER BY 3,2 sorts by position in the select list: column 3 is P.DATAHORA and
                ' column 2 is P.EVENTO, so events come in time order with ties broken by EVENTO.
                ' Adding or moving a column ahead of them changes the sort.
                sb.Append(" ORDER BY 3,2 ")

                sqlComm.CommandText = sb.ToString()
                sqlComm.Connection = Conn

                If Not Trans Is Nothing Then
                    sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                myDT = New DataTable

                ' The adapter fills myDT from the command. Fill opens the connection only if it is
                ' closed, and then closes it again, so the connection is left in the state it was
                ' in.
                Dim daTabela As New SqlClient.SqlDataAdapter(sqlComm)
                daTabela.Fill(myDT)
                daTabela.Dispose()

            End Using
        Catch ex As Exception
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabEVENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not myException Is Nothing Then Throw myException

        Return myDT
    End Function

    ''' <summary>
    ''' Carrega uma coleção de Eventos encapsulados em objetos DataTable, contendo todas as informações relevantes da classe.
    ''' </summary>
    ''' <param name="Filtro">Filtros que compõem a cláusula WHERE.</param>
    ''' <param name="nMaxReg">O número máximo de registros a serem carregados.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada
    ''' para carga do objeto não participará de transação alguma.</param>
    ''' <returns>DataTable com os registros satisfeitos pelos parâmetros da pesquisa.</returns>
    Public Overloads Shared Function ConsultaEventos(ByVal Filtro As FiltroEvento, Optional ByVal nMaxReg As Integer = 0, _
        Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As System.Data.DataTable
        ' Returns the same joined rows as CarregaDT, but with USUARIO moved to the fifth column
        ' and with no ORDER BY, so rows arrive in whatever order the server produces. Here only
        ' EVENTOS and EQUIPES carry the NOLOCK hint.
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing

        Dim bWhere As Boolean = False
        Dim myDT As New System.Data.DataTable

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using sqlComm As New SqlClient.SqlCommand

                ' prepara a consulta
                sb = New System.Text.StringBuilder
                sb.Append("SELECT" & Chr(9))
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("P.COD_EVENTO, ")
                sb.Append("P.EVENTO, ")
                sb.Append("P.DATAHORA, ")
                sb.Append("P.DESCRICAO, ")
                sb.Append("ISNULL(P1.NOME,U.LOGIN) AS USUARIO, ")
                sb.Append("P.ODOMETRO, ")
                sb.Append("P.COMBUSTIVEL, ")
                sb.Append("P.ORIGEM_EVENTO, ")
                sb.Append("P.DATAHORA_BANCO, ")
                sb.Append("P.DATAHORA_ENVIO_SMARTPHONE, ")
                sb.Append("P.METODO_ENVIO_SMARTPHONE, ")
                sb.Append("P.SUCESSO_ENVIO_SMARTPHONE, ")
                sb.Append("P.DATAHORA_RECEBIMENTO_SMARTPHONE, ")
                sb.Append("E.NOME AS EQUIPE, ")
                sb.Append("P.SITUACAO_EQUIPE AS SITUACAO_EQUIPE, ")
                sb.Append("TE.NOME AS TIPO, ")
                sb.Append("E.COD_EQUIPE, ")
                sb.Append("P.COD_DECISAO, ")
                sb.Append(" TE.AMBULATORIAL ")
                sb.Append("FROM" & Chr(9) & "EVENTOS P WITH(NOLOCK) ")
                sb.Append("     INNER JOIN USUARIOS U      ON P.COD_USUARIO = U.COD_USUARIO ")
                sb.Append("     LEFT OUTER JOIN PESSOAS P1      ON U.COD_PESSOA = P1.COD_PESSOA ")
                sb.Append("     INNER JOIN EQUIPES E WITH(NOLOCK) ON P.COD_EQUIPE = E.COD_EQUIPE ")
                sb.Append("     INNER JOIN TIPOS_EQUIPES TE      ON E.COD_TIPO_EQUIPE = TE.COD_TIPO_EQUIPE ")

                MontaFiltros(Filtro, sb, sqlComm, bWhere)

                sqlComm.CommandText = sb.ToString()
                sqlComm.Connection = Conn

                If Not Trans Is Nothing Then
                    sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                myDT = New DataTable

                Dim daTabela As New SqlClient.SqlDataAdapter(sqlComm)
                daTabela.Fill(myDT)
                daTabela.Dispose()

            End Using

        Catch ex As Exception
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabEVENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not myException Is Nothing Then Throw myException

        Return myDT
    End Function

    ''' <summary>
    ''' Carrega uma coleção de Eventos encapsulados em objetos DataTable, contendo todas as informações relevantes da classe.
    ''' </summary>
    ''' <param name="Filtro">Filtros que compõem a cláusula WHERE.</param>
    ''' <param name="nMaxReg">O número máximo de registros a serem carregados.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada
    ''' para carga do objeto não participará de transação alguma.</param>
    ''' <param name="Status">Indica 0 para hoje e 1 para este mês</param>
    ''' <returns>DataTable com os registros satisfeitos pelos parâmetros da pesquisa.</returns>
    Public Overloads Shared Function ConsultaIndicadores(ByVal Status As Integer, ByVal Filtro As FiltroEquipe, Optional ByVal nMaxReg As Integer = 0,
    Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing
        Dim myDT As New System.Data.DataTable
        ' basdt fixes the target to the DataWarehouse database, and no parameter changes it. A
        ' caller's Trans instead uses whatever database its connection points to.
        Dim basdt As eDatabases = eDatabases.DataWarehouse

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(basdt)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabEVENTOSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using sqlComm As New SqlClient.SqlCommand

                ' prepara a consulta
                sb = New System.Text.StringBuilder

                ' Status 0 keeps the events of the server's current day, Status 1 those of its current month.
                Select Case Status
                    ' Both Status values share one query: rows with EVENTO 4 are counted per team
                    ' type name, giving the columns TIPO and EQUIPES. Any other Status leaves the
                    ' command text empty, so Fill fails and the method throws the load error. When
                    ' nMaxReg is above zero, the Replace below finds only this one SELECT and
                    ' limits the number of type rows.
                    Case 0, 1
                        sb.Append(" SELECT  TE.NOME AS TIPO,  COUNT(*) AS EQUIPES ")
                        sb.Append(" FROM EVENTOS EV ")
                        sb.Append(" INNER JOIN EQUIPES EQ ON EQ.COD_EQUIPE = EV.COD_EQUIPE ")
                        sb.Append(" INNER JOIN TIPOS_EQUIPES TE ON TE.COD_TIPO_EQUIPE = EQ.COD_TIPO_EQUIPE  ")
                        sb.Append(" WHERE(EV.EVENTO = 4) ")
                        ' Style 103 formats a date as dd/mm/yyyy. Status 0 keeps the events of the server's current day.
                        If Status = 0 Then
                            sb.Append(" AND CONVERT (VARCHAR (10), EV.DATAHORA, 103) = CONVERT (VARCHAR (10),  GETDATE(), 103) ")
                        Else
                            ' Characters 4 to 10 are mm/yyyy. This keeps events in the server's current month and year.
                            ' COUNT(*) counts event rows per team type name, so a team with several
                            ' such events adds several to its type.
                            sb.Append(" AND SUBSTRING (CONVERT (VARCHAR (10), EV.DATAHORA, 103), 4, 7) = SUBSTRING (CONVERT (VARCHAR (10),  GETDATE(), 103), 4, 7) ")
                        End If
                        sb.Append(" GROUP BY TE.NOME ")
                End Select
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                sqlComm.CommandText = sb.ToString()
                sqlComm.Connection = Conn

                If Not Trans Is Nothing Then
                    sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                myDT = New DataTable

                Dim daTabela As New SqlClient.SqlDataAdapter(sqlComm)
                daTabela.Fill(myDT)
                daTabela.Dispose()

            End Using
        Catch ex As Exception
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabEVENTOSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not myException Is Nothing Then Throw myException

        Return myDT
    End Function

    ''' <summary>
    ''' Carrega uma coleção de sucessos e erros encapsulados em objetos DataTable por código de equipe.
    ''' </summary>
    ''' <param name="Filtro">Filtros que compõem a cláusula WHERE.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada
    ''' para carga do objeto não participará de transação alguma.</param>
    ''' <returns>DataTable com os registros satisfeitos pelos parâmetros da pesquisa.</returns>
    Public Overloads Shared Function ConsultaSucessoErrosPorEquipe(ByVal Filtro As FiltroEvento, _
        Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As System.Data.DataTable
        ' Groups the filtered events by COD_EQUIPE and splits them by ERRO_RECEBIDO. Rows equal to
        ' 2147483647 count as ERROS, and all others, including a NULL ERRO_RECEBIDO, count as
        ' SUCESSOS, since a CASE test on NULL falls to ELSE. For a team with values NULL, 0 and
        ' 2147483647, SUCESSOS is 2 and ERROS is 1. ULTIMO_SUCESSO and ULTIMO_ERRO are the latest
        ' DATAHORA in each group, or NULL when the group has no rows.
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing

        Dim bWhere As Boolean = False
        Dim myDT As New System.Data.DataTable

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using sqlComm As New SqlClient.SqlCommand

                ' prepara a consulta
                sb = New System.Text.StringBuilder
                sb.AppendLine("SELECT P.COD_EQUIPE, ")
                sb.AppendLine("	COUNT( CASE WHEN ERRO_RECEBIDO = 2147483647 THEN NULL ELSE 1 END) AS SUCESSOS, ")
                sb.AppendLine("	COUNT( CASE WHEN ERRO_RECEBIDO = 2147483647 THEN 1 ELSE NULL END) AS ERROS, ")
                sb.AppendLine("	MAX( CASE WHEN ERRO_RECEBIDO = 2147483647 THEN NULL ELSE DATAHORA END) AS ULTIMO_SUCESSO, ")
                sb.AppendLine("	MAX( CASE WHEN ERRO_RECEBIDO = 2147483647 THEN DATAHORA ELSE NULL END) AS ULTIMO_ERRO ")
                ' READPAST skips rows locked by other transactions instead of waiting for them, so
                ' locked events are left out of the counts. AppendLine ends each line, so the
                ' filter text that MontaFiltros appends starts on a line of its own.
                sb.AppendLine("FROM EVENTOS P WITH (READPAST) ")

                MontaFiltros(Filtro, sb, sqlComm, bWhere)

                ' GROUP BY has to follow the WHERE written by MontaFiltros, so filters apply to
                ' single events before they are grouped.
                sb.Append(" GROUP BY P.COD_EQUIPE ")

                sqlComm.CommandText = sb.ToString()
                sqlComm.Connection = Conn

                If Not Trans Is Nothing Then
                    sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                myDT = New DataTable

                Dim daTabela As New SqlClient.SqlDataAdapter(sqlComm)
                daTabela.Fill(myDT)
                daTabela.Dispose()

            End Using
        Catch ex As Exception
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabEVENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not myException Is Nothing Then Throw myException

        Return myDT
    End Function

    ''' <summary>
    ''' Carrega uma coleção de último elemento encapsulados em objetos DataTable por código de equipe.
    ''' </summary>
    ''' <param name="Filtro">Filtros que compõem a cláusula WHERE.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada
    ''' para carga do objeto não participará de transação alguma.</param>
    ''' <returns>DataTable com os registros satisfeitos pelos parâmetros da pesquisa.</returns>
    Public Overloads Shared Function ConsultaUltimoEventoPorEquipe(ByVal Filtro As FiltroEvento, _
        Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As System.Data.DataTable
        ' Returns one row per team present among the filtered events, with the latest DATAHORA as
        ' ULTIMO_EVENTO. Teams with no matching event are absent rather than NULL, and events with
        ' no team form one row whose COD_EQUIPE is NULL.
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing

        Dim bWhere As Boolean = False
        Dim myDT As New System.Data.DataTable

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _
                    ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using sqlComm As New SqlClient.SqlCommand

                ' prepara a consulta
                sb = New System.Text.StringBuilder
                sb.AppendLine("SELECT P.COD_EQUIPE, ")
                sb.AppendLine("	MAX( P.DATAHORA ) AS ULTIMO_EVENTO ")
                sb.AppendLine("FROM EVENTOS P WITH (READPAST) ")

                MontaFiltros(Filtro, sb, sqlComm, bWhere)

                sb.Append(" GROUP BY P.COD_EQUIPE ")

                sqlComm.CommandText = sb.ToString()
                sqlComm.Connection = Conn

                If Not Trans Is Nothing Then
                    sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                myDT = New DataTable

                Dim daTabela As New SqlClient.SqlDataAdapter(sqlComm)
                daTabela.Fill(myDT)
                daTabela.Dispose()

            End Using
        Catch ex As Exception
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), _
                ML.Valor("TabEVENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not myException Is Nothing Then Throw myException

        Return myDT
    End Function
    ''' <summary>
    ''' Carrega uma coleção de últimos eventos 1,6,19 e etc.. encapsulados em objetos DataTable por código de equipe.
    ''' </summary>
    ''' <param name="Filtro">Filtros que compõem a cláusula WHERE.</param>
    ''' <param name="Trans">Transação na qual o objeto se enquadra. O valor default com que o parâmetro é inicializado indica que a conexão utilizada
    ''' para carga do objeto não participará de transação alguma.</param>
    ''' <returns>DataTable com os registros satisfeitos pelos parâmetros da pesquisa.</returns>
    Public Overloads Shared Function ConsultaHorariosAlarmesPorEquipe(ByVal Filtro As FiltroEvento,
        Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As System.Data.DataTable
        ' For each team, takes the latest DATAHORA over different sets of EVENTO codes. Example: a
        ' team with EVENTO 1 at t1, 3 at t2 and 6 at t3, where t1 < t2 < t3, gets ULTIMO_DESLOCAR
        ' t1 and ULTIMO_NO_DESTINO t3. BALIZA_PARTIDA is t3, since codes 3 and 6 qualify;
        ' BALIZA_CHEGADA is t3, since only 6 qualifies; and BALIZA_DESTINO is t2, the latest of
        ' all but 6. A NULL EVENTO fails every test and adds to no column.
        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing

        Dim bWhere As Boolean = False
        Dim myDT As New System.Data.DataTable

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"),
                    ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using sqlComm As New SqlClient.SqlCommand

                ' prepara a consulta
                sb = New System.Text.StringBuilder
                sb.AppendLine("SELECT P.COD_EQUIPE, ")
                sb.AppendLine("	MAX( CASE WHEN EVENTO = 1 THEN DATAHORA ELSE NULL END) AS ULTIMO_DESLOCAR, ")
                sb.AppendLine("	MAX( CASE WHEN EVENTO = 6 THEN DATAHORA ELSE NULL END) AS ULTIMO_NO_DESTINO,")
                sb.AppendLine("	MAX( CASE WHEN EVENTO NOT IN (1,2,9,19) THEN DATAHORA ELSE NULL END) AS BALIZA_PARTIDA,")
                sb.AppendLine("	MAX( CASE WHEN EVENTO NOT IN (1,2,3,9,19) THEN DATAHORA ELSE NULL END) AS BALIZA_CHEGADA,")
                sb.AppendLine("	MAX( CASE WHEN EVENTO <> 6 THEN DATAHORA ELSE NULL END) AS BALIZA_DESTINO")
                sb.AppendLine("FROM EVENTOS P WITH (READPAST) ")

                MontaFiltros(Filtro, sb, sqlComm, bWhere)

                sb.Append(" GROUP BY P.COD_EQUIPE ")

                sqlComm.CommandText = sb.ToString()
                sqlComm.Connection = Conn

                If Not Trans Is Nothing Then
                    sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                myDT = New DataTable

                Dim daTabela As New SqlClient.SqlDataAdapter(sqlComm)
                daTabela.Fill(myDT)
                daTabela.Dispose()

            End Using
        Catch ex As Exception
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"),
                ML.Valor("TabEVENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not myException Is Nothing Then Throw myException

        Return myDT
    End Function

#End Region

    ''' <summary>
    ''' Returns how many teams have, as their latest event of the last day, one whose EVENTO is in
    ''' FiltroEventos. The derived table U finds each team's latest DATAHORA in that window over all
    ''' event codes, the join keeps the events at exactly that time, and the list filter is applied
    ''' after that. So a team whose latest event has another code is not counted, even if an earlier
    ''' event of that team matches.
    ''' </summary>
    Public Overloads Shared Function CarregaDTAdvertenciaEquipes(ByVal FiltroRegiao As Integer, _
                                                                 ByVal FiltroEventos As String, _
                                                                 Optional ByVal nMaxReg As Integer = 0, _
                                                                 Optional ByVal Trans As Object = Nothing, _
                                                                 Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Integer

        Dim Conn As SqlClient.SqlConnection = Nothing
        Dim sb As System.Text.StringBuilder
        Dim myException As ApplicationException = Nothing
        Dim NumeroAdvertencias As Integer = 0

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabEVENTOSSingular")), ex)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using sqlComm As New SqlClient.SqlCommand

                ' prepara a consulta
                sb = New System.Text.StringBuilder

                ' The inner query counts per EVENTO code and the outer SUM adds those counts. With
                ' no qualifying team there are no groups, SUM yields NULL, and ISNULL turns it
                ' into 0, so CInt below never sees DBNull. Example: FiltroEventos "1, 6", with
                ' teams whose latest events have codes 6, 3 and 1, gives groups 6:1 and 1:1 and
                ' returns 2. Two events of one team at the same latest DATAHORA are both counted.
                sb.Append(" SELECT ISNULL(SUM( CONTA ), CAST('0' AS INT)) ")

                sb.Append(" FROM ( ")
                sb.Append(" Select  ")
                sb.Append(" COUNT(*) AS CONTA ")
                sb.Append(" FROM EQUIPES EQ	 ")
                sb.Append(" INNER JOIN TIPOS_EQUIPES TE ON EQ.COD_TIPO_EQUIPE = TE.COD_TIPO_EQUIPE  ")
                sb.Append(" INNER JOIN EVENTOS EV ON EQ.COD_EQUIPE = EV.COD_EQUIPE      ")
                sb.Append(" INNER JOIN (SELECT E.COD_EQUIPE, MAX( E.DATAHORA) AS ULT_DATAHORA FROM EVENTOS E  ")
                ' BETWEEN includes both ends, so the window runs from one day before the server's
                ' current time up to that time; events stamped later than GETDATE() fall outside
                ' it.
                sb.Append(" WHERE E.DATAHORA between DATEADD(DAY,-1, getdate()) and getdate()	 ")
                sb.Append(" GROUP BY E.COD_EQUIPE )  ")
                sb.Append(" AS U ON U.COD_EQUIPE = EV.COD_EQUIPE AND U.ULT_DATAHORA = EV.DATAHORA 	 ")
                ' Only teams with SITUACAO 1 whose type has AMBULATORIAL and APOIO other than 1
                ' take part. A NULL in either type column fails the <> test and drops the team.
                sb.Append(" WHERE EQ.SITUACAO = 1 And TE.AMBULATORIAL <> 1 And TE.APOIO <> 1 ")

                ' A FiltroRegiao of 0 or below leaves the region out. Above 0, only teams whose
                ' base belongs to that region are counted.
                If FiltroRegiao > 0 Then
                    sb.Append(" AND EQ.COD_BASE IN ( SELECT COD_BASE FROM BASES WHERE COD_REGIAO = @FiltroRegiao )  ")
                    sqlComm.Parameters.AddWithValue("@FiltroRegiao", FiltroRegiao)
                End If

                ' FiltroEventos must hold at least one integer. ParametrosLista turns it into
                ' parameters, and an empty or Nothing string makes it throw; the Catch below
                ' reports that as a load error.
                sb.AppendFormat(" AND EV.EVENTO IN ({0})  ", ParametrosLista(FiltroEventos, "@FiltroEventos", sqlComm))

                sb.Append(" GROUP BY EV.EVENTO ")
                sb.Append(" ) X ")

                sqlComm.CommandText = sb.ToString()
                sqlComm.Connection = Conn

                If Not Trans Is Nothing Then
                    sqlComm.Transaction = DirectCast(Trans, SqlClient.SqlTransaction)
                End If

                ' ExecuteScalar reads the single value of the outer SELECT, which ISNULL
                ' guarantees is an integer.
                NumeroAdvertencias = CInt(sqlComm.ExecuteScalar())

            End Using
        Catch ex As Exception
            myException = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabEVENTOSSingular")), ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conn)

        If Not myException Is Nothing Then Throw myException

        Return NumeroAdvertencias

    End Function

#End Region

End Class
