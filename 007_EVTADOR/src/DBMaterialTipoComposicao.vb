' Reads and writes rows of the MATERIAIS_TIPOS_COMPOSICAO table through a BOOpcoes object, which
' handles the connection, the transaction and the translation of errors. Every public method takes
' the same steps in the same order. It takes or creates a BOOpcoes and calls InicializaConnection.
' It does its work inside Try and turns any failure into an ApplicationException with the matching
' Opcoes.ExceptionIn* call. It calls FinalizaConnection and only then throws. The query methods
' share SqlSelect for the column list, MontaFiltros for the WHERE clause and CarregaDR to copy a
' reader row into a BOMaterialTipoComposicao.
#Region "Imports"

Imports System.Data.SqlClient

Imports EVTADOR.DBControl

#End Region

Public Class DBMaterialTipoComposicao

    Friend BOMaterialTipoComposicao As Object

#Region "Métodos Públicos"

#Region "Carrega"

    ''' <summary>
    ''' Loads the row whose COD_MTC equals CodMtc into obj and returns True. When no row matches, it
    ''' returns False and leaves obj as it was. The exception is held in Excecao until
    ''' FinalizaConnection has run, so the connection is finalized on both the success path and the
    ''' error path.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOMaterialTipoComposicao, ByVal CodMtc As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

        Dim sSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' A caller that passes its own Opcoes keeps using that object and its connection state.
        ' Without one, InicializaMAT supplies a new one for this call only.
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMaterialTipoComposicaoSingular"), eGenero.Feminino)

        Try

            sSQL = New System.Text.StringBuilder
            sSQL.Append(SqlSelect())
            sSQL.Append("WHERE  COD_MTC = @COD_MTC ")

            Using oCmd As New SqlCommand()
                oCmd.Parameters.AddWithValue("@COD_MTC", CodMtc)
                oDR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString())
                ' Only the first row is read, and any further matching rows are ignored.
                If oDR.Read() Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' The reader may still be open if Read or CarregaDR failed, so it is handed to
            ' FechaDataReader before the error is translated.
            FechaDataReader(oDR)
            Excecao = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If Excecao IsNot Nothing Then
            Throw Excecao
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Looks up a row by the pair COD_MT and COD_MTP instead of by the key, and fills obj the same
    ''' way Carrega does. Both arguments must have values. Calling .Value on an empty Nullable
    ''' throws InvalidOperationException inside the Try, so the caller gets the consultation
    ''' exception rather than a False result.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOMaterialTipoComposicao, ByVal CodMt As System.Nullable(Of Integer), ByVal CodMtp As System.Nullable(Of Integer), Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

        Dim sSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMaterialTipoComposicaoSingular"), eGenero.Feminino)

        Try

            Using oCmd As New SqlCommand()

                sSQL = New System.Text.StringBuilder
                sSQL.Append(SqlSelect())
                sSQL.Append("WHERE  COD_MT = @COD_MT ")
                oCmd.Parameters.AddWithValue("@COD_MT", CodMt.Value)
                sSQL.Append("AND  COD_MTP = @COD_MTP ")
                oCmd.Parameters.AddWithValue("@COD_MTP", CodMtp.Value)

                oDR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString())
                If oDR.Read() Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR after Close means that a failure after this point passes Nothing to
                ' FechaDataReader instead of the closed reader.
                oDR = Nothing

            End Using

        Catch ex As Exception
            FechaDataReader(oDR)
            Excecao = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If Excecao IsNot Nothing Then
            Throw Excecao
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Fills a list object, reached late bound through Object, with one item per composition. The
    ''' text is the material type name and the primary type name joined by ' - ', and the value is
    ''' COD_MTC. Filtro narrows the rows just as it does in CarregaArray, codes found in
    ''' oExceptionList are left out, and a MaxReg above zero limits the count.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterialTipoComposicao, ByVal oExceptionList As Object, Optional Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)

        Dim sSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMaterialTipoComposicaoSingular"), eGenero.Feminino)

        Try

            Using oCmd As New SqlCommand
                sSQL = New System.Text.StringBuilder
                sSQL.Append("SELECT	")

                ' Example: MaxReg 20 gives "SELECT TOP 20 COD_MTC, ...". Zero or a negative value
                ' adds no limit.
                If MaxReg > 0 Then sSQL.AppendFormat("TOP {0} ", MaxReg.ToString)

                ' The two scalar subqueries look up the names by the row's COD_MT and COD_MTP. The
                ' alias P is needed here because MontaFiltros writes its conditions on P-prefixed
                ' columns.
                sSQL.Append("COD_MTC, (SELECT MT.NOME FROM MATERIAIS_TIPOS MT WHERE MT.COD_MT = P.COD_MT) + ' - ' + (SELECT MP.NOME FROM MATERIAIS_TIPOS_PRIMARIOS MP WHERE MP.COD_MTP = P.COD_MTP) ")
                sSQL.Append("FROM	MATERIAIS_TIPOS_COMPOSICAO AS P ")

                ' bWhere comes back True if MontaFiltros wrote a WHERE. That decides whether the
                ' exclusion below opens with WHERE or joins with AND.
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then

                    If Not bWhere Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSQL.Append(" AND ")
                    End If

                    sSQL.Append(" COD_MTC NOT IN ( ")

                    Dim sCodigos As New System.Text.StringBuilder
                    ' Each Value is parsed as Integer and appended as a number, so only the
                    ' number's text reaches the NOT IN list. A non-numeric Value throws here,
                    ' before the query runs. Example: values "4" and "17" give " COD_MTC NOT IN (
                    ' 4,17 ) ".
                    For Each li As SyleNia.ListItem In oExceptionList.Items
                        If sCodigos.Length > 0 Then sCodigos.Append(",")
                        sCodigos.Append(Integer.Parse(li.Value))
                    Next

                    sSQL.Append(sCodigos.ToString())

                    sSQL.Append(" ) ")

                End If

                ' ORDER BY 2 sorts by the composed display text, which is the second selected
                ' column, not by the code.
                sSQL.Append("ORDER BY 2 ")

                oDR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString)

                ' The list is cleared only after the query has run, so a failed query leaves the
                ' previous items in place.
                oList.Items.Clear()

                While oDR.Read()
                    ' Column 1, the display text, is passed first and column 0, COD_MTC, second.
                    oList.Items.Add(New SyleNia.ListItem(CStr(oDR(1)), CStr(oDR(0))))
                End While

                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            FechaDataReader(oDR)
            Excecao = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If Excecao IsNot Nothing Then
            Throw Excecao
        End If

    End Sub

    ''' <summary>
    ''' Returns every row that passes Filtro, each in a new BOMaterialTipoComposicao, in the order
    ''' the database returns them, since no ORDER BY is added. When nothing matches, the result is a
    ''' zero-length array rather than Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialTipoComposicao, Optional Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialTipoComposicao()

        Dim sSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim arColecao As New ArrayList

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMaterialTipoComposicaoSingular"), eGenero.Feminino)

        Try

            Using oCmd As New SqlCommand

                sSQL = New System.Text.StringBuilder
                sSQL.Append(SqlSelect())

                ' Replace acts on every "SELECT" in the builder. At this point the builder holds
                ' only SqlSelect's text, which has one SELECT, and the replacement runs before
                ' MontaFiltros adds anything. Example: MaxReg 50 turns the start into "SELECT TOP
                ' 50 COD_MT".
                If MaxReg > 0 Then sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))

                MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                oDR = Opcoes.ExecutaDataReader(oCmd, sSQL.ToString())

                While oDR.Read
                    Dim obj As New BOMaterialTipoComposicao
                    CarregaDR(oDR, obj)
                    arColecao.Add(obj)
                End While

                oDR.Close()
                oDR = Nothing

            End Using

        Catch ex As Exception
            FechaDataReader(oDR)
            Excecao = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If Excecao IsNot Nothing Then
            Throw Excecao
        End If

        ' ToArray with the element type builds a typed array, and CType exposes it as
        ' BOMaterialTipoComposicao().
        Return CType(arColecao.ToArray(GetType(BOMaterialTipoComposicao)), BOMaterialTipoComposicao())

    End Function

    ''' <summary>
    ''' Runs the same filtered query as CarregaArray, but returns the rows as the DataTable that
    ''' ExecutaDataAdapter produces. No reader is opened, so the Catch has none to close.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialTipoComposicao, Optional Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As System.Data.DataTable

        Dim sSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New System.Data.DataTable

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMaterialTipoComposicaoSingular"), eGenero.Feminino)

        Try

            Using oCmd As New SqlCommand

                sSQL = New System.Text.StringBuilder
                sSQL.Append(SqlSelect())

                If MaxReg > 0 Then sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))

                MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                dt = Opcoes.ExecutaDataAdapter(oCmd, sSQL.ToString())

            End Using

        Catch ex As Exception
            ' Any failure here, including one raised while MontaFiltros builds the clause, is
            ' translated and thrown after finalization, so no table is returned on that path.
            Excecao = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If Excecao IsNot Nothing Then
            Throw Excecao
        End If

        Return dt

    End Function

