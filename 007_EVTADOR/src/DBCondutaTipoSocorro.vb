' Loads, lists and saves rows of CONDUTAS_TIPOS_SOCORRO, a link table whose rows each pair a
' COD_CONDUTA with a COD_TS under their own key COD_CTS. Readers build their SQL from SqlSelect or
' their own SELECT, add conditions through MontaFiltros and copy each row into a
' BOCondutaTipoSocorro with CarregaDR. Every method takes an optional transaction: without one it
' opens and later releases its own connection, and with one it runs on the transaction's
' connection and leaves commit, rollback and release to the caller. SalvaListaCodConduta and
' SalvaListaCodTs compare the stored links with a desired list and call the business object's
' CarregaAK1, Remove and Salva inside one transaction.
Imports System.Text
Imports System.DBNull
Imports System.Data
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex

''' <summary>
''' Every member is Shared and keeps no state between calls; the object being read or written is
''' always passed in.
''' </summary>
Public Class DBCondutaTipoSocorro

#Region "Members"

    Friend BOCondutaTipoSocorro As Object
#End Region

#Region "Carrega Objeto"

    '/// <summary>
    '/// Carrega um Objeto BOCondutaTipoSocorro.
    '/// </summary>
    '/// <param name="obj">Objeto BOCondutaTipoSocorro a ser carregado</param>
    '/// <param name="CodCts">Código do BOCondutaTipoSocorro</param>
    '/// <param name="Trans">Transação juntamente com a qual deve ser executado este comando.</param>
    '/// <returns>Verdadeiro, se o objeto for encontrado; Falso,caso contrário.</returns>
    Public Shared Function Carrega(ByRef obj As BOCondutaTipoSocorro _
     , ByVal CodCts As Int32 _
     , Optional ByVal Trans As Object = Nothing _
    ) As Boolean

        ' Carrega finds one row by its key COD_CTS and copies it into obj.
        Dim SqlConn As SqlConnection = Nothing
        Dim sqlString As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bExists As Boolean = False

        ' With no transaction the connection comes from obj.CurrentDB, so obj must not be Nothing
        ' on this path.
        If System.Object.Equals(Trans, Nothing) Then
            Try
                SqlConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD") _
                    , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            ' Trans is late-bound; it must be a SqlTransaction, because its Connection is reused
            ' here and it is cast to SqlTransaction below.
            SqlConn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            sqlString = New StringBuilder
            sqlString.Append(SqlSelect())
            ' SqlSelect ends in a space and has no WHERE, so the key condition can be appended
            ' directly.
            sqlString.Append("WHERE  COD_CTS = @COD_CTS ")

            Using SqlCmd As New SqlCommand(sqlString.ToString, SqlConn)
                SqlCmd.Parameters.AddWithValue("@COD_CTS", CodCts)
                If (Not Trans Is Nothing) Then
                    SqlCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dr = SqlCmd.ExecuteReader
                ' Only the first row is read. When there is none the method returns False and
                ' leaves obj exactly as it was passed in.
                If dr.Read() Then
                    bExists = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
            End Using
        Catch e As Exception
            ' The error is kept rather than thrown so that the connection is released below before
            ' the exception reaches the caller.
            DBControl.FechaDataReader(dr)
            Ex = New ApplicationException(String.Format(ML.Valor( _
                "WErroDuranteCargaDa") _
                , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
        End Try

        ' Only a connection opened by this method is released; a caller's transaction connection
        ' stays open.
        If System.Object.Equals(Trans, Nothing) Then
            DBControl.ReleaseDBConnection(SqlConn)
        End If

        If Not Ex Is Nothing Then Throw Ex

        Return (bExists)

    End Function

#End Region

#Region "Carrega Array de Objetos"

    '/// <summary>
    '/// Carrega Array de objetos BOCondutaTipoSocorro, completamente preenchido.
    '/// </summary>
    '/// <param name="nMaxReg">Máximo de Registros a serem carregados.</param>
    '/// <param name="Trans">Transação juntamente com a qual deve ser executado este comando.</param>
    '/// <returns>Retorna um Array de objetos BOCondutaTipoSocorro.</returns>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroCondutaTipoSocorro _
     , Optional ByVal nMaxReg As Int32 = 0 _
     , Optional ByVal Trans As Object = Nothing _
    ) As BOCondutaTipoSocorro()

        ' CarregaArray returns every row that matches Filtro, up to nMaxReg of them, as new
        ' BOCondutaTipoSocorro objects.
        Dim SqlConn As SqlConnection = Nothing
        Dim sqlString As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim alT As New ArrayList
        Dim obj As BOCondutaTipoSocorro


        ' Unlike Carrega, this method has no object to ask for a database, so without a
        ' transaction it always connects to eDatabases.Producao.
        If System.Object.Equals(Trans, Nothing) Then
            Try
                SqlConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch e As Exception
                Throw New ApplicationException("Conduta/Tipo Socorro: " & _
                    "Erro durante a conexão com o banco de dados. ", e)
            End Try
        Else
            SqlConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using SqlCmd As New SqlCommand()
                sqlString = New StringBuilder
                sqlString.Append(SqlSelect())

                ' With a Nothing Filtro no WHERE is added and all rows are read.
                MontaFiltros(Filtro, sqlString, SqlCmd, bWhere)

                SqlCmd.CommandText = sqlString.ToString
                SqlCmd.Connection = SqlConn
                If (Not System.Object.Equals(Trans, Nothing)) Then
                    SqlCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dr = SqlCmd.ExecuteReader
                ' The limit is applied while reading, not in SQL. The count is tested before
                ' dr.Read, so with nMaxReg = 2 the third pass stops without consuming a row. Zero
                ' or a negative value reads every row.
                Do While (nMaxReg <= 0 OrElse alT.Count < nMaxReg) AndAlso dr.Read()
                    obj = New BOCondutaTipoSocorro()
                    CarregaDR(dr, obj)
                    alT.Add(obj)
                Loop

                dr.Close() : dr = Nothing
            End Using

        Catch e As Exception
            DBControl.FechaDataReader(dr)
            Ex = New ApplicationException("Erro durante a carga " & _
                "do array de Conduta - Tipo Socorro. ", e)
        End Try

        If System.Object.Equals(Trans, Nothing) Then
            DBControl.ReleaseDBConnection(SqlConn)
        End If

        If Not Ex Is Nothing Then Throw Ex

        ' When nothing matched, or the limit is zero rows, the result is an empty array, not
        ' Nothing.
        Return (CType(alT.ToArray(GetType(BOCondutaTipoSocorro)), BOCondutaTipoSocorro()))

    End Function

#End Region

#Region "Carrega Objeto de Chave Alternativa"

    '/// <summary>
    '/// Carrega um Objeto BOCondutaTipoSocorro.
    '/// </summary>
    '/// <param name="obj">Objeto BOCondutaTipoSocorro a ser carregado.</param>
    '/// <param name="CodConduta">Código do BOConduta.</param>
    '/// <param name="CodTs">Código do BOTipoSocorro.</param>
    '/// <param name="Trans">Transação juntamente com a qual este método deve ser executado.</param>
    Public Shared Function CarregaAK1(ByRef obj As BOCondutaTipoSocorro _
     , ByVal CodConduta As Nullable(Of Int32) _
     , ByVal CodTs As Nullable(Of Int32) _
     , Optional ByVal Trans As Object = Nothing _
    )

        Dim SqlConn As SqlConnection = Nothing
        Dim sqlString As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bExists As Boolean = False

        If System.Object.Equals(Trans, Nothing) Then
            Try
                SqlConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD") _
                    , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            SqlConn = CType(Trans.Connection, SqlConnection)
        End If
        ' CarregaAK1 looks up the one row for a (COD_CONDUTA, COD_TS) pair and returns whether it
        ' was found.
        Try
            Using SqlCmd As New SqlCommand
                sqlString = New StringBuilder
                sqlString.Append(SqlSelect())
                sqlString.Append("WHERE  COD_CONDUTA = @COD_CONDUTA ")
                ' Both Nullable arguments are read with .Value. Passing one without a value throws
                ' inside the Try, so it is reported as a load error and the connection is still
                ' released.
                SqlCmd.Parameters.AddWithValue("@COD_CONDUTA", CodConduta.Value)
                sqlString.Append("AND  COD_TS = @COD_TS ")
                SqlCmd.Parameters.AddWithValue("@COD_TS", CodTs.Value)

                SqlCmd.CommandText = sqlString.ToString
                SqlCmd.Connection = SqlConn
                If (Not System.Object.Equals(Trans, Nothing)) Then
                    SqlCmd.Transaction = CType(Trans, SqlTransaction)
                End If
                dr = SqlCmd.ExecuteReader
                ' As in Carrega, obj is filled only when a row exists.
                If dr.Read() Then
                    bExists = True
                    CarregaDR(dr, obj)
                End If

                dr.Close() : dr = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(dr)
            Ex = New ApplicationException(String.Format(ML.Valor( _
                "WErroDuranteCargaDa") _
                , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
        End Try

        If System.Object.Equals(Trans, Nothing) Then
            DBControl.ReleaseDBConnection(SqlConn)
        End If

        If Not Ex Is Nothing Then Throw Ex

        Return (bExists)

    End Function

#End Region

#Region "Carrega Lista de Chave Alternativa"

    '/// <summary>
    '/// Carrega um Objeto de Listagem ListBox com uma Lista de Objetos BOCondutaTipoSocorro.
    '/// </summary>
    '/// <param name="oList">Objeto de Listagem a ser carregado.</param>
    '/// <param name="nMaxReg">Máximo de Registros a serem carregados.</param>
    '/// <param name="Trans">Transação juntamente com a qual este método deve ser executado.</param>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object _
     , ByVal Filtro As FiltroCondutaTipoSocorro _
     , ByVal oExceptionList As Object _
     , Optional ByVal nMaxReg As Int32 = 0 _
     , Optional ByVal Trans As Object = Nothing _
     , Optional ByVal UseDB As eDatabases = eDatabases.Producao _
    )

        ' CarregaListaAK1Excecao fills oList with one ListItem per link, leaving out the COD_CTS
        ' values already present in oExceptionList.
        Dim SqlConn As SqlConnection = Nothing
        Dim sqlString As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False


        If System.Object.Equals(Trans, Nothing) Then
            Try
                SqlConn = DBControl.GetDBConnection(UseDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD") _
                    , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            SqlConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            Using SqlCmd As New SqlCommand
                sqlString = New StringBuilder
                sqlString.Append("SELECT	")
                ' Here nMaxReg becomes a SQL TOP clause; it is only added when it is positive, and
                ' it is formatted from an Int32, so only digits reach the text.
                If (nMaxReg > 0) Then sqlString.AppendFormat("TOP {0} ", nMaxReg.ToString)
                ' The display text joins the two codes: COD_CONDUTA 4 and COD_TS 12 give "4 - 12".
                ' COD_CTS is column 0 and becomes the item value.
                sqlString.Append("COD_CTS, CAST(COD_CONDUTA AS VARCHAR(11)) + ' - ' + CAST(COD_TS AS VARCHAR(11)) ")
                sqlString.Append("FROM	CONDUTAS_TIPOS_SOCORRO AS P ")

                MontaFiltros(Filtro, sqlString, SqlCmd, bWhere)

                ' oExceptionList is late-bound and must expose Items; an empty list adds no
                ' condition.
                If Not System.Object.Equals(oExceptionList, Nothing) _
                        AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sqlString.Append(" WHERE ")
                        bWhere = True
                    Else
                        sqlString.Append(" AND ")
                    End If
                    sqlString.Append(" COD_CTS NOT IN ( ")
                    Dim s As New StringBuilder
                    Dim nExc As Int32 = 0
                    ' Each excluded value gets its own numbered parameter, so three items produce
                    ' "COD_CTS NOT IN ( @CodCtsExc0,@CodCtsExc1,@CodCtsExc2 )".
                    For Each item As ListItem In oExceptionList.Items
                        If s.Length > 0 Then s.Append(",")
                        s.Append("@CodCtsExc" & nExc.ToString)
                        SqlCmd.Parameters.AddWithValue("@CodCtsExc" & nExc.ToString, item.Value)
                        nExc += 1
                    Next
                    sqlString.Append(s.ToString)
                    sqlString.Append(" ) ")
                End If

                ' Column 2 is the joined text, so rows sort as strings: "10 - 1" comes before "4 -
                ' 12".
                sqlString.Append("ORDER BY 2 ")

                SqlCmd.CommandText = sqlString.ToString
                SqlCmd.Connection = SqlConn
                If (Not System.Object.Equals(Trans, Nothing)) Then
                    SqlCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dr = SqlCmd.ExecuteReader
                ' The list is cleared only after the query has run. A failure in ExecuteReader
                ' leaves the old items, and a failure while reading leaves the items added so far.
                oList.Items.Clear()
                Do While dr.Read
                    oList.Items.Add(New ListItem(dr.Item(1), dr.Item(0)))
                Loop

                dr.Close() : dr = Nothing
            End Using


        Catch e As Exception
            DBControl.FechaDataReader(dr)
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF") _
                , ML.Valor("TabCONDUTAS_TIPOS_SOCORROPlural")), e)
        End Try

        If System.Object.Equals(Trans, Nothing) Then
            DBControl.ReleaseDBConnection(SqlConn)
        End If

        If Not Ex Is Nothing Then Throw Ex

    End Sub

#End Region

#Region "Carrega Lista de Chaves Estrangeiras"

    '/// <summary>
    '/// Carrega um Objeto de Listagem ListBox com uma Lista de Objetos BOTipoSocorro.
    '/// </summary>
    '/// <param name="oList">Objeto de Listagem a ser carregado.</param>
    '/// <param name="CodConduta">Código do BOConduta.</param>
    '/// <param name="nMaxReg">Máximo de Registros a serem carregados.</param>
    '/// <param name="Trans">Transação juntamente com a qual este método deve ser executado.</param>
    Public Shared Sub CarregaListaFKCodConduta(ByVal oList As Object _
     , ByVal CodConduta As Nullable(Of Int32) _
     , ByVal Dentro As Boolean _
     , ByVal Filtro As FiltroCondutaTipoSocorro _
     , Optional ByVal nMaxReg As Int32 = 0 _
     , Optional ByVal Trans As Object = Nothing _
     , Optional ByVal UseDB As eDatabases = eDatabases.Producao _
    )

        ' CarregaListaFKCodConduta lists TIPOS_SOCORRO rows (COD_TS, DESCRICAO) that are linked to
        ' CodConduta when Dentro is True, and those that are not linked when Dentro is False.
        Dim SqlConn As SqlConnection = Nothing
        Dim sqlString As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False


        If System.Object.Equals(Trans, Nothing) Then
            Try
                SqlConn = DBControl.GetDBConnection(UseDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD") _
                    , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            SqlConn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            Using SqlCmd As New SqlCommand
                sqlString = New StringBuilder
                sqlString.Append("SELECT	")
                If (nMaxReg > 0) Then sqlString.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sqlString.Append("P.COD_TS, P.DESCRICAO ")
                sqlString.Append("FROM	TIPOS_SOCORRO P ")
                ' Dentro True joins the link table and applies the COD_CONDUTA condition after the
                ' filters. Dentro False opens the WHERE here with a NOT IN subquery, so bWhere is
                ' set and every filter condition is appended with AND.
                If Dentro Then
                    sqlString.Append(" INNER JOIN CONDUTAS_TIPOS_SOCORRO F    ON P.COD_TS = F.COD_TS ")
                Else
                    sqlString.Append(" WHERE   P.COD_TS NOT IN ( ")
                    sqlString.Append("     SELECT  COD_TS ")
                    sqlString.Append("     FROM    CONDUTAS_TIPOS_SOCORRO ")
                    sqlString.Append("     WHERE   COD_CONDUTA = @CodConduta ")
                    sqlString.Append(" ) ")
                    SqlCmd.Parameters.AddWithValue("@CodConduta", CodConduta)
                    bWhere = True
                End If

                ' MontaFiltros writes its conditions against alias P, which here is TIPOS_SOCORRO.
                MontaFiltros(Filtro, sqlString, SqlCmd, bWhere)

                ' The join condition is added after the filters, so it takes WHERE only when no
                ' filter produced one.
                If Dentro Then
                    If bWhere = False Then
                        sqlString.Append(" WHERE ")
                        bWhere = True
                    Else
                        sqlString.Append(" AND ")
                    End If
                    sqlString.Append("	F.COD_CONDUTA = @CodConduta ")
                    SqlCmd.Parameters.AddWithValue("@CodConduta", CodConduta)
                End If

                ' Rows are ordered by the description column.
                sqlString.Append("ORDER BY 2 ")

                SqlCmd.CommandText = sqlString.ToString
                SqlCmd.Connection = SqlConn
                If (Not System.Object.Equals(Trans, Nothing)) Then
                    SqlCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dr = SqlCmd.ExecuteReader
                ' The list is cleared only after the query has run, as in CarregaListaAK1Excecao.
                oList.Items.Clear()
                Do While dr.Read
                    ' Text is the description and the value is COD_TS; SalvaListaCodConduta reads
                    ' these values back as the currently linked codes.
                    oList.Items.Add(New ListItem(Convert.ToString(dr.Item(1)), dr.Item(0)))
                Loop

                dr.Close() : dr = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(dr)
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF") _
                , ML.Valor("TabCONDUTAS_TIPOS_SOCORROPlural")), e)
        End Try

        If System.Object.Equals(Trans, Nothing) Then
            DBControl.ReleaseDBConnection(SqlConn)
        End If

        If Not Ex Is Nothing Then Throw Ex

    End Sub

    '/// <summary>
    '/// Carrega um Objeto de Listagem ListBox com uma Lista de Objetos BOConduta.
    '/// </summary>
    '/// <param name="oList">Objeto de Listagem a ser carregado.</param>
    '/// <param name="CodTs">Código do BOTipoSocorro.</param>
    '/// <param name="nMaxReg">Máximo de Registros a serem carregados.</param>
    '/// <param name="Trans">Transação juntamente com a qual este método deve ser executado.</param>
    Public Shared Sub CarregaListaFKCodTs(ByVal oList As Object _
     , ByVal CodTs As Nullable(Of Int32) _
     , ByVal Dentro As Boolean _
     , ByVal Filtro As FiltroCondutaTipoSocorro _
     , Optional ByVal nMaxReg As Int32 = 0 _
     , Optional ByVal Trans As Object = Nothing _
     , Optional ByVal UseDB As eDatabases = eDatabases.Producao _
    )

        ' CarregaListaFKCodTs mirrors CarregaListaFKCodConduta from the other side: it lists
        ' CONDUTAS (COD_CONDUTA, NOME) linked or not linked to CodTs, depending on Dentro.
        Dim SqlConn As SqlConnection = Nothing
        Dim sqlString As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False


        If System.Object.Equals(Trans, Nothing) Then
            Try
                SqlConn = DBControl.GetDBConnection(UseDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD") _
                    , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            SqlConn = CType(Trans.Connection, SqlConnection)
        End If
        Try
            Using SqlCmd As New SqlCommand
                sqlString = New StringBuilder
                sqlString.Append("SELECT	")
                If (nMaxReg > 0) Then sqlString.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sqlString.Append("P.COD_CONDUTA, P.NOME ")
                sqlString.Append("FROM	CONDUTAS P ")
                ' As in the mirror method, the IN/NOT IN choice decides whether the WHERE is
                ' opened before or after MontaFiltros.
                If Dentro Then
                    sqlString.Append(" INNER JOIN CONDUTAS_TIPOS_SOCORRO F    ON P.COD_CONDUTA = F.COD_CONDUTA ")
                Else
                    sqlString.Append(" WHERE   P.COD_CONDUTA NOT IN ( ")
                    sqlString.Append("     SELECT  COD_CONDUTA ")
                    sqlString.Append("     FROM    CONDUTAS_TIPOS_SOCORRO ")
                    sqlString.Append("     WHERE   COD_TS = @CodTs ")
                    sqlString.Append(" ) ")
                    SqlCmd.Parameters.AddWithValue("@CodTs", CodTs)
                    bWhere = True
                End If

                MontaFiltros(Filtro, sqlString, SqlCmd, bWhere)

                If Dentro Then
                    If bWhere = False Then
                        sqlString.Append(" WHERE ")
                        bWhere = True
                    Else
                        sqlString.Append(" AND ")
                    End If
                    sqlString.Append("	F.COD_TS = @CodTs ")
                    SqlCmd.Parameters.AddWithValue("@CodTs", CodTs)
                End If

                sqlString.Append("ORDER BY 2 ")

                SqlCmd.CommandText = sqlString.ToString
                SqlCmd.Connection = SqlConn
                If (Not System.Object.Equals(Trans, Nothing)) Then
                    SqlCmd.Transaction = CType(Trans, SqlTransaction)
                End If

                dr = SqlCmd.ExecuteReader
                oList.Items.Clear()
                Do While dr.Read
                    ' The item value is COD_CONDUTA; SalvaListaCodTs reads these values back as
                    ' the currently linked codes.
                    oList.Items.Add(New ListItem(dr.Item(1), dr.Item(0)))
                Loop

                dr.Close() : dr = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(dr)
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaF") _
                , ML.Valor("TabCONDUTAS_TIPOS_SOCORROPlural")), e)
        End Try

        If System.Object.Equals(Trans, Nothing) Then
            DBControl.ReleaseDBConnection(SqlConn)
        End If
        If Not Ex Is Nothing Then Throw Ex

    End Sub

