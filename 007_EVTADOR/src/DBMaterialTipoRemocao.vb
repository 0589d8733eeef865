' Reads and writes rows of MATERIAIS_TIPOS_REMOCOES for BOMaterialTipoRemocao objects, with COD_MT
' as the key. SqlSelect, MontaFiltros and CarregaDR together form the read path: column list,
' optional WHERE conditions with parameters, and the copy of each row into an object. Carrega
' returns one object, CarregaArray an array and CarregaDT a DataTable. Salva, Remove and RemoveAll
' run inside a transaction that is committed only when the BOOpcoes instance did not already carry
' one. Each public method closes its connection through FinalizaConnection before any converted
' exception is rethrown.
Imports TeldeRex

Public Class DBMaterialTipoRemocao

    Friend BOMaterialTipoRemocao As Object

#Region "FUNÇÕES ESPECÍFICAS"

    ''' <summary>
    ''' Loads obj from the row with COD_MT = CodMt and returns True. It returns False, with obj
    ''' unchanged, when no such row exists, and only the first row read is used.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOMaterialTipoRemocao, ByVal CodMt As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim strSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing  'objeto de exceção a ser utilizado
        Dim oDR As SqlClient.SqlDataReader = Nothing   'objeto que receberá o resultado da consulta
        Dim bCarregou As Boolean = False   'variável que indica se o objeto foi carregado
        '
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        ' The connection must be initialised on Opcoes before any Executa call. Opcoes comes from
        ' BOOpcoes.InicializaMAT when the caller passed Nothing.
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisTipoRemocoesSingular"), eGenero.Masculino)
        '
        Try
            strSQL = New System.Text.StringBuilder
            strSQL.Append(SqlSelect)
            ' This relies on SqlSelect ending with "P " so the WHERE joins cleanly. COD_MT needs
            ' no alias because the query reads a single table.
            strSQL.Append("WHERE  COD_MT = @COD_MT ")
            '
            '
            Using oCmd As New SqlClient.SqlCommand
                '
                '
                oCmd.Parameters.AddWithValue("@COD_MT", CodMt)
                '
                '
                oDR = Opcoes.ExecutaDataReader(oCmd, strSQL.ToString)
                '
                If oDR.Read Then
                    '
                    bCarregou = True
                    '
                    '-----carrega os dados
                    CarregaDR(oDR, obj)
                    '-----carrega os dados
                    '
                End If
                '
                '
                oDR.Close()
                '
            End Using
            '
        Catch ex As Exception
            ' The reader may still be open when an error occurs, so it is closed first. The
            ' exception is kept in Excecao and thrown only after FinalizaConnection.
            DBControl.FechaDataReader(oDR)
            Excecao = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        '
        'fecha conexão com o banco
        Opcoes.FinalizaConnection(False)
        '
        If Not Excecao Is Nothing Then Throw Excecao
        '
        Return bCarregou
        '
    End Function


    ''' <summary>
    ''' Builds one new object per matching row and returns them as an array. MaxReg above zero caps
    ''' the count, and no matches yields an empty array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialTipoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialTipoRemocao()
        '
        Dim strSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing  'objeto de exceção a ser utilizado
        Dim oDR As SqlClient.SqlDataReader = Nothing   'objeto que receberá o resultado da consulta
        Dim bWhere As Boolean = False   'variável que indica se já foi incluído WHERE na query
        Dim alObjetos As New ArrayList         'arraylist utilizado para retorno do método
        '
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisTipoRemocoesSingular"), eGenero.Masculino)
        '
        Try
            '
            Using oCmd As New SqlClient.SqlCommand
                '
                With oCmd
                    '
                    strSQL = New System.Text.StringBuilder
                    strSQL.Append(SqlSelect)
                    '
                    '----- retorno máximo
                    If MaxReg > 0 Then
                        strSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                    End If
                    '-----------------
                    MontaFiltros(Filtro, strSQL, oCmd, bWhere)
                    '
                    oDR = Opcoes.ExecutaDataReader(oCmd, strSQL.ToString)
                    '
                    Dim obj As BOMaterialTipoRemocao
                    '
                    While oDR.Read
                        ' A fresh object per row is required because CarregaDR overwrites the
                        ' fields. Otherwise every array entry would end up as the last row.
                        obj = New BOMaterialTipoRemocao
                        CarregaDR(oDR, obj)
                        alObjetos.Add(obj)
                    End While
                    '
                    oDR.Close() : oDR = Nothing
                    '
                End With
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            Excecao = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        'fecha conexão com o banco
        Opcoes.FinalizaConnection(False)
        '
        If Not Excecao Is Nothing Then Throw Excecao
        '
        Return alObjetos.ToArray(GetType(BOMaterialTipoRemocao))
        '
    End Function

    ''' <summary>
    ''' Runs the same filtered query as CarregaArray through ExecutaDataAdapter and returns the
    ''' DataTable. Because no reader is held, the Catch only converts the error.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialTipoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        '
        Dim strSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing  'objeto de exceção a ser utilizado
        Dim bWhere As Boolean = False   'variável que indica se já foi incluído WHERE na query
        Dim dt As New DataTable
        '
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisTipoRemocoesSingular"), eGenero.Masculino)
        '
        Try
            '
            Using oCmd As New SqlClient.SqlCommand
                '
                With oCmd
                    '
                    strSQL = New System.Text.StringBuilder
                    strSQL.Append(SqlSelect)
                    '
                    '----- retorno máximo
                    If MaxReg > 0 Then
                        strSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                    End If
                    '-----------------
                    MontaFiltros(Filtro, strSQL, oCmd, bWhere)
                    '
                    dt = Opcoes.ExecutaDataAdapter(oCmd, strSQL.ToString)
                    '
                End With
            End Using
        Catch ex As Exception
            Excecao = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        'fecha conexão com o banco
        Opcoes.FinalizaConnection(False)
        '
        If Not Excecao Is Nothing Then Throw Excecao
        '
        Return dt
        '
    End Function

#End Region

#Region "PROCEDIMENTOS DE DADOS"

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialTipoRemocao, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        '
        If Filtro Is Nothing Then Exit Sub
        '
        If Filtro.CodMt.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The conditions use the alias P, which both SqlSelect and the DELETE in RemoveAll
            ' declare. Renaming it in one place breaks these conditions.
            sb.Append("	P.COD_MT = @CodMt ")
            oCmd.Parameters.AddWithValue("@CodMt", Filtro.CodMt.Value)
        End If
        '
        If Filtro.CodMtI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_MT >= @CodMtI ")
            oCmd.Parameters.AddWithValue("@CodMtI", Filtro.CodMtI.Value)
        End If
        '
        If Filtro.CodMtF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_MT <= @CodMtF ")
            oCmd.Parameters.AddWithValue("@CodMtF", Filtro.CodMtF.Value)
        End If
        '
        If Filtro.Datahora.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA = @Datahora ")
            oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
        End If
        '
        If Filtro.DatahoraI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA >= @DatahoraI ")
            oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
        End If
        '
        If Filtro.DatahoraF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATAHORA <= @DatahoraF ")
            oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
        End If
        '
    End Sub

    ''' <summary>
    ''' Supplies the column list for every read. It begins with "SELECT" for the TOP insertion and
    ''' ends with a space so WHERE text can follow.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim strSQL As New System.Text.StringBuilder
        strSQL.Append("SELECT	COD_MT ")
        strSQL.Append("	,DATAHORA ")
        ' The cast to INT lets the reader value be assigned to the Integer? field in CarregaDR.
        strSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        strSQL.Append("FROM	MATERIAIS_TIPOS_REMOCOES P ")
        '
        Return strSQL.ToString
    End Function

    ''' <summary>
    ''' Maps the current row onto obj's backing fields. A DBNull value turns into an empty nullable
    ''' rather than a failed conversion, and the column names here must stay in step with SqlSelect.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOMaterialTipoRemocao)
        '
        If oDR("COD_MT") IsNot DBNull.Value Then
            obj._CodMt = oDR("COD_MT")
        Else
            obj._CodMt = New Integer?
        End If
        '
        If oDR("DATAHORA") IsNot DBNull.Value Then
            obj._Datahora = oDR("DATAHORA")
        Else
            obj._Datahora = New Date?
        End If
        '
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = New Integer?
        End If
        '
    End Sub

#End Region

#Region "PROCEDIMENTOS DE MANUTENCAO"

    ''' <summary>
    ''' Inserts a new row for obj. COD_MT comes from obj, DATAHORA from the server's GETDATE(), and
    ''' TSTAMP is not supplied. obj itself is not updated, so reload it with Carrega to see the
    ''' stored Datahora and Tstamp.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOMaterialTipoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim strSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing  'objeto de exceção a ser utilizado
        '
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisTipoRemocoesSingular"), eGenero.Masculino)
        ' This is captured before IniciaTransacao. When True, committing or rolling back is left
        ' to whoever owns the transaction.
        Dim bTransExt As Boolean = Opcoes.bTExterna
        '
        Try
            '---------------------------------------------------------------------------------
            'se já estiver em transação, então não irá iniciar uma nova!
            Opcoes.IniciaTransacao()
            '-------------------------------------------------------------------------------------------
            '
            Using oCmd As New SqlClient.SqlCommand
                '
                With oCmd               'para controle do comando SQL
                    strSQL = New System.Text.StringBuilder      'inicia o objeto strSQL
                    '
                    'monta SQL para inserção de dados
                    strSQL.Append("INSERT INTO MATERIAIS_TIPOS_REMOCOES( ")
                    strSQL.Append("	COD_MT ")
                    strSQL.Append("	,DATAHORA ")
                    strSQL.Append(") VALUES ( ")
                    strSQL.Append("	@COD_MT ")
                    strSQL.Append("	,GETDATE() ")
                    ' The next line reads _CodMt.Value, which throws if obj has no code. The Catch
                    ' then reports that error through ExceptionInSalva.
                    strSQL.Append(") ")
                    '
                    .Parameters.AddWithValue("@COD_MT", obj._CodMt.Value)
                    '
                    '
                    'mesmo procedimento para executar o comando sql
                    '
                    If Opcoes.ExecutaNonQuery(oCmd, strSQL.ToString) = 0 Then
                        ' An insert that affects no rows is treated as an error. Exit Try skips
                        ' the commit, Finally closes the connection, and the exception stored here
                        ' is thrown after End Try.
                        Excecao = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not bTransExt Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If
                    '
                End With
            End Using
            '------------------------------Final da Transação-------------------------------------------
            If Not bTransExt Then
                Opcoes.CommitTransacao(True)
            End If
            '----------------------------------------------------------------------------------
        Catch ex As Exception
            ' The last argument is the COD_MT column key handed to ExceptionInSalva. The converted
            ' exception is thrown from inside the Catch once any local rollback is done.
            Excecao = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisTipoRemocoesColCOD_MT")
            '
            If Not bTransExt Then
                Opcoes.RollbackTransacao(True)
            End If
            '
            Throw Excecao
        Finally
            '------------------------------------------------------------------------------
            'fecha conexão com o banco
            Opcoes.FinalizaConnection(True)
            '------------------------------------------------------------------------------
        End Try
        '
        If Not Excecao Is Nothing Then Throw Excecao
        '
    End Sub
#End Region

#Region "PROCEDIMENTOS DE EXCLUSÃO"

    ''' <summary>
    ''' Deletes the row with obj's COD_MT. The count returned by ExecutaNonQuery is ignored, so
    ''' deleting a code that no longer exists is not an error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOMaterialTipoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim strSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing  'objeto de exceção a ser utilizado
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisTipoRemocoesSingular"), eGenero.Masculino)
        Dim bTransExt As Boolean = Opcoes.bTExterna
        '
        Try
            '---------------------------------------------------------------------------------
            'se já estiver em transação, então não irá iniciar uma nova!
            Opcoes.IniciaTransacao()
            '-------------------------------------------------------------------------------------------
            Using oCmd As New SqlClient.SqlCommand
                strSQL = New System.Text.StringBuilder
                strSQL.Append("DELETE FROM MATERIAIS_TIPOS_REMOCOES ")
                strSQL.Append("WHERE	COD_MT = @COD_MT ")
                '
                oCmd.Parameters.AddWithValue("@COD_MT", obj._CodMt.Value)
                '
                Opcoes.ExecutaNonQuery(oCmd, strSQL.ToString)
                '
            End Using
            '------------------------------------------------------------------------------
            If Not bTransExt Then
                Opcoes.CommitTransacao(True)
            End If
            '-------------------------------------------------------------------------------------------
        Catch ex As Exception
            ' The exception is held rather than thrown here, so the Finally closes the connection
            ' before it propagates.
            Excecao = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            '
            If Not bTransExt Then
                Opcoes.RollbackTransacao(True)
            End If
            '
        Finally
            '------------------------------------------------------------------------------
            'fecha conexão com o banco
            Opcoes.FinalizaConnection(True)
            '------------------------------------------------------------------------------

        End Try
        '
        If Not Excecao Is Nothing Then Throw Excecao
        '
    End Sub

    ''' <summary>
    ''' Deletes all rows matching Filtro in one statement. With a Nothing filter, or no filter
    ''' values set, no WHERE is added and the whole table is emptied.
    ''' </summary>
    Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialTipoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim strSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing  'objeto de exceção a ser utilizado
        '
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisTipoRemocoesSingular"), eGenero.Masculino)
        Dim bTransExt As Boolean = Opcoes.bTExterna
        '
        Try
            '---------------------------------------------------------------------------------
            'se já estiver em transação, então não irá iniciar uma nova!
            Opcoes.IniciaTransacao()
            '-------------------------------------------------------------------------------------------
            Using oCmd As New SqlClient.SqlCommand
                With oCmd
                    strSQL = New System.Text.StringBuilder
                    ' The alias P lets the P-qualified conditions from MontaFiltros apply to the
                    ' delete. The literal False passed as bWhere makes the first condition start
                    ' with WHERE.
                    strSQL.Append("DELETE P FROM MATERIAIS_TIPOS_REMOCOES P ")
                    '
                    MontaFiltros(Filtro, strSQL, oCmd, False)
                    Opcoes.ExecutaNonQuery(oCmd, strSQL.ToString)
                    '
                End With
            End Using
            '------------------------------------------------------------------------------
            If Not bTransExt Then
                Opcoes.CommitTransacao(True)
            End If
            '-------------------------------------------------------------------------------------------
        Catch ex As Exception
            Excecao = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            '
            If Not bTransExt Then
                Opcoes.RollbackTransacao(True)
            End If
            '
        Finally
            '------------------------------------------------------------------------------
            'fecha conexão com o banco
            Opcoes.FinalizaConnection(True)
            '------------------------------------------------------------------------------
        End Try
        '
        If Not Excecao Is Nothing Then Throw Excecao
        '
    End Sub

#End Region

End Class
