' Reads and writes rows of the PROTOCOLOS_PROCEDIMENTOS table for BOProtocoloProcedimento objects,
' and fills a list control with rows from that table. SqlSelect supplies the column list that
' CarregaDR reads back by name. MontaFiltros turns a FiltroProtocoloProcedimento into
' parameterized conditions and is shared by every filtered query. Each public method uses the same
' frame: it takes or creates a BOOpcoes and opens its connection. It runs the work in a Try and
' converts any exception through Opcoes into an ApplicationException. It closes the connection
' with FinalizaConnection and only then throws. Salva and Remove also open a transaction, and they
' commit or roll it back themselves only when Opcoes.bTExterna was false on entry.
Imports SyleNia
Imports TeldeRex
Imports System.Text
Imports System.Data.SqlClient

Public Class DBProtocoloProcedimento

    Friend BOProtocoloProcedimento As Object

    ''' <summary>
    ''' Loads the single row whose key equals CodProtocoloProcedimento into obj and returns True.
    ''' When no row matches, it returns False and leaves obj's fields unchanged. For example,
    ''' Carrega(obj, 5) runs SqlSelect plus the key condition with 5 as the parameter and reads only
    ''' the first row.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOProtocoloProcedimento, ByVal CodProtocoloProcedimento As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

        Dim sbSQL As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        ' Without a caller-supplied Opcoes, a new one comes from BOOpcoes.InicializaMAT. Either
        ' way the connection opened here is closed by FinalizaConnection after the Try, on success
        ' and on failure alike.
        If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabProtocoloProcedimentoSingular"), eGenero.Masculino)

        Try
            sbSQL = New StringBuilder
            sbSQL.Append(SqlSelect)
            ' SqlSelect ends with its FROM clause and a trailing space, so the WHERE can be
            ' appended directly. The condition uses the bare column name, which the single-table
            ' query resolves without the alias.
            sbSQL.Append("WHERE  COD_PROTOCOLO_PROCEDIMENTO = @COD_PROTOCOLO_PROCEDIMENTO ")

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Parameters.AddWithValue("@COD_PROTOCOLO_PROCEDIMENTO", CodProtocoloProcedimento)

                oDR = Opcoes.ExecutaDataReader(oCmd, sbSQL.ToString)
                If (oDR.Read) Then
                    bRetorno = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The reader is closed before the exception is converted. The converted exception is
            ' held in oExc and thrown only after FinalizaConnection, so the connection is released
            ' first.
            DBControl.FechaDataReader(oDR)
            oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If (oExc IsNot Nothing) Then Throw oExc
        Return bRetorno
    End Function

    ''' <summary>
    ''' Clears oList.Items and refills it with one ListItem per matching row. Each item's Value is
    ''' the key and its Text is built from the conduta name and the procedure type name. Keys listed
    ''' in oExceptionList's items are left out. Both lists are typed Object, so Items, Count, Clear
    ''' and Add are resolved at run time and each argument must expose an Items collection.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroProtocoloProcedimento, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)

        Dim sbSQL As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabProtocoloProcedimentoSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append("SELECT	")
                If (MaxReg > 0) Then sbSQL.AppendFormat("TOP {0} ", MaxReg.ToString)
                ' The column order is relied on below: ordinal 0 is the key used as the ListItem
                ' value, ordinal 1 is COD_CONDUTA, and ordinal 2 is the type name from the
                ' correlated subquery. The alias P is needed both by that subquery and by
                ' MontaFiltros' conditions.
                sbSQL.Append(" COD_PROTOCOLO_PROCEDIMENTO, COD_CONDUTA, (SELECT PT.NOME FROM PROCEDIMENTOS_TIPOS PT WHERE PT.COD_PROCEDIMENTO_TIPO = P.COD_PROCEDIMENTO_TIPO) AS PROCEDIMENTO_TIPO ")
                sbSQL.Append("FROM	PROTOCOLOS_PROCEDIMENTOS AS P ")

                ' After this call bWhere means a WHERE has already been written, so the
                ' exclusion clause knows whether to start with WHERE or AND.
                MontaFiltros(Filtro, sbSQL, oCmd, bWhere)
                ' Each excluded item's Value gets its own numbered parameter. For example, two
                ' items with values "4" and "9" produce "NOT IN ( @Excecao0,@Excecao1 )" with
                ' those two parameters. A Nothing or empty exception list adds no clause at all.
                If (oExceptionList IsNot Nothing) AndAlso (oExceptionList.Items.Count > 0) Then
                    If Not bWhere Then
                        sbSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        sbSQL.Append(" AND ")
                    End If
                    sbSQL.Append(" COD_PROTOCOLO_PROCEDIMENTO NOT IN ( ")
                    Dim sb As New StringBuilder
                    Dim nExcecao As Integer = 0
                    For Each li As ListItem In oExceptionList.Items
                        If (sb.Length > 0) Then sb.Append(",")
                        sb.Append("@Excecao" & nExcecao.ToString)
                        oCmd.Parameters.AddWithValue("@Excecao" & nExcecao.ToString, li.Value)
                        nExcecao += 1
                    Next
                    sbSQL.Append(sb.ToString)
                    sbSQL.Append(" ) ")
                End If

                ' ORDER BY 2 sorts by the second selected column, COD_CONDUTA. Rows that share a
                ' conduta come back in no stated order.
                sbSQL.Append("ORDER BY 2 ")

                oDR = Opcoes.ExecutaDataReader(oCmd, sbSQL.ToString)
                oList.Items.Clear()
                Dim sValue As String = String.Empty
                While oDR.Read
                    Dim oConduta As New BOConduta
                    ' A NULL COD_CONDUTA leaves the conduta name empty.
                    If Not oDR.IsDBNull(1) Then oConduta.Carrega(Integer.Parse(oDR(1).ToString), Nothing)
                    ' The text omits whatever the filter has already fixed. With both or neither
                    ' of CodConduta and CodProcedimentoTipo set, it is "conduta - type", for
                    ' example "A - B". With only CodConduta set, every row has the same conduta,
                    ' so only the type name is shown. With only CodProcedimentoTipo set, only the
                    ' conduta name is shown.
                    If ((Filtro.CodConduta.HasValue AndAlso Filtro.CodProcedimentoTipo.HasValue) Or (Not Filtro.CodConduta.HasValue AndAlso Not Filtro.CodProcedimentoTipo.HasValue)) Then
                        sValue = String.Format("{0} - {1}", oConduta.Nome, oDR(2).ToString)
                    ElseIf Filtro.CodConduta.HasValue Then
                        sValue = String.Format("{0}", oDR(2).ToString)
                    ElseIf Filtro.CodProcedimentoTipo.HasValue Then
                        sValue = String.Format("{0}", oConduta.Nome)
                    End If

                    ' CStr turns the integer key into the string that ListItem stores as its
                    ' Value.
                    oList.Items.Add(New ListItem(sValue, CStr(oDR(0))))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If (oExc IsNot Nothing) Then Throw oExc

    End Sub

    ''' <summary>
    ''' Returns every row matching Filtro, capped at MaxReg when it is positive, as a typed array.
    ''' The array is empty when nothing matches. Rows are collected in an ArrayList, and ToArray
    ''' with the element type yields a real BOProtocoloProcedimento() that DirectCast can accept.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroProtocoloProcedimento, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOProtocoloProcedimento()

        Dim sbSQL As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim aRetorno As New ArrayList

        If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabProtocoloProcedimentoSingular"), eGenero.Masculino)

        Try
            Dim obj As BOProtocoloProcedimento
            Using oCmd As New SqlClient.SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append(SqlSelect)
                If (MaxReg > 0) Then sbSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))

                MontaFiltros(Filtro, sbSQL, oCmd, bWhere)
                oDR = Opcoes.ExecutaDataReader(oCmd, sbSQL.ToString)
                While oDR.Read
                    obj = New BOProtocoloProcedimento
                    CarregaDR(oDR, obj)
                    aRetorno.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If (oExc IsNot Nothing) Then Throw oExc

        Return DirectCast(aRetorno.ToArray(GetType(BOProtocoloProcedimento)), BOProtocoloProcedimento())

    End Function

    ''' <summary>
    ''' Runs the same query as CarregaArray but returns the rows through ExecutaDataAdapter as a
    ''' DataTable whose column names are those of SqlSelect. No reader is involved, so the Catch has
    ''' nothing to close before converting the exception.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroProtocoloProcedimento, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable

        Dim sbSQL As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim DTRetorno As New DataTable

        If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabProtocoloProcedimentoSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append(SqlSelect)
                If (MaxReg > 0) Then sbSQL.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))

                MontaFiltros(Filtro, sbSQL, oCmd, bWhere)
                DTRetorno = Opcoes.ExecutaDataAdapter(oCmd, sbSQL.ToString)
            End Using
        Catch ex As Exception
            oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)
        If (oExc IsNot Nothing) Then Throw oExc

        Return DTRetorno

    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroProtocoloProcedimento, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Not (Filtro Is Nothing) Then
            If (Filtro.CodConduta IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CONDUTA = @CodConduta ")
                oCmd.Parameters.AddWithValue("@CodConduta", Filtro.CodConduta.Value)
            End If
            If (Filtro.CodCondutaI IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CONDUTA >= @CodCondutaI ")
                oCmd.Parameters.AddWithValue("@CodCondutaI", Filtro.CodCondutaI.Value)
            End If
            If (Filtro.CodCondutaF IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CONDUTA <= @CodCondutaF ")
                oCmd.Parameters.AddWithValue("@CodCondutaF", Filtro.CodCondutaF.Value)
            End If
            If (Filtro.CodProcedimentoTipo IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PROCEDIMENTO_TIPO = @CodProcedimentoTipo ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoTipo", Filtro.CodProcedimentoTipo.Value)
            End If
            If (Filtro.CodProcedimentoTipoI IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PROCEDIMENTO_TIPO >= @CodProcedimentoTipoI ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoTipoI", Filtro.CodProcedimentoTipoI.Value)
            End If
            If (Filtro.CodProcedimentoTipoF IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PROCEDIMENTO_TIPO <= @CodProcedimentoTipoF ")
                oCmd.Parameters.AddWithValue("@CodProcedimentoTipoF", Filtro.CodProcedimentoTipoF.Value)
            End If
            If (Filtro.CodProtocoloProcedimento IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PROTOCOLO_PROCEDIMENTO = @CodProtocoloProcedimento ")
                oCmd.Parameters.AddWithValue("@CodProtocoloProcedimento", Filtro.CodProtocoloProcedimento.Value)
            End If
            If (Filtro.CodProtocoloProcedimentoI IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PROTOCOLO_PROCEDIMENTO >= @CodProtocoloProcedimentoI ")
                oCmd.Parameters.AddWithValue("@CodProtocoloProcedimentoI", Filtro.CodProtocoloProcedimentoI.Value)
            End If
            If (Filtro.CodProtocoloProcedimentoF IsNot Nothing) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_PROTOCOLO_PROCEDIMENTO <= @CodProtocoloProcedimentoF ")
                oCmd.Parameters.AddWithValue("@CodProtocoloProcedimentoF", Filtro.CodProtocoloProcedimentoF.Value)
            End If
            ' The text is passed to LIKE unchanged, so the caller supplies any % or _ wildcards.
            ' In Visual Basic, a Nothing string compares equal to String.Empty, so both skip this
            ' condition.
            If (Filtro.Observacoes <> String.Empty) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.OBSERVACOES LIKE @Observacoes ")
                oCmd.Parameters.AddWithValue("@Observacoes", Filtro.Observacoes)
            End If
            ' Keeps rows whose TSTAMP, cast to INT as in SqlSelect, is strictly greater than
            ' Filtro.Timestamp. For example, 1200 keeps a row at 1201 but not one at 1200. The
            ' value is formatted into the SQL text and adds no parameter.
            If (Filtro.Timestamp IsNot Nothing) Then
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
    ''' Returns the column list that CarregaDR reads by name. TSTAMP is cast to INT under its own
    ''' name, so the loaded value has the same form that Salva compares and reads back. The alias P
    ''' must stay, because every MontaFiltros condition is written against it.
    ''' </summary>
    Protected Shared Function SqlSelect() As String

        Dim sb As New StringBuilder
        sb.Append("SELECT	COD_CONDUTA ")
        sb.Append("	,COD_PROCEDIMENTO_TIPO ")
        sb.Append("	,COD_PROTOCOLO_PROCEDIMENTO ")
        sb.Append("	,OBSERVACOES ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	PROTOCOLOS_PROCEDIMENTOS P ")
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Copies the reader's current row into obj's fields by column name, so the reader must already
    ''' be positioned by a successful Read. A NULL integer column becomes Nothing. A NULL
    ''' OBSERVACOES becomes String.Empty, the mirror of Salva, which writes an empty Observacoes as
    ''' NULL.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOProtocoloProcedimento)

        If (oDR("COD_CONDUTA") IsNot DBNull.Value) Then
            obj._CodConduta = CType(oDR("COD_CONDUTA"), Integer?)
        Else
            obj._CodConduta = Nothing
        End If
        If (oDR("COD_PROCEDIMENTO_TIPO") IsNot DBNull.Value) Then
            obj._CodProcedimentoTipo = CType(oDR("COD_PROCEDIMENTO_TIPO"), Integer?)
        Else
            obj._CodProcedimentoTipo = Nothing
        End If
        If (oDR("COD_PROTOCOLO_PROCEDIMENTO") IsNot DBNull.Value) Then
            obj._CodProtocoloProcedimento = CType(oDR("COD_PROTOCOLO_PROCEDIMENTO"), Integer?)
        Else
            obj._CodProtocoloProcedimento = Nothing
        End If
        If (oDR("OBSERVACOES") IsNot DBNull.Value) Then
            obj._Observacoes = CType(oDR("OBSERVACOES"), String)
        Else
            obj._Observacoes = String.Empty
        End If
        If (oDR("TSTAMP") IsNot DBNull.Value) Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Inserts obj when its key is Nothing; otherwise it updates the row with that key under the
    ''' TSTAMP check. Afterwards it writes the new identity (on insert) and the stored TSTAMP back
    ''' into obj. If anything fails, the converted exception is thrown after the connection is
    ''' closed, and an insert's key is reset.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOProtocoloProcedimento, Optional ByVal Opcoes As BOOpcoes = Nothing)

        Dim sbSQL As StringBuilder
        Dim oExc As ApplicationException = Nothing
        Dim bInsercao As Boolean
        If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabProtocoloProcedimentoSingular"), eGenero.Masculino)
        ' Read before IniciaTransacao. When true, the transaction belongs to the caller, and this
        ' method neither commits nor rolls it back.
        Dim bUtilizaTranExterna As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()
            Using oCmd As New SqlClient.SqlCommand
                sbSQL = New StringBuilder
                With oCmd
                    If (obj._CodProtocoloProcedimento Is Nothing) Then
                        bInsercao = True
                        sbSQL.Append("INSERT INTO PROTOCOLOS_PROCEDIMENTOS( ")
                        sbSQL.Append("	COD_CONDUTA ")
                        sbSQL.Append("	,COD_PROCEDIMENTO_TIPO ")
                        sbSQL.Append("	,OBSERVACOES ")
                        sbSQL.Append(") VALUES ( ")
                        sbSQL.Append("	@COD_CONDUTA ")
                        sbSQL.Append("	,@COD_PROCEDIMENTO_TIPO ")
                        sbSQL.Append("	,@OBSERVACOES ")
                        sbSQL.Append(") ")
                    Else
                        sbSQL.Append("UPDATE PROTOCOLOS_PROCEDIMENTOS SET ")
                        sbSQL.Append("	COD_CONDUTA = @COD_CONDUTA ")
                        sbSQL.Append("	,COD_PROCEDIMENTO_TIPO = @COD_PROCEDIMENTO_TIPO ")
                        sbSQL.Append("	,OBSERVACOES = @OBSERVACOES ")
                        sbSQL.Append("WHERE	COD_PROTOCOLO_PROCEDIMENTO = @COD_PROTOCOLO_PROCEDIMENTO ")
                        .Parameters.AddWithValue("@COD_PROTOCOLO_PROCEDIMENTO", obj._CodProtocoloProcedimento.Value)
                        ' Optimistic concurrency check. CarregaDR reads TSTAMP as INT, and here
                        ' that value is compared in that INT form. If the row changed since it was
                        ' loaded, nothing matches, no row is updated, and the zero-row branch
                        ' below raises the error.
                        sbSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    If (obj._CodConduta IsNot Nothing) Then
                        .Parameters.AddWithValue("@COD_CONDUTA", obj._CodConduta.Value)
                    Else
                        ' A Nothing conduta is sent as NULL, with the parameter declared
                        ' explicitly as Int.
                        .Parameters.Add("@COD_CONDUTA", SqlDbType.Int)
                        .Parameters("@COD_CONDUTA").Value = DBNull.Value
                    End If
                    If (obj._CodProcedimentoTipo IsNot Nothing) Then
                        .Parameters.AddWithValue("@COD_PROCEDIMENTO_TIPO", obj._CodProcedimentoTipo.Value)
                    Else
                        .Parameters.Add("@COD_PROCEDIMENTO_TIPO", SqlDbType.Int)
                        .Parameters("@COD_PROCEDIMENTO_TIPO").Value = DBNull.Value
                    End If
                    ' An empty Observacoes is stored as NULL, and CarregaDR later turns that NULL
                    ' back into String.Empty.
                    If (obj._Observacoes <> String.Empty) Then
                        .Parameters.AddWithValue("@OBSERVACOES", obj._Observacoes)
                    Else
                        .Parameters.Add("@OBSERVACOES", SqlDbType.VarChar)
                        .Parameters("@OBSERVACOES").Value = DBNull.Value
                    End If
                    ' Zero rows affected raises an error: either a stale TSTAMP on update or an
                    ' insert that wrote nothing. A transaction of this method is rolled back, Exit Try
                    ' skips the commit, and the exception is thrown after Finally has closed the connection.
                    If (Opcoes.ExecutaNonQuery(oCmd, sbSQL.ToString) = 0) Then
                        oExc = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not bUtilizaTranExterna Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If
                End With

                ' The same command, inside the same transaction, is reused for the identity query.
                ' Its parameters are cleared first because the text changes. The new key is
                ' written into obj before the TSTAMP read below, which looks the row up by that
                ' key.
                If (bInsercao = True) Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodProtocoloProcedimento = CType(oCmd.ExecuteScalar(), Integer)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM PROTOCOLOS_PROCEDIMENTOS WHERE COD_PROTOCOLO_PROCEDIMENTO = @COD_PROTOCOLO_PROCEDIMENTO"
                oCmd.Parameters.AddWithValue("@COD_PROTOCOLO_PROCEDIMENTO", obj._CodProtocoloProcedimento.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            If Not bUtilizaTranExterna Then Opcoes.CommitTransacao(True)
        Catch ex As Exception
            oExc = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmProtocoloProcedimentoColCOD_PROTOCOLO_PROCEDIMENTO")
            If Not bUtilizaTranExterna Then Opcoes.RollbackTransacao(True)
            Throw oExc
        Finally
            ' If an insert fails after its key was assigned, the key is cleared so obj still
            ' counts as new and a retry inserts again.
            If bInsercao AndAlso oExc IsNot Nothing Then obj._CodProtocoloProcedimento = Nothing
            Opcoes.FinalizaConnection(True)
        End Try
        If (oExc IsNot Nothing) Then Throw oExc

    End Sub

    ''' <summary>
    ''' Inside one transaction, this first saves a BOProtocoloProcedimentoRemocao for the key. It
    ''' then removes each BOProtocoloPrescricao that references this row, using the same Opcoes, and
    ''' finally deletes the row itself. obj._CodProtocoloProcedimento must hold a value: .Value on
    ''' Nothing throws inside the Try and ends up as the converted exception.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOProtocoloProcedimento, Optional ByVal Opcoes As BOOpcoes = Nothing)

        Dim sbSQL As StringBuilder
        Dim oExc As ApplicationException = Nothing

        If (Opcoes Is Nothing) Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(TeldeRex.ML.Valor("TabProtocoloProcedimentoSingular"), eGenero.Masculino)

        Dim bUtilizaTranExterna As Boolean = Opcoes.bTExterna
        Try

            Opcoes.IniciaTransacao()

            Dim oProtocoloProcedimentoRemocao As New BOProtocoloProcedimentoRemocao
            With oProtocoloProcedimentoRemocao
                .CodProtocoloProcedimento = obj._CodProtocoloProcedimento.Value
                .Salva(Opcoes)
            End With

            Dim listProtocoloPrescricao As List(Of BOProtocoloPrescricao)
            ' The linked prescriptions are found by a filter on CodProtocoloProcedimento, with
            ' Nothing passed for the options and 0 for the row cap.
            listProtocoloPrescricao = BOProtocoloPrescricao.CarregaArray(New FiltroProtocoloPrescricao With {.CodProtocoloProcedimento = obj._CodProtocoloProcedimento.Value}, Nothing, 0).ToList
            If (listProtocoloPrescricao IsNot Nothing) AndAlso (listProtocoloPrescricao.Count > 0) Then
                For Each protocoloPrescricao As BOProtocoloPrescricao In listProtocoloPrescricao
                    protocoloPrescricao.Remove(Opcoes)
                Next
            End If

            Using oCmd As New SqlClient.SqlCommand
                sbSQL = New StringBuilder
                sbSQL.Append("DELETE FROM PROTOCOLOS_PROCEDIMENTOS ")
                sbSQL.Append("WHERE	COD_PROTOCOLO_PROCEDIMENTO = @COD_PROTOCOLO_PROCEDIMENTO ")
                oCmd.Parameters.AddWithValue("@COD_PROTOCOLO_PROCEDIMENTO", obj._CodProtocoloProcedimento.Value)
                ' Unlike Salva, the affected-row count is not checked, so deleting a row that no
                ' longer exists raises no error.
                Opcoes.ExecutaNonQuery(oCmd, sbSQL.ToString)

            End Using
            If Not bUtilizaTranExterna Then Opcoes.CommitTransacao(True)
        Catch ex As Exception
            ' Any failure in the audit save, the child removals or the delete is converted here
            ' and rolled back when the transaction is this method's own. It is thrown after
            ' Finally has closed the connection.
            oExc = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bUtilizaTranExterna Then Opcoes.RollbackTransacao(True)
        Finally
            Opcoes.FinalizaConnection(True)
        End Try
        If (oExc IsNot Nothing) Then Throw oExc

    End Sub

End Class