#End Region

#Region "Atualiza a coleção interna de Objetos de um Objeto BOCondutaTipoSocorro"

    '/// <summary>
    '/// Salva uma Lista de BOCondutaTipoSocorro para um dado Objeto pai 
    '/// Atualiza a coleção interna de Objetos de um Objeto BOCondutaTipoSocorro
    '/// </summary>
    '/// <param name="oList">Lista de BOCondutaTipoSocorro a ser salva.</param>
    '/// <param name="CodConduta">Código do BOConduta que vai gerar as referências.</param>
    Public Shared Sub SalvaListaCodConduta(ByVal oList As Object _
     , ByVal CodConduta As Nullable(Of Int32) _
    )
        ' SalvaListaCodConduta makes the stored COD_TS links of CodConduta equal to the item
        ' values of oList, inserting the missing ones and deleting the extra ones in one
        ' transaction on eDatabases.Producao.
        Dim SqlConn As SqlConnection = Nothing
        Dim Ex As ApplicationException = Nothing
        ' The ListBox serves only as a container for the Items that CarregaListaFKCodConduta
        ' fills.
        Dim alFilho As New System.Windows.Forms.ListBox
        Dim Trans As SqlClient.SqlTransaction = Nothing
        Dim alNewEnts As ArrayList
        Dim itm As ListItem
        Dim aNewEnts(), aOldEnts() As Int32
        Dim i As Int32 = 0
        Dim j As Int32 = 0
        Dim bExiste As Boolean = False
        Dim bo As BOCondutaTipoSocorro


        Try
            SqlConn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch e As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD") _
                , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
        End Try

        Try
            Trans = SqlConn.BeginTransaction()

            ' The current links are read inside the new transaction, with no filter and no row
            ' limit, so the comparison sees the same data the changes are written to.
            CarregaListaFKCodConduta(alFilho, CodConduta, True _
                , Nothing, , Trans, eDatabases.Producao)
            alNewEnts = New ArrayList
            For Each itm In alFilho.Items
                alNewEnts.Add(CInt(itm.Value))
            Next
            ' Both arrays must be sorted ascending for the single merge pass below to work.
            alNewEnts.Sort()
            'Cria a lista de entidades antigas
            aOldEnts = CType(alNewEnts.ToArray(GetType(Int32)), Int32())

            ' oList is late-bound; each item Value must convert to an integer with CInt.
            alNewEnts = New ArrayList
            For Each itm In oList.Items
                alNewEnts.Add(CInt(itm.Value))
            Next
            alNewEnts.Sort()
            'Cria a lista de novas entidades
            aNewEnts = CType(alNewEnts.ToArray(GetType(Int32)), Int32())

            'Varre os vetores, procurando adds ou removes
            Do While i < aNewEnts.Length
                ' Both sorted arrays are walked together. Old [2,5,7] and new [3,5]: for 3, old 2
                ' is smaller and is deleted, 5 is larger and stops the search, so 3 is inserted; 5
                ' matches and is kept; the leftover 7 is deleted afterwards.
                bExiste = False
                'Enquanto não achou o elemento e o
                ' Vetor antigo existe
                Do While (Not bExiste) And (j < aOldEnts.Length)
                    ' A larger old value ends the search without advancing j, so that old value is
                    ' compared again with the next new value.
                    If aNewEnts(i) < aOldEnts(j) Then
                        'No caso de já ter passado do id que está 
                        ' sendo procurado, encerra a procura
                        Exit Do
                    ElseIf aNewEnts(i) = aOldEnts(j) Then
                        bExiste = True
                        'No caso bom de encontrar o elemento,
                    Else
                        ' An old value below the current new value is in no later new value
                        ' either, so its link is loaded by its pair and deleted if it still
                        ' exists.
                        bo = New BOCondutaTipoSocorro
                        If bo.CarregaAK1(CodConduta, aOldEnts(j), Trans, eDatabases.Producao) Then
                            bo.Remove(Trans)
                        End If
                    End If
                    ' j also advances after a match, so a matched old value is not compared again.
                    j += 1
                Loop
                ' A new value with no matching old value is inserted. A value repeated in oList is
                ' matched at most once, so each further repeat reaches Salva as another insert.
                If Not bExiste Then
                    bo = New BOCondutaTipoSocorro
                    bo.CodConduta = CodConduta
                    bo.CodTs = aNewEnts(i)
                    bo.Salva(Trans)
                End If
                i += 1
            Loop

            'Deleta os elementos do antigo 
            ' vetor que sobraram
            If j < aOldEnts.Length Then
                ' Old values beyond the last new value, or all of them when oList is empty, are
                ' deleted here.
                Do While j < aOldEnts.Length
                    bo = New BOCondutaTipoSocorro
                    If bo.CarregaAK1(CodConduta, aOldEnts(j), Trans, eDatabases.Producao) Then
                        bo.Remove(Trans)
                    End If
                    j += 1
                Loop
            End If

            ' Commit is reached only if every load, delete and insert succeeded; any exception
            ' rolls back the whole change set.
            Trans.Commit()
        Catch e As Exception
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaF") _
                , ML.Valor("TabCONDUTAS_TIPOS_SOCORROPlural")), e)

            'Executa o Rollback
            If Not Trans Is Nothing Then
                ' The rollback runs only while the transaction still has a connection.
                If Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            End If

        Finally
            ' The connection is always opened by this method, so it is always released here, on
            ' success and on failure.
            DBControl.ReleaseDBConnection(SqlConn)
        End Try

        If Not Ex Is Nothing Then Throw Ex

    End Sub

    '/// <summary>
    '/// Salva uma Lista de BOCondutaTipoSocorro para um dado Objeto pai 
    '/// Atualiza a coleção interna de Objetos de um Objeto BOCondutaTipoSocorro
    '/// </summary>
    '/// <param name="oList">Lista de BOCondutaTipoSocorro a ser salva.</param>
    '/// <param name="CodTs">Código do BOTipoSocorro que vai gerar as referências.</param>
    Public Shared Sub SalvaListaCodTs(ByVal oList As Object _
     , ByVal CodTs As Nullable(Of Int32) _
    )
        ' SalvaListaCodTs is the mirror of SalvaListaCodConduta: it syncs the COD_CONDUTA links of
        ' one CodTs with the values in oList, using the same sorted merge.
        Dim SqlConn As SqlConnection = Nothing
        Dim Ex As ApplicationException = Nothing
        Dim alFilho As New System.Windows.Forms.ListBox
        Dim Trans As SqlClient.SqlTransaction = Nothing
        Dim alNewEnts As ArrayList
        Dim itm As ListItem
        Dim aNewEnts(), aOldEnts() As Int32
        Dim i As Int32 = 0
        Dim j As Int32 = 0
        Dim bExiste As Boolean = False
        Dim bo As BOCondutaTipoSocorro


        Try
            SqlConn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch e As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD") _
                , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
        End Try

        Try
            Trans = SqlConn.BeginTransaction()

            ' The values loaded here are COD_CONDUTA codes taken from CarregaListaFKCodTs.
            CarregaListaFKCodTs(alFilho, CodTs, True _
                , Nothing, , Trans, eDatabases.Producao)
            alNewEnts = New ArrayList
            For Each itm In alFilho.Items
                alNewEnts.Add(CInt(itm.Value))
            Next
            alNewEnts.Sort()
            'Cria a lista de entidades antigas
            aOldEnts = CType(alNewEnts.ToArray(GetType(Int32)), Int32())

            alNewEnts = New ArrayList
            For Each itm In oList.Items
                alNewEnts.Add(CInt(itm.Value))
            Next
            alNewEnts.Sort()
            'Cria a lista de novas entidades
            aNewEnts = CType(alNewEnts.ToArray(GetType(Int32)), Int32())

            'Varre os vetores, procurando adds ou removes
            Do While i < aNewEnts.Length
                bExiste = False
                'Enquanto não achou o elemento e o
                ' Vetor antigo existe
                Do While (Not bExiste) And (j < aOldEnts.Length)
                    If aNewEnts(i) < aOldEnts(j) Then
                        'No caso de já ter passado do id que está 
                        ' sendo procurado, encerra a procura
                        Exit Do
                    ElseIf aNewEnts(i) = aOldEnts(j) Then
                        bExiste = True
                        'No caso bom de encontrar o elemento,
                    Else
                        bo = New BOCondutaTipoSocorro
                        ' The pair is passed as (COD_CONDUTA, COD_TS), so the old COD_CONDUTA
                        ' value comes first and CodTs second.
                        If bo.CarregaAK1(aOldEnts(j), CodTs, Trans, eDatabases.Producao) Then
                            bo.Remove(Trans)
                        End If
                    End If
                    j += 1
                Loop
                If Not bExiste Then
                    bo = New BOCondutaTipoSocorro
                    ' Only the two foreign keys are set, so Salva sees no COD_CTS and inserts the
                    ' row.
                    bo.CodTs = CodTs
                    bo.CodConduta = aNewEnts(i)
                    bo.Salva(Trans)
                End If
                i += 1
            Loop

            'Deleta os elementos do antigo 
            ' vetor que sobraram
            If j < aOldEnts.Length Then
                Do While j < aOldEnts.Length
                    bo = New BOCondutaTipoSocorro
                    If bo.CarregaAK1(aOldEnts(j), CodTs, Trans, eDatabases.Producao) Then
                        bo.Remove(Trans)
                    End If
                    j += 1
                Loop
            End If

            Trans.Commit()
        Catch e As Exception
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaF") _
                , ML.Valor("TabCONDUTAS_TIPOS_SOCORROPlural")), e)

            'Executa o Rollback
            If Not Trans Is Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            End If

        Finally
            DBControl.ReleaseDBConnection(SqlConn)
        End Try

        If Not Ex Is Nothing Then Throw Ex

    End Sub

