' Reads and writes rows of MATERIAIS_TIPOS_PRIMARIOS_REMOCOES for BOMaterialTipoPrimarioRemocao
' objects, with COD_MTP as the key. The read methods share one pipeline: SqlSelect supplies the
' column list, MontaFiltros adds optional WHERE conditions and parameters, and CarregaDR copies
' each row into an object. Carrega, CarregaArray and CarregaDT differ only in whether they return
' one object, an array or a DataTable. Inserts and deletes run inside a transaction driven through
' the BOOpcoes instance. Every public method keeps the same order: obtain Opcoes, call
' InicializaConnection, run the command, convert any error through Opcoes, call
' FinalizaConnection, and only then rethrow.
Imports TeldeRex

Public Class DBMaterialTipoPrimarioRemocao

    Friend BOMaterialTipoPrimarioRemocao As Object

#Region "FUNÇÕES ESPECÍFICAS"

    ''' <summary>
    ''' Fills obj from the row whose COD_MTP equals CodMtp and returns True. When no row matches it
    ''' returns False and leaves obj untouched. If several rows matched, only the first would be
    ''' read.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOMaterialTipoPrimarioRemocao, ByVal CodMtp As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim strSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing  'objeto de exceção a ser utilizado
        Dim oDR As SqlClient.SqlDataReader = Nothing   'objeto que receberá o resultado da consulta
        Dim bCarregou As Boolean = False   'variável que indica se o objeto foi carregado
        '
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisTiposPrimariosRemocoesSingular"), eGenero.Masculino)
        '
        Try
            strSQL = New System.Text.StringBuilder
            strSQL.Append(SqlSelect)
            ' SqlSelect ends with the alias P and a trailing space, so this WHERE can follow it
            ' directly. The column is left unqualified because only one table is read.
            strSQL.Append("WHERE  COD_MTP = @COD_MTP ")
            '
            '
            Using oCmd As New SqlClient.SqlCommand
                '
                '
                oCmd.Parameters.AddWithValue("@COD_MTP", CodMtp)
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
            ' On failure the reader may still be open, so it is closed first. The converted
            ' exception is stored rather than thrown, so that FinalizaConnection still runs before
            ' it leaves the method.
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
    ''' Returns every row matching Filtro as new objects, at most MaxReg of them when MaxReg is
    ''' positive. When nothing matches, the result is a zero-length array rather than Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialTipoPrimarioRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialTipoPrimarioRemocao()
        '
        Dim strSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing  'objeto de exceção a ser utilizado
        Dim oDR As SqlClient.SqlDataReader = Nothing   'objeto que receberá o resultado da consulta
        Dim bWhere As Boolean = False   'variável que indica se já foi incluído WHERE na query
        Dim alObjetos As New ArrayList         'arraylist utilizado para retorno do método
        '
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisTiposPrimariosRemocoesSingular"), eGenero.Masculino)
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
                    Dim obj As BOMaterialTipoPrimarioRemocao
                    '
                    While oDR.Read
                        ' A new instance is needed for each row because CarregaDR overwrites
                        ' fields. Reusing one object would leave every array slot pointing at the
                        ' last row.
                        obj = New BOMaterialTipoPrimarioRemocao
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
        Return alObjetos.ToArray(GetType(BOMaterialTipoPrimarioRemocao))
        '
    End Function

    ''' <summary>
    ''' Builds the same query as CarregaArray but returns the rows as a DataTable filled by
    ''' ExecutaDataAdapter, so there is no reader to close on failure. On error, the converted
    ''' exception is thrown instead of returning a table.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialTipoPrimarioRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        '
        Dim strSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing  'objeto de exceção a ser utilizado
        Dim bWhere As Boolean = False   'variável que indica se já foi incluído WHERE na query
        Dim dt As New DataTable
        '
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisTiposPrimariosRemocoesSingular"), eGenero.Masculino)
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

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialTipoPrimarioRemocao, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        '
        If Filtro Is Nothing Then Exit Sub
        '
        If Filtro.CodMtp.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The P alias is defined by the FROM in SqlSelect and by the DELETE in RemoveAll. Both
            ' must keep it for these conditions to resolve.
            sb.Append("	P.COD_MTP = @CodMtp ")
            oCmd.Parameters.AddWithValue("@CodMtp", Filtro.CodMtp.Value)
        End If
        '
        If Filtro.CodMtpI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_MTP >= @CodMtpI ")
            oCmd.Parameters.AddWithValue("@CodMtpI", Filtro.CodMtpI.Value)
        End If
        '
        If Filtro.CodMtpF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_MTP <= @CodMtpF ")
            oCmd.Parameters.AddWithValue("@CodMtpF", Filtro.CodMtpF.Value)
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
    ''' This is the column list shared by all reads. The text starts with "SELECT" so TOP can be
    ''' inserted, and it ends with a space so WHERE text can be appended without a separator.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim strSQL As New System.Text.StringBuilder
        strSQL.Append("SELECT	COD_MTP ")
        strSQL.Append("	,DATAHORA ")
        ' TSTAMP is cast to INT in SQL so that the reader returns a value that fits the Integer?
        ' field assigned in CarregaDR.
        strSQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        strSQL.Append("FROM	MATERIAIS_TIPOS_PRIMARIOS_REMOCOES P ")
        '
        Return strSQL.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's backing fields. A DBNull column becomes an empty
    ''' nullable instead of raising a conversion error. The column names must match those selected
    ''' in SqlSelect.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOMaterialTipoPrimarioRemocao)
        '
        If oDR("COD_MTP") IsNot DBNull.Value Then
            obj._CodMtp = oDR("COD_MTP")
        Else
            obj._CodMtp = New Integer?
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
    ''' Inserts obj as a new row, taking only COD_MTP from obj; the server sets DATAHORA with
    ''' GETDATE() and TSTAMP is not written. obj is not refreshed afterwards, so its Datahora and
    ''' Tstamp keep their old values until it is reloaded with Carrega.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOMaterialTipoPrimarioRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim strSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing  'objeto de exceção a ser utilizado
        '
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisTiposPrimariosRemocoesSingular"), eGenero.Masculino)
        ' This is read before IniciaTransacao. When True, the transaction belongs to the caller,
        ' so this method neither commits nor rolls back.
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
                    strSQL.Append("INSERT INTO MATERIAIS_TIPOS_PRIMARIOS_REMOCOES( ")
                    strSQL.Append("	COD_MTP ")
                    strSQL.Append("	,DATAHORA ")
                    strSQL.Append(") VALUES ( ")
                    strSQL.Append("	@COD_MTP ")
                    strSQL.Append("	,GETDATE() ")
                    ' Reading _CodMtp.Value on the next line throws when obj has no code. That
                    ' exception lands in the Catch and is reported through ExceptionInSalva.
                    strSQL.Append(") ")
                    '
                    .Parameters.AddWithValue("@COD_MTP", obj._CodMtp.Value)
                    '
                    '
                    'mesmo procedimento para executar o comando sql
                    '
                    If Opcoes.ExecutaNonQuery(oCmd, strSQL.ToString) = 0 Then
                        ' Zero affected rows counts as a failure. The exception is built, a
                        ' transaction started here is rolled back, and Exit Try skips the commit;
                        ' Finally then closes the connection, and the stored exception is thrown
                        ' after End Try.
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
            ' Unlike the read methods, this path throws the converted exception inside the Catch,
            ' after the rollback. Finally still closes the connection.
            Excecao = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisTiposPrimariosRemocoesColCOD_MTP")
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
    ''' Deletes the row carrying obj's COD_MTP. The affected-row count is not checked, so a code
    ''' that matches no row completes without error, unlike Salva.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOMaterialTipoPrimarioRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim strSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing  'objeto de exceção a ser utilizado
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisTiposPrimariosRemocoesSingular"), eGenero.Masculino)
        Dim bTransExt As Boolean = Opcoes.bTExterna
        '
        Try
            '---------------------------------------------------------------------------------
            'se já estiver em transação, então não irá iniciar uma nova!
            Opcoes.IniciaTransacao()
            '-------------------------------------------------------------------------------------------
            Using oCmd As New SqlClient.SqlCommand
                strSQL = New System.Text.StringBuilder
                strSQL.Append("DELETE FROM MATERIAIS_TIPOS_PRIMARIOS_REMOCOES ")
                strSQL.Append("WHERE	COD_MTP = @COD_MTP ")
                '
                oCmd.Parameters.AddWithValue("@COD_MTP", obj._CodMtp.Value)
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
            ' The error is converted and held until after Finally, so the connection is closed
            ' before the exception leaves the method.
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
    ''' Deletes every row matching Filtro in a single statement. A Nothing filter, or one with no
    ''' value set, produces a DELETE with no WHERE and so removes every row of the table.
    ''' </summary>
    Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialTipoPrimarioRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim strSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing  'objeto de exceção a ser utilizado
        '
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisTiposPrimariosRemocoesSingular"), eGenero.Masculino)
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
                    ' The P alias lets MontaFiltros reuse its P-qualified conditions here. The
                    ' literal False passed as bWhere makes the first condition start with WHERE.
                    strSQL.Append("DELETE P FROM MATERIAIS_TIPOS_PRIMARIOS_REMOCOES P ")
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