#End Region

#End Region

#Region "Métodos Internos e Protegidos"

    ''' <summary>
    ''' Adiciona filtros SQL ao filtro
    ''' </summary>
    ''' <param name="Filtro">Objeto com os filtros que devem ser aplicados</param>
    ''' <param name="sb">StringBuilder que será adicionada o texto SQL</param>
    ''' <param name="oCmd">Objeto SqlCommand onde deverão ser adicionados os parâmetros dos filtros</param>
    ''' <param name="bWhere">Indica se já contém Where no SQL</param>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialTipoComposicao, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        ' A Nothing Filtro adds no clause. Otherwise each filter property that has a value adds
        ' one condition on alias P. The first condition opens with WHERE and sets bWhere, later
        ' ones join with AND, and each binds its own parameter name, so an exact value and a range
        ' on the same column can be combined. Example: CodMt = 3 and QuantidadeI = 10 give " WHERE
        ' P.COD_MT = @CodMt AND P.QUANTIDADE >= @QuantidadeI ".
        If Filtro IsNot Nothing Then

            If Filtro.CodMt.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MT = @CodMt ")
                oCmd.Parameters.AddWithValue("@CodMt", Filtro.CodMt.Value)
            End If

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

            If Filtro.CodMtc.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MTC = @CodMtc ")
                oCmd.Parameters.AddWithValue("@CodMtc", Filtro.CodMtc.Value)
            End If

            If Filtro.CodMtcI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MTC >= @CodMtcI ")
                oCmd.Parameters.AddWithValue("@CodMtcI", Filtro.CodMtcI.Value)
            End If

            If Filtro.CodMtcF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MTC <= @CodMtcF ")
                oCmd.Parameters.AddWithValue("@CodMtcF", Filtro.CodMtcF.Value)
            End If

            If Filtro.CodMtp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MTP = @CodMtp ")
                oCmd.Parameters.AddWithValue("@CodMtp", Filtro.CodMtp.Value)
            End If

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

            If Filtro.CodUm.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_UM = @CodUm ")
                oCmd.Parameters.AddWithValue("@CodUm", Filtro.CodUm.Value)
            End If

            If Filtro.CodUmI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_UM >= @CodUmI ")
                oCmd.Parameters.AddWithValue("@CodUmI", Filtro.CodUmI.Value)
            End If

            If Filtro.CodUmF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_UM <= @CodUmF ")
                oCmd.Parameters.AddWithValue("@CodUmF", Filtro.CodUmF.Value)
            End If

            If Filtro.Quantidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.QUANTIDADE = @Quantidade ")
                oCmd.Parameters.AddWithValue("@Quantidade", Filtro.Quantidade.Value)
            End If

            If Filtro.QuantidadeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.QUANTIDADE >= @QuantidadeI ")
                oCmd.Parameters.AddWithValue("@QuantidadeI", Filtro.QuantidadeI.Value)
            End If

            If Filtro.QuantidadeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.QUANTIDADE <= @QuantidadeF ")
                oCmd.Parameters.AddWithValue("@QuantidadeF", Filtro.QuantidadeF.Value)
            End If

            ' Keeps rows whose TSTAMP, cast to INT the same way as in SqlSelect, is greater than
            ' the given value. The value is formatted into the SQL text rather than added to oCmd
            ' as a parameter.
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Retorna o inicio do SQL
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        ' Each query except the list query in CarregaListaAK1Excecao starts from this text. It
        ' ends after FROM with alias P and no WHERE, so MontaFiltros can append its clause. The
        ' column names, including the TSTAMP alias on the cast, must match the names CarregaDR
        ' reads.
        Dim SQL As New System.Text.StringBuilder

        SQL.Append("SELECT	COD_MT ")
        SQL.Append("	,COD_MTC ")
        SQL.Append("	,COD_MTP ")
        SQL.Append("	,COD_UM ")
        SQL.Append("	,QUANTIDADE ")
        SQL.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        SQL.Append("FROM	MATERIAIS_TIPOS_COMPOSICAO P ")

        Return SQL.ToString()

    End Function

    ''' <summary>
    ''' Carrega objeto com o SqlDataReader
    ''' </summary>
    ''' <param name="oDR">Objeto SqlDataReader</param>
    ''' <param name="obj">Referência ao objeto que será carregado</param>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOMaterialTipoComposicao)

        ' Columns are read by name, so their order in SqlSelect does not matter. DirectCast only
        ' unboxes and does not convert, so each column's database type must match its field: int
        ' columns go to Integer?, QUANTIDADE to Decimal?, and TSTAMP to Integer? because SqlSelect
        ' casts it to INT. DBNull becomes Nothing.
        If oDR("COD_MT") IsNot DBNull.Value Then
            obj._CodMt = DirectCast(oDR("COD_MT"), Integer?)
        Else
            obj._CodMt = Nothing
        End If

        If oDR("COD_MTC") IsNot DBNull.Value Then
            obj._CodMtc = DirectCast(oDR("COD_MTC"), Integer?)
        Else
            obj._CodMtc = Nothing
        End If

        If oDR("COD_MTP") IsNot DBNull.Value Then
            obj._CodMtp = DirectCast(oDR("COD_MTP"), Integer?)
        Else
            obj._CodMtp = Nothing
        End If

        If oDR("COD_UM") IsNot DBNull.Value Then
            obj._CodUm = DirectCast(oDR("COD_UM"), Integer?)
        Else
            obj._CodUm = Nothing
        End If

        If oDR("QUANTIDADE") IsNot DBNull.Value Then
            obj._Quantidade = DirectCast(oDR("QUANTIDADE"), Decimal?)
        Else
            obj._Quantidade = Nothing
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