#End Region

#Region "Monta Filtro SQL"

    '/// <summary>
    '/// Monta os filtros necessários
    '/// </summary>
    '/// <param name="Filtro">Representa os filtros a serem aplicados à consulta.</param>
    '/// <param name="sb">String que armazenará a Query.</param>
    '/// <param name="oCmd">Command que conterá os Parameters.</param>
    '/// <param name="bWhere">Deve-se usar o carater AND ou WHERE</param>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroCondutaTipoSocorro _
     , ByRef sb As StringBuilder _
     , ByRef oCmd As SqlCommand _
     , ByRef bWhere As Boolean _
    )

        ' MontaFiltros appends one condition for each Filtro field that has a value, in a fixed
        ' order. The first condition appended here, or by the caller, opens WHERE and later ones
        ' add AND; bWhere is ByRef so the caller can keep adding conditions afterwards.
        If Not Filtro Is Nothing Then

            ' Every column is qualified with alias P, so the caller's query must name its main
            ' table P.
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

            If Filtro.CodConduta.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CONDUTA = @CodConduta ")
                oCmd.Parameters.AddWithValue("@CodConduta", Filtro.CodConduta.Value)
            End If
            If Filtro.CodCondutaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CONDUTA >= @CodCondutaI ")
                oCmd.Parameters.AddWithValue("@CodCondutaI", Filtro.CodCondutaI.Value)
            End If
            If Filtro.CodCondutaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CONDUTA <= @CodCondutaF ")
                oCmd.Parameters.AddWithValue("@CodCondutaF", Filtro.CodCondutaF.Value)
            End If

            If Filtro.CodCts.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CTS = @CodCts ")
                oCmd.Parameters.AddWithValue("@CodCts", Filtro.CodCts.Value)
            End If
            If Filtro.CodCtsI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CTS >= @CodCtsI ")
                oCmd.Parameters.AddWithValue("@CodCtsI", Filtro.CodCtsI.Value)
            End If
            If Filtro.CodCtsF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CTS <= @CodCtsF ")
                oCmd.Parameters.AddWithValue("@CodCtsF", Filtro.CodCtsF.Value)
            End If

            If Filtro.CodTs.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TS = @CodTs ")
                oCmd.Parameters.AddWithValue("@CodTs", Filtro.CodTs.Value)
            End If
            If Filtro.CodTsI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TS >= @CodTsI ")
                oCmd.Parameters.AddWithValue("@CodTsI", Filtro.CodTsI.Value)
            End If
            If Filtro.CodTsF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_TS <= @CodTsF ")
                oCmd.Parameters.AddWithValue("@CodTsF", Filtro.CodTsF.Value)
            End If
        End If

    End Sub

