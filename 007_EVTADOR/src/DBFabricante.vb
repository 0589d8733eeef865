' Reads and writes the FABRICANTES table and maps its rows to and from BOFabricante objects.
' Queries are built as text from the shared column list in SqlSelect, optionally narrowed by
' MontaFiltros, run through the caller's BOOpcoes, and each row is copied by CarregaDR. Every
' public method follows the same order: default the options, call InicializaConnection, do the
' work inside Try, call FinalizaConnection, and only then throw the ApplicationException that
' Opcoes built from the failure. Salva and Remove also open a transaction, and they commit or roll
' back only when bTExterna was False on entry, so a transaction the caller already holds is left
' to the caller.
Imports System.Data.SqlClient
Imports SAPHPBO
Imports SyleNia
Imports TeldeRex
Public Class DBFabricante
    Friend BOFabricante As Object
    ''' <summary>
    ''' Loads the row whose key equals CodFabricante into obj and returns True; when no row matches
    ''' it returns False and leaves obj as it was. Any failure is stored in ex rather than thrown,
    ''' so FinalizaConnection still runs before the wrapped exception leaves the method.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOFabricante, CodFabricante As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        Dim sb As System.Text.StringBuilder
        Dim ex As System.ApplicationException = Nothing
        Dim oDR As System.Data.SqlClient.SqlDataReader = Nothing
        Dim Retorno As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesSingular"), eGenero.Masculino)
        Try
            sb = New System.Text.StringBuilder
            sb.Append(SqlSelect())
            ' SqlSelect ends with "FROM FABRICANTES P " including the trailing space, so the WHERE
            ' clause can be appended directly.
            sb.Append("WHERE  COD_FABRICANTE = @COD_FABRICANTE ")
            Using oCmd As New System.Data.SqlClient.SqlCommand
                oCmd.Parameters.AddWithValue("@COD_FABRICANTE", CodFabricante)

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                ' Only the first row returned is copied; any further rows are ignored.
                If oDR.Read Then
                    Retorno = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch e As Exception
            ' The Close inside the Using is skipped when an exception is thrown, so the reader is
            ' handed to FechaDataReader here.
            DBControl.FechaDataReader(oDR)
            ex = Opcoes.ExceptionInConsulta(e, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If ex IsNot Nothing Then
            Throw ex
        End If
        Return Retorno
    End Function

    ''' <summary>
    ''' Same flow as Carrega, but it matches NOME with plain equality, not the LIKE used by
    ''' MontaFiltros, so wildcards in Nome are taken literally. Returns True only when a row is
    ''' found.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOFabricante, Nome As String, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        Dim sb As System.Text.StringBuilder
        Dim ex As System.ApplicationException = Nothing
        Dim oDR As System.Data.SqlClient.SqlDataReader = Nothing
        Dim Retorno As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesSingular"), eGenero.Masculino)
        Try
            Using oCmd As New System.Data.SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  NOME = @NOME ")
                oCmd.Parameters.AddWithValue("@NOME", Nome)

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                If oDR.Read Then
                    Retorno = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Cleared after closing, so the Catch block has no already-closed reader to pass
                ' on if disposing the command fails.
                oDR = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(oDR)
            ex = Opcoes.ExceptionInConsulta(e, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If ex IsNot Nothing Then
            Throw ex
        End If
        Return Retorno
    End Function
    ''' <summary>
    ''' Fills oList with one ListItem per manufacturer, sorted by name, and skips every code held in
    ''' oExceptionList. Both lists are late-bound Objects and must expose an Items collection. When
    ''' MaxReg is above zero, only that many rows are returned.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, Filtro As FiltroFabricante, ByVal oExceptionList As Object, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
        Dim sb As System.Text.StringBuilder
        Dim ex As System.ApplicationException = Nothing
        Dim oDR As System.Data.SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim item As ListItem
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesSingular"), eGenero.Masculino)
        Try
            Using oCmd As New System.Data.SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append("SELECT	")
                If MaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", MaxReg.ToString)
                End If
                sb.Append("COD_FABRICANTE, NOME ")
                ' The alias P is needed because MontaFiltros qualifies its columns as P.ATIVO,
                ' P.NOME and so on.
                sb.Append("FROM	FABRICANTES AS P ")
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' bWhere, as set by MontaFiltros, decides whether the exclusion starts a WHERE or
                ' joins with AND. Each excluded value gets its own parameter: three items produce
                ' "COD_FABRICANTE NOT IN ( @EXC0,@EXC1,@EXC2 )". An empty or Nothing exception
                ' list adds no clause.
                If oExceptionList IsNot Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_FABRICANTE NOT IN ( ")
                    Dim sNotIn As New Text.StringBuilder
                    Dim nParam As Integer = 0
                    For Each item In oExceptionList.Items
                        If sNotIn.Length > 0 Then
                            sNotIn.Append(",")
                        End If
                        sNotIn.Append("@EXC" & nParam.ToString)
                        oCmd.Parameters.AddWithValue("@EXC" & nParam.ToString, item.Value)
                        nParam += 1
                    Next
                    sb.Append(sNotIn.ToString)
                    sb.Append(" ) ")
                End If
                ' Sorts by the second selected column, NOME, so reordering the SELECT list changes
                ' the sort.
                sb.Append("ORDER BY 2 ")
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                ' The list is cleared only after the query has run, so if the query fails the list
                ' keeps its earlier items.
                oList.Items.Clear()
                Do While oDR.Read
                    ' Ordinals follow the SELECT list: 1 is NOME and 0 is COD_FABRICANTE. The
                    ' exclusion loop above reads item.Value as a manufacturer code.
                    oList.Items.Add(New ListItem(oDR(1), oDR(0)))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(oDR)
            ex = Opcoes.ExceptionInConsulta(e, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub
    ''' <summary>
    ''' Returns one new BOFabricante for each row that matches Filtro, or a zero-length array when
    ''' nothing matches. The ArrayList is turned into a typed array at the end.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroFabricante, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOFabricante()
        Dim sb As System.Text.StringBuilder
        Dim ex As System.ApplicationException = Nothing
        Dim oDR As System.Data.SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim Retorno As New System.Collections.ArrayList
        Dim obj As BOFabricante

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesSingular"), eGenero.Masculino)
        Try
            Using oCmd As New System.Data.SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect())
                If MaxReg > 0 Then
                    sb.Replace("SELECT", $"SELECT TOP {MaxReg.ToString}")
                End If
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                Do While oDR.Read
                    obj = New BOFabricante
                    CarregaDR(oDR, obj)
                    Retorno.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch e As Exception
            DBControl.FechaDataReader(oDR)
            ex = Opcoes.ExceptionInConsulta(e, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If ex IsNot Nothing Then
            Throw ex
        End If
        Return Retorno.ToArray(GetType(BOFabricante))
    End Function
    ''' <summary>
    ''' Same query as CarregaArray, but the rows come back as a DataTable from ExecutaDataAdapter,
    ''' with the columns named as in SqlSelect. There is no reader here, so the Catch has nothing to
    ''' close.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroFabricante, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As System.Data.DataTable
        Dim sb As System.Text.StringBuilder
        Dim ex As System.ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim Retorno As New System.Data.DataTable

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesSingular"), eGenero.Masculino)
        Try
            Using oCmd As New System.Data.SqlClient.SqlCommand
                sb = New System.Text.StringBuilder
                sb.Append(SqlSelect())
                If MaxReg > 0 Then
                    sb.Replace("SELECT", $"SELECT TOP {MaxReg.ToString}")
                End If
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                Retorno = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)
            End Using
        Catch e As Exception
            ex = Opcoes.ExceptionInConsulta(e, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If ex IsNot Nothing Then
            Throw ex
        End If
        Return Retorno
    End Function
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroFabricante, ByRef sb As System.Text.StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Filtro IsNot Nothing Then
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
            ' VB string comparison treats Nothing as equal to String.Empty, so a Nothing Cnpj also
            ' skips this clause. No % is added here, so any wildcards must already be in the
            ' filter value.
            If Filtro.Cnpj <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CNPJ LIKE @Cnpj ")
                oCmd.Parameters.AddWithValue("@Cnpj", Filtro.Cnpj)
            End If
            If Filtro.CodFabricante.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_FABRICANTE = @CodFabricante ")
                oCmd.Parameters.AddWithValue("@CodFabricante", Filtro.CodFabricante.Value)
            End If
            ' CodFabricanteI and CodFabricanteF are inclusive bounds and can be used alone or
            ' together. I = 10 and F = 20 keep codes 10 through 20.
            If Filtro.CodFabricanteI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_FABRICANTE >= @CodFabricanteI ")
                oCmd.Parameters.AddWithValue("@CodFabricanteI", Filtro.CodFabricanteI.Value)
            End If
            If Filtro.CodFabricanteF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_FABRICANTE <= @CodFabricanteF ")
                oCmd.Parameters.AddWithValue("@CodFabricanteF", Filtro.CodFabricanteF.Value)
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
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The value is formatted into the SQL text instead of a parameter. Only rows whose
                ' integer-cast TSTAMP is strictly greater than it are kept.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
        End If
    End Sub
    ''' <summary>
    ''' TSTAMP is cast to INT and keeps its column name, so CarregaDR stores an integer, which Salva
    ''' then compares against the same cast.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT	ATIVO ")
        sb.Append("	,CNPJ ")
        sb.Append("	,COD_FABRICANTE ")
        sb.Append("	,NOME ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	FABRICANTES P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Columns are read by name, so their order in SqlSelect does not matter here. A NULL becomes
    ''' Nothing for the nullable fields and String.Empty for the strings, so a NULL CNPJ and an
    ''' empty one look the same once loaded.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As System.Data.SqlClient.SqlDataReader, ByRef obj As BOFabricante)
        If oDR.Item("ATIVO") IsNot DBNull.Value Then
            obj._Ativo = oDR.Item("ATIVO")
        Else
            obj._Ativo = Nothing
        End If
        If oDR.Item("CNPJ") IsNot DBNull.Value Then
            obj._Cnpj = oDR.Item("CNPJ")
        Else
            obj._Cnpj = String.Empty
        End If
        If oDR.Item("COD_FABRICANTE") IsNot DBNull.Value Then
            obj._CodFabricante = oDR.Item("COD_FABRICANTE")
        Else
            obj._CodFabricante = Nothing
        End If
        If oDR.Item("NOME") IsNot DBNull.Value Then
            obj._Nome = oDR.Item("NOME")
        Else
            obj._Nome = String.Empty
        End If
        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR.Item("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Inserts when _CodFabricante has no value and updates otherwise; the update only succeeds if
    ''' TSTAMP is unchanged since the load. After writing, it reads back the new key on insert, and
    ''' the current TSTAMP in both cases, into obj.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOFabricante, Optional Opcoes As BOOpcoes = Nothing)
        Dim sb As System.Text.StringBuilder
        Dim ex As System.ApplicationException = Nothing
        Dim Insert As Boolean

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesSingular"), eGenero.Masculino)
        ' Read before IniciaTransacao, so it reflects whether the caller arrived with a
        ' transaction. When it is True, commit and rollback are left to the caller.
        Dim bTExterna As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()
            Using oCmd As New System.Data.SqlClient.SqlCommand
                With oCmd
                    sb = New System.Text.StringBuilder
                    If Not obj._CodFabricante.HasValue Then
                        Insert = True
                        sb.Append("INSERT INTO FABRICANTES( ")
                        sb.Append("	ATIVO ")
                        sb.Append("	,CNPJ ")
                        sb.Append("	,NOME ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@ATIVO ")
                        sb.Append("	,@CNPJ ")
                        sb.Append("	,@NOME ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE FABRICANTES SET ")
                        sb.Append("	ATIVO = @ATIVO ")
                        sb.Append("	,CNPJ = @CNPJ ")
                        sb.Append("	,NOME = @NOME ")
                        sb.Append("WHERE	COD_FABRICANTE = @COD_FABRICANTE ")
                        .Parameters.AddWithValue("@COD_FABRICANTE", obj._CodFabricante.Value)
                        ' The row is updated only if its rowversion still equals the one loaded
                        ' earlier. _Tstamp holds TSTAMP as cast to INT by SqlSelect, so the
                        ' column is cast to INT the same way for the comparison.
                        sb.Append("AND	CAST([TSTAMP] AS INT) = @TSTAMP ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' An Ativo with no value and empty strings are sent as typed NULLs. This pairs
                    ' with CarregaDR, which turns a NULL into an empty string.
                    If obj._Ativo.HasValue Then
                        .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
                    Else
                        .Parameters.Add("@ATIVO", SqlDbType.Bit)
                        .Parameters("@ATIVO").Value = DBNull.Value
                    End If
                    If obj._Cnpj <> String.Empty Then
                        .Parameters.AddWithValue("@CNPJ", obj._Cnpj)
                    Else
                        .Parameters.Add("@CNPJ", SqlDbType.VarChar)
                        .Parameters("@CNPJ").Value = DBNull.Value
                    End If
                    If obj._Nome <> String.Empty Then
                        .Parameters.AddWithValue("@NOME", obj._Nome)
                    Else
                        .Parameters.Add("@NOME", SqlDbType.VarChar)
                        .Parameters("@NOME").Value = DBNull.Value
                    End If
                    ' Zero affected rows on an update means the key no longer exists or TSTAMP has
                    ' changed since the load. The error is kept in ex, and Exit Try skips the
                    ' read-back and the commit. Finally still runs, and the exception is thrown
                    ' after it.
                    If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
                        ex = Opcoes.ExceptionInExecuteNonQuery(New System.ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not bTExterna Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If
                End With
                If Insert Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    ' ExecuteScalar is called directly on oCmd, so it runs on the connection and
                    ' transaction that ExecutaNonQuery left set on the command. The INSERT
                    ' parameters are cleared first because the new text uses none.
                    obj._CodFabricante = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM FABRICANTES WHERE COD_FABRICANTE = @COD_FABRICANTE"
                oCmd.Parameters.AddWithValue("@COD_FABRICANTE", obj._CodFabricante.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            If Not bTExterna Then
                Opcoes.CommitTransacao(True)
            End If
        Catch e As Exception
            ' The failure is wrapped with the key "frmFabricanteColNome" and rethrown. Finally
            ' still runs before the exception propagates.
            ex = Opcoes.ExceptionInSalva(e, eMetodoDaException.Manutencao, "frmFabricanteColNome")
            If Not bTExterna Then
                Opcoes.RollbackTransacao(True)
            End If
            Throw ex
        Finally
            ' After a failed insert the key and stamp are reset, so the object still looks new and
            ' the next Salva inserts again.
            If Insert AndAlso ex IsNot Nothing Then obj._CodFabricante = Nothing : obj._Tstamp = Nothing
            Opcoes.FinalizaConnection(True)
        End Try
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Within one transaction, it first saves a BOFabricanteRemocao record for the code and then
    ''' deletes the row. When the method owns the transaction, a failure in either step rolls back
    ''' both. obj must hold a code: reading .Value on an empty one throws, and that error is wrapped
    ''' like any other. The number of deleted rows is not checked.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOFabricante, Optional Opcoes As BOOpcoes = Nothing)
        Dim sb As System.Text.StringBuilder
        Dim ex As System.ApplicationException = Nothing

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabFabricantesSingular"), eGenero.Masculino)
        Dim bTExterna As Boolean = Opcoes.bTExterna
        Try
            Opcoes.IniciaTransacao()

            Dim oFabRem As New BOFabricanteRemocao
            oFabRem.CodFabricante = obj._CodFabricante.Value
            oFabRem.Salva(Opcoes)

            Using oCmd As New System.Data.SqlClient.SqlCommand
                With oCmd
                    sb = New System.Text.StringBuilder
                    sb.Append("DELETE FROM FABRICANTES ")
                    sb.Append("WHERE COD_FABRICANTE = @COD_FABRICANTE ")
                    .Parameters.AddWithValue("@COD_FABRICANTE", obj._CodFabricante.Value)
                    Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
                End With
            End Using
            If Not bTExterna Then
                Opcoes.CommitTransacao(True)
            End If
        Catch e As Exception
            ex = Opcoes.ExceptionInExclusao(e, eMetodoDaException.Exclusao)
            If Not bTExterna Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try
        If ex IsNot Nothing Then
            Throw ex
        End If
    End Sub
End Class