#End Region

#Region " Métodos de manutenção "

    ''' <summary>
    ''' Inserts obj when _CodMtc is Nothing and otherwise updates the row with that key. It then
    ''' reads back into obj the new key (after an insert) and the stored TSTAMP. The work runs in a
    ''' transaction started through Opcoes.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOMaterialTipoComposicao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing
        Dim bInserindo As Boolean

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMaterialTipoComposicaoSingular"), eGenero.Feminino)

        ' This is read before IniciaTransacao, so it tells whether the caller already had a
        ' transaction open. When one was open, commit and rollback are left to the caller.
        Dim bIsTransExterna As Boolean = Opcoes.bTExterna

        Try

            Opcoes.IniciaTransacao()

            Using oCmd As New SqlCommand()

                sSQL = New System.Text.StringBuilder

                With oCmd
                    ' A Nothing key selects the INSERT. COD_MTC is not in the column list, because
                    ' its value comes from the database and is read back after the insert.
                    If obj._CodMtc Is Nothing Then
                        bInserindo = True
                        sSQL.Append("INSERT INTO MATERIAIS_TIPOS_COMPOSICAO( ")
                        sSQL.Append("	COD_MT ")
                        sSQL.Append("	,COD_MTP ")
                        sSQL.Append("	,COD_UM ")
                        sSQL.Append("	,QUANTIDADE ")
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append("	@COD_MT ")
                        sSQL.Append("	,@COD_MTP ")
                        sSQL.Append("	,@COD_UM ")
                        sSQL.Append("	,@QUANTIDADE ")
                        sSQL.Append(") ")
                    Else
                        sSQL.Append("UPDATE MATERIAIS_TIPOS_COMPOSICAO SET ")
                        sSQL.Append("	COD_MT = @COD_MT ")
                        sSQL.Append("	,COD_MTP = @COD_MTP ")
                        sSQL.Append("	,COD_UM = @COD_UM ")
                        sSQL.Append("	,QUANTIDADE = @QUANTIDADE ")
                        sSQL.Append("WHERE	COD_MTC = @COD_MTC ")
                        .Parameters.AddWithValue("@COD_MTC", obj._CodMtc.Value)
                        ' Optimistic concurrency: Tstamp holds the rowversion as read through
                        ' SqlSelect's CAST to INT, and the column is cast the same way here. If
                        ' another write changed the row after it was loaded, no row matches,
                        ' ExecutaNonQuery returns 0 and the check below raises. Changing either
                        ' cast without the other makes every update miss.
                        sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' Each nullable field becomes either its value or an explicit DBNull
                    ' parameter, so a field set to Nothing writes NULL to the column.
                    If obj._CodMt IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_MT", obj._CodMt.Value)
                    Else
                        .Parameters.Add("@COD_MT", SqlDbType.Int)
                        .Parameters("@COD_MT").Value = DBNull.Value
                    End If

                    If obj._CodMtp IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_MTP", obj._CodMtp.Value)
                    Else
                        .Parameters.Add("@COD_MTP", SqlDbType.Int)
                        .Parameters("@COD_MTP").Value = DBNull.Value
                    End If

                    If obj._CodUm IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_UM", obj._CodUm.Value)
                    Else
                        .Parameters.Add("@COD_UM", SqlDbType.Int)
                        .Parameters("@COD_UM").Value = DBNull.Value
                    End If

                    If obj._Quantidade IsNot Nothing Then
                        .Parameters.AddWithValue("@QUANTIDADE", obj._Quantidade.Value)
                    Else
                        .Parameters.Add("@QUANTIDADE", SqlDbType.Int)
                        .Parameters("@QUANTIDADE").Value = DBNull.Value
                    End If

                    ' Zero affected rows means the UPDATE found no row with both the key and the
                    ' loaded TSTAMP, or the INSERT added nothing. The exception is recorded and a
                    ' transaction owned here is rolled back. Exit Try then skips the read-back,
                    ' Finally runs, and the Throw after the Try raises the error.
                    If Opcoes.ExecutaNonQuery(oCmd, sSQL.ToString()) = 0 Then
                        Excecao = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not bIsTransExterna Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If

                End With

                ' The same command reads @@IDENTITY right after the INSERT, on the same
                ' connection. The parameters are cleared because the new text takes none.
                If bInserindo Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodMtc = CInt(oCmd.ExecuteScalar())
                End If

                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM MATERIAIS_TIPOS_COMPOSICAO WHERE COD_MTC = @COD_MTC"
                oCmd.Parameters.AddWithValue("@COD_MTC", obj._CodMtc.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            If Not bIsTransExterna Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            ' This path throws from inside the Catch. Finally still runs first, so the key reset
            ' and FinalizaConnection happen before the caller sees the exception. Only the
            ' zero-row path reaches the Throw after the Try.
            Excecao = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "TabMaterialTipoComposicaoColMT", "TabMaterialTipoComposicaoColMTP")
            If Not bIsTransExterna Then Opcoes.RollbackTransacao(True)
            Throw Excecao
        Finally
            ' A failed insert puts _CodMtc back to Nothing, so a key taken from @@IDENTITY before
            ' the failure is discarded. The next Salva on this instance then tries an INSERT
            ' again.
            If bInserindo AndAlso Excecao IsNot Nothing Then obj._CodMtc = Nothing
            Opcoes.FinalizaConnection(True)
        End Try

        If Excecao IsNot Nothing Then
            Throw Excecao
        End If

    End Sub

    ''' <summary>
    ''' Deletes the row with obj's key. First it saves a BOMaterialTipoComposicaoRemocao carrying
    ''' the same CodMtc, through the same Opcoes and inside the same transaction. When this method
    ''' owns the transaction, the record and the delete are therefore committed or rolled back
    ''' together.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOMaterialTipoComposicao, Optional ByVal Opcoes As BOOpcoes = Nothing)

        Dim sSQL As System.Text.StringBuilder
        Dim Excecao As ApplicationException = Nothing

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabMaterialTipoComposicaoSingular"), eGenero.Feminino)

        Dim bIsTransExterna As Boolean = Opcoes.bTExterna

        Try

            Opcoes.IniciaTransacao()

            Dim objRemocao As New BOMaterialTipoComposicaoRemocao
            ' _CodMtc must have a value. Calling .Value on Nothing throws inside the Try, and
            ' after the rollback it is reported as the deletion exception.
            objRemocao.CodMtc = obj._CodMtc.Value
            objRemocao.Salva(Opcoes)

            Using oCmd As New SqlCommand

                sSQL = New System.Text.StringBuilder
                sSQL.Append("DELETE FROM MATERIAIS_TIPOS_COMPOSICAO ")
                sSQL.Append("WHERE	COD_MTC = @COD_MTC ")

                oCmd.Parameters.AddWithValue("@COD_MTC", obj._CodMtc.Value)
                Opcoes.ExecutaNonQuery(oCmd, sSQL.ToString())

            End Using

            If Not bIsTransExterna Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            Excecao = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bIsTransExterna Then Opcoes.RollbackTransacao(True)
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If Excecao IsNot Nothing Then
            Throw Excecao
        End If

    End Sub

#End Region

End Class