#End Region

#Region "Querys"

    '/// <summary>
    '/// Retorna a Query básica de carga do Banco de Dados.
    '/// </summary>
    Protected Shared Function SqlSelect() As String

        Dim sqlString As New StringBuilder

        ' The column names here are the ones CarregaDR reads by name, and the alias P matches
        ' MontaFiltros.
        sqlString.Append("SELECT	P.COD_CONDUTA ")
        sqlString.Append("	,P.COD_CTS ")
        sqlString.Append("	,P.COD_TS ")
        sqlString.Append("FROM	CONDUTAS_TIPOS_SOCORRO P ")

        Return sqlString.ToString

    End Function

#End Region

#Region "Cria Objeto por DataReader"

    '/// <summary>
    '/// Cria o Objeto de acordo com o Data Reader.
    '/// </summary>
    '/// <param name="oDR">Data Reader que conterá os dados</param>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader _
     , ByRef obj As BOCondutaTipoSocorro _
    )

        ' Each column maps DBNull to Nothing, so a NULL foreign key leaves the Nullable field
        ' without a value instead of raising an error.
        If oDR.Item("COD_CONDUTA") IsNot DBNull.Value Then _
                obj._CodConduta = CType(oDR.Item("COD_CONDUTA"), Int32?) _
        Else obj._CodConduta = Nothing

        If oDR.Item("COD_CTS") IsNot DBNull.Value Then _
                obj._CodCts = CType(oDR.Item("COD_CTS"), Int32?) _
        Else obj._CodCts = Nothing

        If oDR.Item("COD_TS") IsNot DBNull.Value Then _
                obj._CodTs = CType(oDR.Item("COD_TS"), Int32?) _
        Else obj._CodTs = Nothing


    End Sub

