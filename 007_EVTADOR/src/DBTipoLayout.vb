Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Shared data access for TIPOS_LAYOUT. Every public method takes an optional Trans, typed Object
''' and used late-bound. It must expose Connection and be assignable to SqlCommand.Transaction.
''' Without Trans a method opens its own connection and releases it. With Trans it uses
''' Trans.Connection and leaves the connection to the caller.
''' </summary>
Public Class DBTipoLayout
    Friend BOTipoLayout As Object

    ''' <summary>
    ''' Loads the layout with the given COD into obj and returns True. When no row matches it
    ''' returns False and leaves obj unchanged. Errors surface as ApplicationException with the
    ''' original as InnerException.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTipoLayout, ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bCarregou As Boolean = False
        Dim sb As StringBuilder
        Dim oCon As SqlConnection = Nothing
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing

        '
        ' Determina se a transação deve ser controlada externamente
        ' ou internamente.
        '
        If Trans Is Nothing Then
            ' A failed connection is thrown at once, since there is nothing to release yet.
            Try
                '
                ' Conecta no BD
                '
                oCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                '
                ' Houve falha ao conectar no BD.
                ' Encerra tratamento informando ao chamador.
                '
                Throw New ApplicationException("Layout: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            '
            ' Assume a conexão da transação como conexão
            '
            oCon = Trans.Connection
        End If

        ' Errors are kept in oEx rather than thrown, so the connection release below runs before
        ' they are rethrown.
        Try
            '
            ' Prepara uma instrução SQL de SELECT para
            ' carregar a tabela e campo 
            '
            sb = New StringBuilder()
            sb.Append(SqlSelect())
            ' SqlSelect ends with a space, so the WHERE can be appended directly.
            sb.Append("WHERE  COD = @COD ")


            Using oCmd As New SqlClient.SqlCommand(sb.ToString, oCon)
                '
                ' cria os parâmetros para comando sql antes
                ' de executá-lo, associando aos valores dos filtros.
                '
                oCmd.Parameters.AddWithValue("@COD", Cod)

                '
                ' Se for o caso, associa transação ao comando
                '
                If Trans IsNot Nothing Then
                    ' When the connection has a pending local transaction, ADO.NET refuses to run
                    ' a command that has not been given that transaction.
                    oCmd.Transaction = Trans
                End If

                '
                ' Executa comando SQL e obtém um dataset.
                '
                oDR = oCmd.ExecuteReader()

                '
                ' Carrega primeira linha (única ou nada) no objeto
                '
                If oDR.Read Then
                    ' If several rows match, only the first is loaded.
                    bCarregou = True
                    CarregaDR(oDR, obj)
                End If
                ' The reader is closed before the connection is released or reused, because a
                ' connection allows one open reader by default.
                oDR.Close()

            End Using
        Catch ex As Exception
            '
            ' Houve falha. Fecha DR, Cria objeto exceção e movimenta para variável oEx
            '
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException("Erro durante a carga do Layout. ", ex)
        End Try

        '
        ' Se foi tratamento interno, encerra transação
        '
        If Trans Is Nothing Then
            '
            ' Libera conexão com o BD
            '
            DBControl.ReleaseDBConnection(oCon)
        End If

        '
        ' Se houve erro, repassa para cima
        '
        If oEx IsNot Nothing Then Throw oEx

        Return bCarregou

    End Function

    ''' <summary>
    ''' Same as Carrega, but matches on NOME exactly with an equals test, not LIKE.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTipoLayout, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        Dim bCarregou As Boolean = False
        Dim sb As StringBuilder
        Dim oCon As SqlConnection = Nothing
        Dim oCmd As SqlCommand = Nothing
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing

        '
        ' Determina se a transação deve ser controlada externamente
        ' ou internamente.
        '
        If Trans Is Nothing Then
            Try
                '
                ' Conecta no BD
                '
                oCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                '
                ' Houve falha ao conectar no BD.
                ' Encerra tratamento informando ao chamador.
                '
                Throw New ApplicationException("Layout: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            '
            ' Assume a conexão da transação como conexão
            '
            oCon = Trans.Connection
        End If

        Try
            '
            ' Prepara uma instrução SQL de SELECT para
            ' carregar a tabela incluindo filtros
            '
            oCmd = New SqlClient.SqlCommand()
            Try
                sb = New StringBuilder()
                sb.Append(SqlSelect())
                sb.Append("WHERE  NOME = @NOME ")
                '
                ' cria os parâmetros para comando sql antes
                ' de executá-lo, associando aos valores dos filtros.
                '
                oCmd.Parameters.AddWithValue("@NOME", Nome)

                '
                ' Monta o comando sql
                '
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oCon

                '
                ' Se for o caso, associa transação ao comando
                '
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                '
                ' Executa comando SQL e obtém um dataset.
                '
                oDR = oCmd.ExecuteReader()

                '
                ' Carrega primeira linha (única ou nada) no objeto
                '
                If oDR.Read Then
                    bCarregou = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' The reader is cleared after closing, so the Catch below gets Nothing if a later
                ' step fails.
                oDR = Nothing
            Finally
                ' The command is disposed even on failure, and the exception still reaches the
                ' outer Catch.
                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                End If
            End Try
        Catch ex As Exception
            '
            ' Houve falha. Fecha DR, Cria objeto exceção e movimenta para variável oEx
            '
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException("Erro durante a carga do Layout. ", ex)
        End Try

        '
        ' Se foi tratamento interno, encerra transação
        '
        If Trans Is Nothing Then
            '
            ' Libera conexão com o BD
            '
            DBControl.ReleaseDBConnection(oCon)
        End If

        '
        ' Se houve erro, repassa para cima
        '
        If oEx IsNot Nothing Then Throw oEx

        Return bCarregou

    End Function

    ''' <summary>
    ''' Fills oList.Items with one item per row, using NOME (column 1) and COD (column 0), ordered
    ''' by NOME. Ativo = True keeps only active rows, and False applies no restriction on ATIVO.
    ''' Items whose Value is a COD in oExceptionList.Items are left out. nMaxReg of zero or less
    ''' means no limit.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoLayout, ByVal Ativo As Boolean, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        Dim sb As StringBuilder
        Dim oCon As SqlConnection = Nothing
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                '
                ' Conecta no BD
                '
                oCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                '
                ' Houve falha ao conectar no BD.
                ' Encerra tratamento informando ao chamador.
                '
                Throw New ApplicationException("Layout: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            '
            ' Assume a conexão da transação como conexão
            '
            oCon = Trans.Connection
        End If

        Try
            '
            ' Prepara uma instrução SQL de SELECT para
            ' carregar a tabela incluindo filtros
            '
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder()
                sb.Append( _
                    "SELECT" & Chr(9) _
                    )
                ' For example, nMaxReg = 20 gives "SELECT<tab>TOP 20 COD, NOME ...".
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append( _
                    "COD, NOME " _
                    )
                ' The alias P is what the column references written by MontaFiltros expect.
                sb.Append( _
                    "FROM" & Chr(9) & "TIPOS_LAYOUT AS P " _
                    )
                '
                ' cria os parâmetros para comando sql antes
                ' de executá-lo, associando aos valores dos filtros.
                '
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' bWhere is shared with MontaFiltros through ByRef, so this condition joins with
                ' AND after any filter it wrote.
                If Ativo = True Then
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append(" ATIVO = 1 ")
                End If

                '
                ' Inclui restrição de exceção abaixo
                '
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    '
                    ' Se já existe cláusula WHERE, altera o operator para AND,
                    ' caso contrário, inclui a cláusula WHERE
                    '
                    If bWhere = False Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    '
                    ' Monta restrição para ignorar os itens da lista de exceção
                    '
                    sb.Append(" COD NOT IN ( ")

                    '
                    ' Inclui itens da lista de não retorna
                    '
                    Dim sbExcept As New Text.StringBuilder
                    ' Every entry of oExceptionList.Items must convert to SyleNia.ListItem, or the
                    ' loop throws.
                    Dim itmEx As SyleNia.ListItem
                    Dim nEx As Integer = 0

                    For Each itmEx In oExceptionList.Items
                        '
                        ' Inclui separador, caso já não seja o primeiro item
                        '
                        If sbExcept.Length > 0 Then sbExcept.Append(",")

                        '
                        ' Inclui valor do item ignorado como parâmetro
                        '
                        sbExcept.Append("@EXC" & nEx.ToString)
                        ' Each excluded value gets its own parameter. For example, three items
                        ' give "COD NOT IN ( @EXC0,@EXC1,@EXC2 )". SQL Server accepts at most 2100
                        ' parameters per request, counting the filter parameters.
                        oCmd.Parameters.AddWithValue("@EXC" & nEx.ToString, itmEx.Value)
                        nEx += 1
                    Next

                    '
                    ' Transfere SQL
                    '
                    sb.Append(sbExcept.ToString)

                    '
                    ' Finaliza cláusula de restrição de exceção
                    '
                    sb.Append(" ) ")
                End If

                ' This sorts by the second selected column, NOME. Reordering the columns above
                ' changes the sort.
                sb.Append("ORDER BY 2 ")

                '
                ' Monta o comando sql
                '
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oCon

                '
                ' Se for o caso, associa transação ao comando
                '
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                '
                ' Executa comando SQL e obtém um dataset.
                '
                oDR = oCmd.ExecuteReader()

                '
                ' Cria um objeto da coleção para cada linha do DR
                ' e carrega os dados no objeto da coleção
                '
                oList.Items.Clear()

                ' Items are cleared only after the query has run, so a failed query leaves the
                ' previous contents. A failure while reading leaves a partial list.
                While oDR.Read
                    ' CStr throws on a NULL NOME or COD, and the load then fails as a whole.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR.Item(1)), CStr(oDR.Item(0))))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            '
            ' Houve falha. Fecha DR, Cria objeto exceção e movimenta para variável oEx
            '
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException("Erro durante a carga do Layout. ", ex)
        End Try

        '
        ' Se foi tratamento interno, encerra transação
        '
        If Trans Is Nothing Then
            '
            ' Libera conexão com o BD
            '
            DBControl.ReleaseDBConnection(oCon)
        End If

        '
        ' Se houve erro, repassa para cima
        '
        If oEx IsNot Nothing Then Throw oEx

    End Sub

    ''' <summary>
    ''' Returns one BOTipoLayout per row matching Filtro, or an empty array when none match. nMaxReg
    ''' of zero or less means no limit.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTipoLayout, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTipoLayout()
        Dim sb As StringBuilder
        Dim oCon As SqlConnection = Nothing
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oArList As New ArrayList
        Dim bObj As BOTipoLayout

        '
        ' Determina se a transação deve ser controlada externamente
        ' ou internamente.
        '
        If Trans Is Nothing Then
            Try
                '
                ' Conecta no BD
                '
                oCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                '
                ' Houve falha ao conectar no BD.
                ' Encerra tratamento informando ao chamador.
                '
                Throw New ApplicationException("Layout: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            '
            ' Assume a conexão da transação como conexão
            '
            oCon = Trans.Connection
        End If

        Try
            '
            ' Prepara uma instrução SQL de SELECT para
            ' carregar a tabela incluindo filtros
            '
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder()
                sb.Append(SqlSelect())

                If nMaxReg > 0 Then
                    ' Replace changes every "SELECT" in the builder. It runs before the filters
                    ' are appended, while the text holds only the one from SqlSelect. For example,
                    ' nMaxReg = 50 gives "SELECT TOP 50<tab>ATIVO ...".
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                '
                ' cria os parâmetros para comando sql antes
                ' de executá-lo, associando aos valores dos filtros.
                '
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                '
                ' Monta o comando sql
                '
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oCon

                '
                ' Se for o caso, associa transação ao comando
                '
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                '
                ' Executa comando SQL e obtém um dataset.
                '
                oDR = oCmd.ExecuteReader()

                '
                ' Cria um objeto da coleção para cada linha do DR
                ' e carrega os dados no objeto da coleção
                '

                While oDR.Read
                    bObj = New BOTipoLayout
                    CarregaDR(oDR, bObj)
                    oArList.Add(bObj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            '
            ' Houve falha. Fecha DR, Cria objeto exceção e movimenta para variável oEx
            '
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException("Erro durante a carga do array de Layout. ", ex)
        End Try

        '
        ' Se foi tratamento interno, encerra transação
        '
        If Trans Is Nothing Then
            '
            ' Libera conexão com o BD
            '
            DBControl.ReleaseDBConnection(oCon)
        End If

        '
        ' Se houve erro, repassa para cima
        '
        If oEx IsNot Nothing Then Throw oEx

        ' ToArray with the element type builds a real BOTipoLayout array, so the DirectCast holds.
        Return DirectCast(oArList.ToArray(GetType(BOTipoLayout)), BOTipoLayout())

    End Function

    ''' <summary>
    ''' Returns the rows matching Filtro as a DataTable with the columns of SqlSelect, empty when
    ''' nothing matches.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroTipoLayout, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Dim sb As StringBuilder
        Dim oCon As SqlConnection = Nothing
        Dim oEx As ApplicationException = Nothing
        Dim oDT As New DataTable
        Dim bWhere As Boolean = False

        '
        ' Determina se a transação deve ser controlada externamente
        ' ou internamente.
        '
        If Trans Is Nothing Then
            Try
                '
                ' Conecta no BD
                '
                oCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                '
                ' Houve falha ao conectar no BD.
                ' Encerra tratamento informando ao chamador.
                '
                Throw New ApplicationException("Layout: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            '
            ' Assume a conexão da transação como conexão
            '
            oCon = Trans.Connection
        End If

        Try
            '
            ' Prepara uma instrução SQL de SELECT para
            ' carregar a tabela incluindo filtros
            '
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder()
                sb.Append(SqlSelect())

                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                '
                ' cria os parâmetros para comando sql antes
                ' de executá-lo, associando aos valores dos filtros.
                '
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                '
                ' Monta o comando sql
                '
                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oCon

                '
                ' Se for o caso, associa transação ao comando
                '
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                ' Cria data adapter para carga dos dados
                '
                Dim oDA As New SqlClient.SqlDataAdapter(oCmd)
                ' Fill leaves an already open connection open, so release still follows the Trans
                ' rule below.
                oDA.Fill(oDT)
                oDA.Dispose()
            End Using
        Catch ex As Exception
            '
            ' Houve falha. Cria objeto exceção e movimenta para variável oEx
            '
            oEx = New ApplicationException("Erro durante a carga do data table de Layout. ", ex)
        End Try

        '
        ' Se foi tratamento interno, encerra transação
        '
        If Trans Is Nothing Then
            '
            ' Libera conexão com o BD
            '
            DBControl.ReleaseDBConnection(oCon)
        End If

        '
        ' Se houve erro, repassa para cima
        '
        If oEx IsNot Nothing Then Throw oEx

        Return oDT

    End Function

    '
    ' Método que monta condições WHERE
    ' na instrução SQL conforme filtros enviados
    '
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTipoLayout, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        '
        ' Exibe a instrução condicional WHERE e insere
        ' os parâmetros sql se o parâmetro filtro não é nulo
        '
        If Filtro IsNot Nothing Then

            '	Ativo
            '
            If Filtro.Ativo.HasValue Then
                '
                ' Se já existe cláusula WHERE, altera o operator para AND,
                ' caso contrário, inclui a cláusula WHERE
                '
                If bWhere = False Then
                    ' The first condition written opens the WHERE and every later one is joined
                    ' with AND. Each filter uses its own parameter name, so any combination can be
                    ' set.
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                '
                ' Monta restrição para este filtro
                '
                sb.Append(Chr(9)).Append("P")
                sb.Append(".ATIVO LIKE @Ativo ")
                '
                ' Se não contém coringa, inclui valor do filtro como
                ' um parâmetro para a instrução sql
                '
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

            '	Cod
            '
            If Filtro.Cod.HasValue Then
                '
                ' Se já existe cláusula WHERE, altera o operator para AND,
                ' caso contrário, inclui a cláusula WHERE
                '
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                '
                ' Monta restrição para este filtro
                '
                sb.Append(Chr(9)).Append("P")
                sb.Append(".COD = @Cod ")
                '
                ' Se não contém coringa, inclui valor do filtro como
                ' um parâmetro para a instrução sql
                '
                oCmd.Parameters.AddWithValue("@Cod", Filtro.Cod.Value)
            End If

            '	CodI
            '
            If Filtro.CodI.HasValue Then
                '
                ' Se já existe cláusula WHERE, altera o operator para AND,
                ' caso contrário, inclui a cláusula WHERE
                '
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                '
                ' Monta restrição para este filtro
                '
                sb.Append(Chr(9)).Append("P")
                ' CodI and CodF are inclusive bounds. For example, CodI = 10 and CodF = 20 keep
                ' COD 10 through 20.
                sb.Append(".COD >= @CodI ")
                '
                ' Se não contém coringa, inclui valor do filtro como
                ' um parâmetro para a instrução sql
                '
                oCmd.Parameters.AddWithValue("@CodI", Filtro.CodI.Value)
            End If

            '	CodF
            '
            If Filtro.CodF.HasValue Then
                '
                ' Se já existe cláusula WHERE, altera o operator para AND,
                ' caso contrário, inclui a cláusula WHERE
                '
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                '
                ' Monta restrição para este filtro
                '
                sb.Append(Chr(9)).Append("P")
                sb.Append(".COD <= @CodF ")
                '
                ' Se não contém coringa, inclui valor do filtro como
                ' um parâmetro para a instrução sql
                '
                oCmd.Parameters.AddWithValue("@CodF", Filtro.CodF.Value)
            End If

            '	Nome
            '
            If Filtro.Nome <> String.Empty Then
                '
                ' Se já existe cláusula WHERE, altera o operator para AND,
                ' caso contrário, inclui a cláusula WHERE
                '
                If bWhere = False Then
                    ' This is reached only for a non-empty Nome. VB compares Nothing as equal to
                    ' an empty string, so both skip this filter.
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                '
                ' Monta restrição para este filtro
                '
                sb.Append(Chr(9)).Append("P")
                ' LIKE honours any % or _ wildcard in the caller's Nome.
                sb.Append(".NOME LIKE @Nome ")
                '
                ' Se não contém coringa, inclui valor do filtro como
                ' um parâmetro para a instrução sql
                '
                oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
            End If

            '	UltimaAlteracao
            '
            If Filtro.UltimaAlteracao.HasValue Then
                '
                ' Se já existe cláusula WHERE, altera o operator para AND,
                ' caso contrário, inclui a cláusula WHERE
                '
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                '
                ' Monta restrição para este filtro
                '
                sb.Append(Chr(9)).Append("P")
                ' ULTIMA_ALTERACAO is written from GETDATE() with its time of day, so equality
                ' matches only that exact instant.
                sb.Append(".ULTIMA_ALTERACAO = @UltimaAlteracao ")
                '
                ' Se não contém coringa, inclui valor do filtro como
                ' um parâmetro para a instrução sql
                '
                oCmd.Parameters.AddWithValue("@UltimaAlteracao", Filtro.UltimaAlteracao.Value)
            End If

            '	UltimaAlteracaoI
            '
            If Filtro.UltimaAlteracaoI.HasValue Then
                '
                ' Se já existe cláusula WHERE, altera o operator para AND,
                ' caso contrário, inclui a cláusula WHERE
                '
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                '
                ' Monta restrição para este filtro
                '
                sb.Append(Chr(9)).Append("P")
                ' UltimaAlteracaoI and UltimaAlteracaoF are inclusive bounds.
                sb.Append(".ULTIMA_ALTERACAO >= @UltimaAlteracaoI ")
                '
                ' Se não contém coringa, inclui valor do filtro como
                ' um parâmetro para a instrução sql
                '
                oCmd.Parameters.AddWithValue("@UltimaAlteracaoI", Filtro.UltimaAlteracaoI.Value)
            End If

            '	UltimaAlteracaoF
            '
            If Filtro.UltimaAlteracaoF.HasValue Then
                '
                ' Se já existe cláusula WHERE, altera o operator para AND,
                ' caso contrário, inclui a cláusula WHERE
                '
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                '
                ' Monta restrição para este filtro
                '
                sb.Append(Chr(9)).Append("P")
                sb.Append(".ULTIMA_ALTERACAO <= @UltimaAlteracaoF ")
                '
                ' Se não contém coringa, inclui valor do filtro como
                ' um parâmetro para a instrução sql
                '
                oCmd.Parameters.AddWithValue("@UltimaAlteracaoF", Filtro.UltimaAlteracaoF.Value)
            End If

        End If

    End Sub

    '
    ' Método que retorna instrução SELECT
    '
    Protected Shared Function SqlSelect() As String
        ' Column names here are what CarregaDR reads by name. Each piece ends with a space, so
        ' callers append WHERE or filters directly. The table carries the alias P used by MontaFiltros.
        Dim sb As New StringBuilder()

        sb.Append("SELECT" & Chr(9) & "ATIVO ")
        sb.Append(Chr(9) & ",COD ")
        sb.Append(Chr(9) & ",NOME ")
        ' TSTAMP is read as INT and compared with CAST([TSTAMP] AS INT) in the update
        ' of Salva. The two casts must change together, or the concurrency check in Salva never
        ' matches.
        sb.Append(Chr(9) & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append(Chr(9) & ",ULTIMA_ALTERACAO ")
        sb.Append("FROM" & Chr(9) & "TIPOS_LAYOUT AS P ")

        Return sb.ToString
    End Function

    '
    ' Carrega um registro do data reader no objeto de negócio
    '
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTipoLayout)
        '
        ' Campo: Ativo
        '
        If oDR.Item("ATIVO") IsNot DBNull.Value Then
            ' A NULL ATIVO loads as False, so a load always gives _Ativo a value.
            If CBool(oDR.Item("ATIVO")) Then
                obj._Ativo = True
            Else
                obj._Ativo = False
            End If
        Else
            obj._Ativo = False
        End If
        '
        ' Campo: Cod
        '
        If oDR.Item("COD") IsNot DBNull.Value Then
            ' A COD loaded as Nothing would make Salva insert instead of update.
            obj._Cod = CType(oDR.Item("COD"), Integer?)
        Else
            obj._Cod = Nothing
        End If
        '
        ' Campo: Nome
        '
        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR.Item("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If
        '
        ' Campo: Tstamp
        '
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            ' Salva needs this value to update. An object not loaded through here has no TSTAMP to
            ' match.
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
        '
        ' Campo: UltimaAlteracao
        '
        If oDR.Item("ULTIMA_ALTERACAO") IsNot DBNull.Value Then
            obj._UltimaAlteracao = CType(oDR.Item("ULTIMA_ALTERACAO"), DateTime?)
        Else
            obj._UltimaAlteracao = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Saves obj to TIPOS_LAYOUT. With no _Cod it inserts and stores the new identity in obj._Cod.
    ''' Otherwise it updates the row with that COD, but only if TSTAMP has not changed since the
    ''' load. With Trans the caller owns the connection and the commit; without it this method
    ''' opens, commits and releases its own.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTipoLayout, Optional ByVal Trans As Object = Nothing)
        Dim bIncluindo As Boolean
        Dim bTransExterna As Boolean
        Dim oCon As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing


        If Trans Is Nothing Then
            '
            ' A transação é interna. Este método deve abrí-la e fechá-la antes do retorno.
            '
            bTransExterna = False
            '
            ' Conecta no BD
            '
            Try
                oCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                '
                ' Houve falha ao conectar no BD.
                ' Encerra tratamento informando ao chamador.
                '
                Throw New ApplicationException("Layout: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            '
            ' A Transação é externa. A transação e a conexão são resposabilidades do chamador.
            ' Assume a conexão da transação como a conexão deste commando e não se envolve no fechamento da conexão
            '
            bTransExterna = True
            oCon = Trans.Connection
        End If

        Try
            Dim oFld As SqlCommand

            If Not bTransExterna Then
                '
                ' Assumimos responsabilidade de iniciar e finalizar a transação
                '
                Trans = oCon.BeginTransaction()
            End If
            '
            ' Inicia objeto command para instruções INSERT, 
            ' UPDATE ou DELETE. Objeto é nothing a cada uso.
            '
            Using oCmd As New SqlClient.SqlCommand
                '
                ' Associa conexão ao comando
                '
                oCmd.Connection = oCon

                '
                ' Associa transação ao comando
                '
                oCmd.Transaction = Trans

                ' Inicia SQL statement
                '
                sb = New StringBuilder()

                ' oFld is the same command as oCmd, so parameters added through either name belong
                ' to one command.
                oFld = oCmd
                '
                ' Se o Cod é nulo, gera comando sql de INSERT, 
                ' caso contrário, gera comando sql de UPDATE,
                ' nas duas situações associando ao comando acima.
                '
                If Not obj._Cod.HasValue Then
                    bIncluindo = True
                    sb.Append("INSERT INTO TIPOS_LAYOUT( ")
                    sb.Append(Chr(9)).Append("ATIVO ")
                    sb.Append(Chr(9)).Append(",NOME ")
                    sb.Append(Chr(9)).Append(",ULTIMA_ALTERACAO ")
                    sb.Append(") VALUES ( ")
                    sb.Append(Chr(9)).Append("@ATIVO ")
                    sb.Append(Chr(9)).Append(",@NOME ")
                    ' ULTIMA_ALTERACAO is always set by the server clock on insert and update, so
                    ' obj._UltimaAlteracao is never written.
                    sb.Append(Chr(9)).Append(",GETDATE() ")
                    sb.Append(") ")


                Else

                    sb.Append("UPDATE TIPOS_LAYOUT SET ")
                    sb.Append(Chr(9)).Append("ATIVO = @ATIVO ")
                    sb.Append(Chr(9)).Append(",NOME = @NOME ")
                    sb.Append(Chr(9)).Append(",ULTIMA_ALTERACAO = GETDATE() ")
                    sb.Append("WHERE").Append(Chr(9)).Append("COD = @COD ")
                    oFld.Parameters.AddWithValue("@COD", obj._Cod.Value)
                    sb.Append("AND").Append(Chr(9)).Append("@TSTAMP = CAST([TSTAMP] AS INT) ")
                    oFld.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                End If

                '
                ' Se o campo Ativo não é nulo, cria comando sql e passa valor para o parâmetro.
                ' caso contrário, passa null.
                '
                If obj._Ativo.HasValue Then
                    oFld.Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
                Else
                    ' A NULL _Ativo is sent as a typed Bit parameter carrying DBNull.
                    oFld.Parameters.Add("@ATIVO", SqlDbType.Bit)
                    oFld.Parameters("@ATIVO").Value = DBNull.Value
                End If
                '
                ' Se o campo Nome é não nulo ou não vazio, 
                ' cria comando sql e passa valor para o parâmetro.
                ' caso contrário, passa null.
                '
                If obj._Nome <> String.Empty Then
                    ' Nothing and an empty Nome both fail the test above and are stored as NULL. A
                    ' NULL NOME loads back as an empty string, so the round trip keeps it NULL.
                    oFld.Parameters.AddWithValue("@NOME", obj._Nome)
                Else
                    oFld.Parameters.Add("@NOME", SqlDbType.VarChar)
                    oFld.Parameters("@NOME").Value = DBNull.Value
                End If

                '
                ' Finaliza comando sql e executa a instrução
                ' Gera conentário dizendo que o registro foi alterado por outra transação
                ' caso o comando não tenha afetado nenhuma linha
                '
                oCmd.CommandText = sb.ToString()
                ' An INSERT that succeeds affects one row, so zero rows here comes from the UPDATE
                ' branch.
                If oCmd.ExecuteNonQuery = 0 Then
                    oEx = New ApplicationException( _
                        "Este Layout foi alterado recentemente por outro usuário. " & _
                        "Por favor atualize esta informação e tente novamente.")
                    '
                    ' Se a transação é interna, cancela, libera e apaga a transação
                    '
                    If Not bTransExterna Then
                        ' Only a transaction begun here is rolled back. With an external
                        ' transaction the caller must roll back.
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    ' The jump leaves the Using and the Try blocks, so the command is disposed and
                    ' the Finally releases an internal connection. The exception is then thrown at
                    ' finalizar instead of passing through the Catch blocks.
                    GoTo finalizar
                End If
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TIPOS_LAYOUT WHERE COD = " & If(bIncluindo, "@@IDENTITY", "@COD")
                obj._Tstamp = CInt(oCmd.ExecuteScalar)
                oFld = Nothing
                '
                ' Se o comando SQL é uma inclusão, busca o pk do registro inserido.
                ' Inicia limpando os parâmetros do comando e atribuindo o SELECT @@IDENTITY
                ' como instrução sql.
                ' Finalmente, atribui o valor do PK obtido ao objeto de negócio
                '
                If bIncluindo Then
                    ' The INSERT parameters are cleared because SELECT @@IDENTITY takes none. It
                    ' runs on the same connection and transaction, so it sees the row just
                    ' inserted.
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY is the last identity value produced on this connection in any
                    ' scope. It stays the new COD only while nothing else, such as an insert
                    ' trigger, generates an identity between the INSERT and this SELECT.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._Cod = New Nullable(Of Integer)(CInt(oCmd.ExecuteScalar))
                End If
            End Using
            ' _Cod and _Tstamp are written back to obj. _UltimaAlteracao keeps the value read
            ' before the save.
            If Not bTransExterna Then
                '
                ' Se a transação é interna, termina, libera e apaga a transação
                '
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            '
            ' Houve falha durante a atualização.
            ' Verifica se foi erro de chave duplicada
            '
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                '
                ' Constraint de unique key
                '
                oEx = New ApplicationException( _
                    "Este Layout já está cadastrado no sistema. Digite outro Nome.  ", ex)
            Else
                '
                ' Outro erro de banco de dados
                '
                oEx = New ApplicationException( _
                    "Erro durante a gravação do Layout. ", ex)
            End If
            ' SQL errors 2601 (duplicate key in a unique index) and 2627 (unique or primary key
            ' constraint) are reported as an already registered Nome. The internal transaction is
            ' rolled back in either case, and an external one is left to the caller.
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                '
                ' Se a transação é interna, cancela, libera e apaga a transação
                '
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The Finally still runs and releases an internal connection, so finalizar is not
            ' reached on this path.
            Throw oEx
        Catch ex As Exception
            '
            ' Houve falha durante a atualização.
            '
            oEx = New ApplicationException( _
                "Erro durante a gravação do Layout. ", ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                '
                ' Se a transação é interna, cancela, libera e apaga a transação
                '
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Finally
            If bIncluindo AndAlso oEx IsNot Nothing Then obj._Cod = Nothing
            '
            ' Libera conexão, caso tenha sido aberta nesta rotina
            '
            If Not bTransExterna Then
                '
                ' Libera conexão com o BD
                '
                DBControl.ReleaseDBConnection(oCon)
            End If

        End Try
finalizar:
        '
        ' Verifica se há erro recebido do bloco try/catch acima 
        ' e passa para quem chamou este método
        '
        If oEx IsNot Nothing Then Throw oEx

    End Sub

    ''' <summary>
    ''' Deletes the row whose COD is obj._Cod, with no TSTAMP check. Zero rows affected raises no
    ''' error, and obj is not changed. An empty _Cod makes .Value throw inside the Try, and it is
    ''' reported as a removal error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTipoLayout, Optional ByVal Trans As Object = Nothing)
        Dim bTransExterna As Boolean
        Dim oCon As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing

        If Trans Is Nothing Then
            bTransExterna = False
            '
            ' Conecta no BD
            '
            Try
                oCon = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                '
                ' Houve falha ao conectar no BD.
                ' Encerra tratamento informando ao chamador.
                '
                Throw New ApplicationException("Layout: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bTransExterna = True
            oCon = Trans.Connection
        End If

        Try
            If Not bTransExterna Then
                Trans = oCon.BeginTransaction()
            End If
            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oCon
                oCmd.Transaction = Trans
                sb = New StringBuilder()

                sb.Append("DELETE FROM TIPOS_LAYOUT ")
                sb.Append("WHERE").Append(Chr(9)).Append("COD = @COD ")
                ' The row count from ExecuteNonQuery below is not used, so deleting an already
                ' removed layout succeeds silently.
                oCmd.Parameters.AddWithValue("@COD", obj._Cod.Value)
                oCmd.CommandText = sb.ToString()
                oCmd.ExecuteNonQuery()
            End Using

            If Not bTransExterna Then
                '
                ' Se a transação é interna, termina, libera e apaga a transação
                '
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlClient.SqlException
            '
            ' Houve falha durante a atualização.
            ' Verifica se foi erro de integridade referencial
            '
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                '
                ' Constraint de referencial
                '
                oEx = New ApplicationException( _
                    "Este Layout não pode ser removido porque outros objetos dependem dele.", ex)
            Else
                '
                ' Outro erro de banco de dados
                '
                oEx = New ApplicationException( _
                    "Erro durante a remoção do Layout. ", ex)
            End If
            ' SQL error 547 is the error for a statement that conflicts with a constraint, which
            ' covers FOREIGN KEY and CHECK constraints. It is reported as the layout still being
            ' referenced.
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                '
                ' Se a transação é interna, cancela, libera e apaga a transação
                '
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            '
            ' Houve falha durante a atualização.
            '
            oEx = New ApplicationException( _
                "Erro durante a remoção do Layout. ", ex)
            If Not bTransExterna AndAlso Trans IsNot Nothing Then
                '
                ' Se a transação é interna, cancela, libera e apaga a transação
                '
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Both Catch blocks store the error instead of throwing, so an internal connection is
        ' released here before oEx is rethrown.
        If Not bTransExterna Then
            '
            ' Libera conexão com o BD
            '
            DBControl.ReleaseDBConnection(oCon)
        End If
        '
        ' Verifica se há erro recebido do bloco try/catch acima 
        ' e passa para quem chamou este método
        '
        If oEx IsNot Nothing Then Throw oEx
    End Sub


End Class