#End Region

#Region "Salva BO"

    '/// <summary>
    '/// Salva o BOCondutaTipoSocorro no Banco de Dados.
    '/// </summary>
    '/// <param name="obj">Objeto BOCondutaTipoSocorro a ser gravado.</param>
    '/// <param name="Trans">Transação juntamente com a qual deve ser executado este comando.</param>
    Public Shared Sub Salva(ByRef obj As BOCondutaTipoSocorro _
     , Optional ByVal Trans As Object = Nothing _
    )

        ' Salva inserts obj when it has no COD_CTS and otherwise updates the row with that key,
        ' storing the generated key back into obj after an insert.
        Dim SqlConn As SqlConnection = Nothing
        Dim sqlString As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If System.Object.Equals(Trans, Nothing) Then
            bExternalTrans = False
            Try
                SqlConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD") _
                    , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            ' bExternalTrans is True when the caller passed a transaction. In that case this method
            ' neither commits, rolls back nor releases the connection, so the caller must roll
            ' back on error.
            bExternalTrans = True
            SqlConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            ' Without a caller transaction, a local one is started so that the write and the
            ' identity read below happen together.
            If Not bExternalTrans Then Trans = SqlConn.BeginTransaction

            Using SqlCmd As New SqlCommand
                SqlCmd.Connection = SqlConn
                SqlCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                sqlString = New StringBuilder
                Dim bInsert As Boolean
                With SqlCmd

                    ' _CodCts without a value selects INSERT; the key column is left out of the
                    ' insert so the database generates it.
                    If obj._CodCts Is Nothing Then
                        bInsert = True
                        sqlString.Append("INSERT INTO CONDUTAS_TIPOS_SOCORRO( ")
                        sqlString.Append("	COD_CONDUTA ")
                        sqlString.Append("	,COD_TS ")
                        sqlString.Append(") VALUES ( ")
                        sqlString.Append("	@COD_CONDUTA ")
                        sqlString.Append("	,@COD_TS ")
                        sqlString.Append(") ")
                    Else
                        sqlString.Append("UPDATE CONDUTAS_TIPOS_SOCORRO SET ")
                        sqlString.Append("	COD_CONDUTA = @COD_CONDUTA ")
                        sqlString.Append("	,COD_TS = @COD_TS ")
                        sqlString.Append("WHERE	COD_CTS = @COD_CTS ")
                        .Parameters.AddWithValue("@COD_CTS", obj._CodCts.Value)
                    End If

                    If obj._CodConduta IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_CONDUTA", obj._CodConduta.Value)
                    Else
                        ' A missing foreign key is sent as an explicitly typed Int parameter set
                        ' to DBNull, because a null value gives AddWithValue no type to infer.
                        .Parameters.Add("@COD_CONDUTA", SqlDbType.Int)
                        .Parameters("@COD_CONDUTA").Value = DBNull.Value
                    End If
                    If obj._CodTs IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_TS", obj._CodTs.Value)
                    Else
                        .Parameters.Add("@COD_TS", SqlDbType.Int)
                        .Parameters("@COD_TS").Value = DBNull.Value
                    End If
                    .CommandText = sqlString.ToString

                    ' Zero affected rows on UPDATE means no row has this COD_CTS. The local
                    ' transaction is rolled back, Exit Try skips the identity read and the commit,
                    ' and the stored Ex is thrown after Finally releases the connection.
                    If (.ExecuteNonQuery = 0) Then
                        Ex = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF") _
                            , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")))
                        If Not bExternalTrans Then
                            Trans.Rollback() : Trans.Dispose() : Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                If bInsert Then 'Atribuição da chave primária sequencial
                    SqlCmd.Parameters.Clear()
                    ' @@IDENTITY is read on the same connection and transaction as the INSERT.
                    ' Storing it in _CodCts means a later Salva on this object takes the UPDATE
                    ' path.
                    SqlCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodCts = CType(SqlCmd.ExecuteScalar, Int32)
                End If
            End Using

            If Not bExternalTrans Then Trans.Commit() : Trans.Dispose() : Trans = Nothing


        Catch e As SqlClient.SqlException
            ' A duplicate-key error gets a message naming the COD_CONDUTA and COD_TS columns;
            ' every other SqlException gets the general save message.
            If e.Number = SQL_CHAVE_DUPLICADA Or e.Number = SQL_CHAVE_INDICE_DUPLICADA Then 'Violação de unicidade (Registro duplicado)
                Ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoF") _
                    , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular") _
                     , String.Format("{0} {1},{2}.", ML.Valor("WNaoPodeHaverRepeticaoEntre") _
                         , ML.Valor("frmCondutasTiposSocorrosColCOD_CONDUTA") _
                         , ML.Valor("frmCondutasTiposSocorrosColCOD_TS")) _
                    ), e)
            Else
                Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa") _
                    , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
            End If

            ' A caller's transaction is never rolled back here; the caller must roll it back after
            ' this exception.
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            End If
            Throw Ex
        Catch e As Exception
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa") _
                , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            End If
            Throw Ex

        Finally
            ' Finally runs on success, after Exit Try and after the Throw statements in the Catch
            ' blocks, so an owned connection is always released.
            If Not bExternalTrans Then DBControl.ReleaseDBConnection(SqlConn)
        End Try

        If Not Ex Is Nothing Then Throw Ex

    End Sub

#End Region

#Region "Excluir BO"

    '/// <summary>
    '/// Exclui um BOCondutaTipoSocorro do Banco de Dados.
    '/// </summary>
    '/// <param name="obj">Objeto BOCondutaTipoSocorro a ser removido.</param>
    '/// <param name="Trans">Transação juntamente com a qual deve ser executado este comando.</param>
    Public Shared Sub Remove(ByRef obj As BOCondutaTipoSocorro _
     , Optional ByVal Trans As Object = Nothing _
    )

        ' Remove deletes the row with obj's COD_CTS, either in its own transaction or in the
        ' caller's.
        Dim SqlConn As SqlConnection = Nothing
        Dim sqlString As StringBuilder
        Dim Ex As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If System.Object.Equals(Trans, Nothing) Then
            bExternalTrans = False
            Try
                SqlConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD") _
                    , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
            End Try
        Else
            bExternalTrans = True
            SqlConn = CType(Trans.Connection, SqlConnection)
        End If

        Try
            If Not bExternalTrans Then Trans = SqlConn.BeginTransaction

            Using SqlCmd As New SqlCommand
                SqlCmd.Connection = SqlConn
                SqlCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                With SqlCmd
                    sqlString = New StringBuilder
                    sqlString.Append("DELETE FROM CONDUTAS_TIPOS_SOCORRO ")
                    sqlString.Append("WHERE	COD_CTS = @COD_CTS ")
                    ' An obj without _CodCts throws here; the exception is caught below, the local
                    ' transaction is rolled back and the error is reported as a removal failure.
                    .Parameters.AddWithValue("@COD_CTS", obj._CodCts.Value)
                    .CommandText = sqlString.ToString
                    ' The affected-row count is not checked, so deleting a row that no longer
                    ' exists completes without error.
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bExternalTrans Then Trans.Commit() : Trans.Dispose() : Trans = Nothing

        Catch e As SqlClient.SqlException
            ' A referential-integrity error gets the dependency message, so the user learns that
            ' other data still points to this row.
            If e.Number = SQL_POSSUI_DEPENDENCIAS Then 'Violação de integridade referencial
                Ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF") _
                    , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
            Else
                Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa") _
                    , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            End If
        Catch e As Exception
            Ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa") _
                , ML.Valor("TabCONDUTAS_TIPOS_SOCORROSingular")), e)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback() : Trans.Dispose() : Trans = Nothing
            End If
        End Try

        ' Every exception is caught above, so this release is always reached for an owned
        ' connection before any stored error is thrown.
        If Not bExternalTrans Then DBControl.ReleaseDBConnection(SqlConn)

        If Not Ex Is Nothing Then Throw Ex

    End Sub

#End Region

End Class
