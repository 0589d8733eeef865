' Reads and writes rows of the MATERIAIS_FABRICANTES table for BOMaterialFabricante objects, with
' every database call going through a BOOpcoes instance that holds the connection, the transaction
' and the error translation. Each public method follows the same order: create default options
' when none are passed, call InicializaConnection, build SQL in a StringBuilder with values as
' SqlCommand parameters, execute through Opcoes, turn any exception into an ApplicationException,
' call FinalizaConnection, and only then rethrow. The readers share SqlSelect for the column list
' and CarregaDR for copying a reader row into the object's underscore fields. The list, array and
' DataTable loaders share MontaFiltros for their WHERE clauses. Salva and Remove commit or roll
' back their own transaction only when Opcoes.bTExterna was False.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Public Class DBMaterialFabricante
    Friend BOMaterialFabricante As Object

    ''' <summary>
    ''' Loads one row by primary key into obj and returns True, or returns False and leaves obj
    ''' untouched when no row matches.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOMaterialFabricante, ByVal CodMaterialFabricante As Integer, _
    Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim sb As StringBuilder
        Dim myExc As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Carrega = False

        ' With no options passed, InicializaMAT builds them, so the connection is set up and
        ' finalized entirely inside this call.
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        ' Every method calls this before any command runs. FinalizaConnection after the Try is
        ' always reached, because exceptions are stored rather than thrown inside the Try.
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesSingular"), eGenero.Masculino)

        Try
            sb = New StringBuilder

            ' SqlSelect ends with "FROM MATERIAIS_FABRICANTES P ", and its trailing space lets the
            ' WHERE text follow it directly.
            sb.Append(SqlSelect)
            sb.Append("WHERE  COD_MATERIAL_FABRICANTE = @COD_MATERIAL_FABRICANTE ")

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Parameters.AddWithValue("@COD_MATERIAL_FABRICANTE", CodMaterialFabricante)

                dr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)

                ' Only the first row is read and mapped. Any further rows are ignored.
                If dr.Read Then
                    Carrega = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch ex As Exception
            ' dr is still Nothing here when ExecutaDataReader itself failed, so FechaDataReader
            ' may receive Nothing.
            Call DBControl.FechaDataReader(dr)
            ' The translated exception is held until FinalizaConnection has run, then thrown.
            myExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If Not myExc Is Nothing Then
            Throw myExc
        End If
    End Function

    ''' <summary>
    ''' Loads a row by the alternate key CODIGO + COD_MT + COD_FABRICANTE, all compared with
    ''' equality. CodMt and CodFabricante must have values: reading .Value on an empty Nullable
    ''' raises InvalidOperationException, which the Catch turns into a query exception.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOMaterialFabricante, ByVal Codigo As String, _
        ByVal CodMt As System.Nullable(Of Integer), ByVal CodFabricante As System.Nullable(Of Integer), _
        Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim sb As StringBuilder
        Dim myExc As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        CarregaAK1 = False

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder

                sb.Append(SqlSelect)
                sb.Append("WHERE  CODIGO = @CODIGO ")
                oCmd.Parameters.AddWithValue("@CODIGO", Codigo)

                sb.Append("AND  COD_MT = @COD_MT ")
                oCmd.Parameters.AddWithValue("@COD_MT", CodMt.Value)

                sb.Append("AND  COD_FABRICANTE = @COD_FABRICANTE ")
                oCmd.Parameters.AddWithValue("@COD_FABRICANTE", CodFabricante.Value)

                dr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)

                If dr.Read Then
                    CarregaAK1 = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                ' Clearing dr after Close means that, if disposing the command fails, the Catch
                ' receives Nothing instead of an already closed reader.
                dr = Nothing
            End Using
        Catch ex As Exception
            Call DBControl.FechaDataReader(dr)
            myExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If Not myExc Is Nothing Then
            Throw myExc
        End If
    End Function

    ''' <summary>
    ''' Fills oList with display items for the rows that pass the filter, leaving out any key found
    ''' in oExceptionList. Both lists are late-bound Objects and must expose an Items collection:
    ''' Clear/Add on oList, and Count plus items with a Value on oExceptionList.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterialFabricante, _
    ByVal oExceptionList As Object, _
    Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        Dim sb As StringBuilder
        Dim myExc As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesSingular"), eGenero.Masculino)
        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder

                sb.Append("SELECT	")
                ' A MaxReg of 0 or less, the default, adds no TOP, so every matching row is
                ' returned.
                If MaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", MaxReg.ToString)
                End If
                sb.Append("COD_MATERIAL_FABRICANTE, ")
                ' The second column is the display text. For a manufacturer named "X" with CODIGO
                ' "A1" it is "X - A1". With a NULL CODIGO it is just "X". If no FABRICANTES row
                ' matches, the subquery yields NULL.
                sb.Append("CASE ")
                sb.Append("    WHEN CODIGO IS NOT NULL THEN   ")
                sb.Append("        (SELECT F.NOME FROM FABRICANTES F WHERE F.COD_FABRICANTE = P.COD_FABRICANTE) + ' - ' + CODIGO ")
                sb.Append("    ELSE (SELECT F.NOME FROM FABRICANTES F WHERE F.COD_FABRICANTE = P.COD_FABRICANTE) ")
                sb.Append("END ")
                sb.Append("FROM	MATERIAIS_FABRICANTES AS P ")

                ' MontaFiltros reports through bWhere whether it already opened a WHERE clause, so
                ' the exclusion below starts with WHERE or AND accordingly.
                Call MontaFiltros(Filtro, sb, oCmd, bWhere)

                If oExceptionList IsNot Nothing Then
                    ' An empty exception list adds nothing, which avoids emitting an empty "NOT IN
                    ' ( )".
                    If oExceptionList.Items.Count > 0 Then
                        If Not bWhere Then
                            sb.Append(" WHERE ")
                            bWhere = True
                        Else
                            sb.Append(" AND ")
                        End If
                        sb.Append(" COD_MATERIAL_FABRICANTE NOT IN ( ")

                        Dim idList As New System.Text.StringBuilder()
                        Dim item As SyleNia.ListItem
                        Dim iExc As Integer = 0

                        ' Each excluded value gets its own numbered parameter. For three items the
                        ' SQL reads "NOT IN ( @EXC1,@EXC2,@EXC3 )". The names cannot clash with
                        ' the filter parameters.
                        For Each item In oExceptionList.Items
                            If idList.Length > 0 Then
                                idList.Append(",")
                            End If
                            iExc += 1
                            idList.Append("@EXC" & iExc.ToString)
                            oCmd.Parameters.AddWithValue("@EXC" & iExc.ToString, item.Value)
                        Next

                        sb.Append(idList.ToString())
                        sb.Append(" ) ")
                    End If
                End If

                ' Ordering by the second column sorts the items alphabetically by their display
                ' text.
                sb.Append("ORDER BY 2 ")

                dr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)

                ' The list is cleared only after the query has executed, so a failing query leaves
                ' the caller's previous items in place.
                oList.Items.Clear()
                Do While dr.Read
                    ' Column 1 (display text) is passed first and column 0 (key, as a string)
                    ' second. Convert.ToString turns a NULL display text into an empty string
                    ' instead of throwing.
                    oList.Items.Add(New SyleNia.ListItem(Convert.ToString(dr.Item(1)), CStr(dr.Item(0))))
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            Call DBControl.FechaDataReader(dr)
            myExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If Not myExc Is Nothing Then
            Throw myExc
        End If
    End Sub

    ''' <summary>
    ''' Returns every row that passes the filter as BOMaterialFabricante objects, or an empty array
    ''' when nothing matches.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialFabricante, _
    Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialFabricante()

        Dim sb As StringBuilder
        Dim myExc As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim arrRetorno As New ArrayList

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesSingular"), eGenero.Masculino)
        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder

                sb.Append(SqlSelect)

                If MaxReg > 0 Then
                    ' SqlSelect contains the word SELECT only once, so MaxReg = 10 yields "SELECT
                    ' TOP 10\tCOD_FABRICANTE ...". This runs before MontaFiltros, so the filter
                    ' text is never touched by Replace.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If

                Call MontaFiltros(Filtro, sb, oCmd, bWhere)

                dr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)

                Do While dr.Read
                    Dim obj As New BOMaterialFabricante
                    ' A new object is created for each row, so the array holds independent
                    ' instances.
                    CarregaDR(dr, obj)
                    arrRetorno.Add(obj)
                Loop
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            myExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If Not myExc Is Nothing Then
            Throw myExc
        End If

        ' Reached only when no exception was stored. ArrayList.ToArray with the element type
        ' produces an array that VB converts to the declared return type.
        Return arrRetorno.ToArray(GetType(BOMaterialFabricante))
    End Function

    ''' <summary>
    ''' Runs the same filtered query as CarregaArray but returns the raw DataTable from
    ''' ExecutaDataAdapter. Its columns are those of SqlSelect, with TSTAMP already cast to INT.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialFabricante, _
    Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable

        Dim sb As StringBuilder
        Dim myExc As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        ' Starts as an empty table and is replaced by the adapter result. Nothing is returned when
        ' an exception is stored, because it is thrown first.
        Dim dt As New DataTable

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesSingular"), eGenero.Masculino)
        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder

                sb.Append(SqlSelect)

                If MaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If

                Call MontaFiltros(Filtro, sb, oCmd, bWhere)

                dt = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)
            End Using
        Catch ex As Exception
            ' No reader is opened in this method, so the Catch only translates the exception.
            myExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If Not myExc Is Nothing Then
            Throw myExc
        End If

        Return dt
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialFabricante, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then
            If Filtro.CodFabricante.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Conditions are qualified with P, so they need the table alias that both
                ' SqlSelect and the list query declare.
                sb.Append("	P.COD_FABRICANTE = @CodFabricante ")
                oCmd.Parameters.AddWithValue("@CodFabricante", Filtro.CodFabricante.Value)
            End If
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
            If Filtro.CodMaterialFabricante.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MATERIAL_FABRICANTE = @CodMaterialFabricante ")
                oCmd.Parameters.AddWithValue("@CodMaterialFabricante", Filtro.CodMaterialFabricante.Value)
            End If
            If Filtro.CodMaterialFabricanteI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MATERIAL_FABRICANTE >= @CodMaterialFabricanteI ")
                oCmd.Parameters.AddWithValue("@CodMaterialFabricanteI", Filtro.CodMaterialFabricanteI.Value)
            End If
            If Filtro.CodMaterialFabricanteF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MATERIAL_FABRICANTE <= @CodMaterialFabricanteF ")
                oCmd.Parameters.AddWithValue("@CodMaterialFabricanteF", Filtro.CodMaterialFabricanteF.Value)
            End If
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
            ' VB's <> treats Nothing as equal to String.Empty, so an unset Codigo adds no
            ' condition. The match uses LIKE, so the caller supplies wildcards such as "AB%".
            ' Without wildcards the match is exact.
            If Filtro.Codigo <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CODIGO LIKE @Codigo ")
                oCmd.Parameters.AddWithValue("@Codigo", Filtro.Codigo)
            End If
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Unlike the other conditions, the stamp is written into the SQL text as a number
                ' instead of a parameter. It selects rows whose integer TSTAMP is strictly greater
                ' than the given value.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Column list shared by Carrega, CarregaAK1, CarregaArray and CarregaDT. CarregaDR reads the
    ''' columns by name, so their order here does not matter, but every name it reads must be
    ''' present.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        sb.Append("SELECT	COD_FABRICANTE ")
        sb.Append("	,COD_MATERIAL_FABRICANTE ")
        sb.Append("	,COD_MT ")
        sb.Append("	,CODIGO ")
        ' The rowversion is cast to INT so it fits the integer _Tstamp field. Salva and the
        ' Timestamp filter compare against the same integer form.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	MATERIAIS_FABRICANTES P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies one reader row into obj's fields. A NULL numeric column becomes Nothing, and a NULL
    ''' CODIGO becomes String.Empty, which Salva writes back as NULL. DirectCast unboxes to
    ''' Nullable(Of Integer) only when the column is an int, so any other column type raises
    ''' InvalidCastException.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOMaterialFabricante)
        If oDR("COD_FABRICANTE") IsNot DBNull.Value Then
            obj._CodFabricante = DirectCast(oDR("COD_FABRICANTE"), System.Nullable(Of Integer))
        Else
            obj._CodFabricante = Nothing
        End If
        If oDR("COD_MATERIAL_FABRICANTE") IsNot DBNull.Value Then
            obj._CodMaterialFabricante = DirectCast(oDR("COD_MATERIAL_FABRICANTE"), System.Nullable(Of Integer))
        Else
            obj._CodMaterialFabricante = Nothing
        End If
        If oDR("COD_MT") IsNot DBNull.Value Then
            obj._CodMt = DirectCast(oDR("COD_MT"), System.Nullable(Of Integer))
        Else
            obj._CodMt = Nothing
        End If
        If oDR("CODIGO") IsNot DBNull.Value Then
            obj._Codigo = CStr(oDR("CODIGO"))
        Else
            obj._Codigo = String.Empty
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), System.Nullable(Of Integer))
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Updates the row when _CodMaterialFabricante has a value and inserts one otherwise, all
    ''' inside a transaction. After a successful call, obj holds its key and its current stamp.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOMaterialFabricante, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sb As StringBuilder
        Dim myExc As ApplicationException = Nothing

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesSingular"), eGenero.Masculino)

        Dim bExt As Boolean = Opcoes.bTExterna

        Try
            Dim bInsert As Boolean

            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder

                With oCmd
                    ' The update also requires the stored TSTAMP to equal the one obj was loaded
                    ' with. If the row changed or was deleted since then, no row is affected.
                    If obj._CodMaterialFabricante.HasValue Then
                        sb.Append("UPDATE MATERIAIS_FABRICANTES SET ")
                        sb.Append("	COD_FABRICANTE = @COD_FABRICANTE ")
                        sb.Append("	,COD_MT = @COD_MT ")
                        sb.Append("	,CODIGO = @CODIGO ")
                        sb.Append("WHERE	COD_MATERIAL_FABRICANTE = @COD_MATERIAL_FABRICANTE ")
                        .Parameters.AddWithValue("@COD_MATERIAL_FABRICANTE", obj._CodMaterialFabricante.Value)
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    Else
                        bInsert = True
                        sb.Append("INSERT INTO MATERIAIS_FABRICANTES( ")
                        sb.Append("	COD_FABRICANTE ")
                        sb.Append("	,COD_MT ")
                        sb.Append("	,CODIGO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_FABRICANTE ")
                        sb.Append("	,@COD_MT ")
                        sb.Append("	,@CODIGO ")
                        sb.Append(") ")
                    End If

                    ' Missing values are sent as typed DBNull parameters, because AddWithValue
                    ' cannot infer a SQL type from a missing value.
                    If obj._CodFabricante.HasValue Then
                        .Parameters.AddWithValue("@COD_FABRICANTE", obj._CodFabricante.Value)
                    Else
                        .Parameters.Add("@COD_FABRICANTE", SqlDbType.Int)
                        .Parameters("@COD_FABRICANTE").Value = DBNull.Value
                    End If


                    If obj._CodMt.HasValue Then
                        .Parameters.AddWithValue("@COD_MT", obj._CodMt.Value)
                    Else
                        .Parameters.Add("@COD_MT", SqlDbType.Int)
                        .Parameters("@COD_MT").Value = DBNull.Value
                    End If


                    ' An empty Codigo is stored as NULL, matching how CarregaDR reads NULL back as
                    ' String.Empty.
                    If obj._Codigo <> String.Empty Then
                        .Parameters.AddWithValue("@CODIGO", obj._Codigo)
                    Else
                        .Parameters.Add("@CODIGO", SqlDbType.VarChar)
                        .Parameters("@CODIGO").Value = DBNull.Value
                    End If


                    ' Zero affected rows means the update found no row matching both the key and
                    ' the stamp. The error is built and any own transaction rolled back, then Exit
                    ' Try skips the identity and stamp reads. Finally still runs, and the
                    ' exception is thrown below.
                    If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
                        myExc = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not bExt Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If

                End With

                ' ExecuteScalar runs on the same command, relying on the connection and
                ' transaction that ExecutaNonQuery left on it. @@IDENTITY returns the last
                ' identity value generated in the session, and it becomes the new key, so the next
                ' Salva on this instance performs an UPDATE.
                If bInsert Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodMaterialFabricante = CInt(oCmd.ExecuteScalar())
                End If

                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM MATERIAIS_FABRICANTES WHERE COD_MATERIAL_FABRICANTE = @COD_MATERIAL_FABRICANTE"
                oCmd.Parameters.AddWithValue("@COD_MATERIAL_FABRICANTE", obj._CodMaterialFabricante.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            ' When bTExterna was True, this method leaves committing to whoever controls the outer
            ' transaction.
            If Not bExt Then
                Call Opcoes.CommitTransacao(True)
            End If

        Catch ex As Exception
            ' The stored exception is thrown from the Catch itself, after any rollback. Finally
            ' still runs FinalizaConnection before it propagates.
            myExc = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmMateriaisFabricantesColCODMT", _
            "frmMateriaisFabricantesColCODFABRICANTE")
            If Not bExt Then
                Call Opcoes.RollbackTransacao(True)
            End If
            Throw myExc
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If Not myExc Is Nothing Then
            Throw myExc
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row identified by obj's key. _CodMaterialFabricante must have a value, otherwise
    ''' .Value throws inside the Try and the error is translated as an exclusion failure.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOMaterialFabricante, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sb As StringBuilder
        Dim myExc As ApplicationException = Nothing

        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If

        Opcoes.InicializaConnection(ML.Valor("TabMateriaisFabricantesSingular"), eGenero.Masculino)

        Dim bExt As Boolean = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            ' A removal record is saved through the same Opcoes, and so inside the same
            ' transaction, before the row is deleted. When this method owns the transaction, a
            ' failing DELETE also rolls back that record.
            Dim objRem As New BOMaterialFabricanteRemocao
            objRem.CodMaterialFabricante = obj._CodMaterialFabricante.Value
            objRem.Salva(Opcoes)

            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder

                sb.Append("DELETE FROM MATERIAIS_FABRICANTES ")
                sb.Append("WHERE	COD_MATERIAL_FABRICANTE = @COD_MATERIAL_FABRICANTE ")
                oCmd.Parameters.AddWithValue("@COD_MATERIAL_FABRICANTE", obj._CodMaterialFabricante.Value)

                ' The affected-row count is not checked, so removing a key with no row completes
                ' without an error here.
                Call Opcoes.ExecutaNonQuery(oCmd, sb.ToString)

            End Using

            If Not bExt Then
                Call Opcoes.CommitTransacao(True)
            End If

        Catch ex As Exception
            ' Unlike Salva, the exception is only stored here and is thrown after Finally has
            ' called FinalizaConnection.
            myExc = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bExt Then
                Call Opcoes.RollbackTransacao(True)
            End If
        Finally
            Call Opcoes.FinalizaConnection(True)
        End Try

        If Not myExc Is Nothing Then
            Throw myExc
        End If
    End Sub

End Class
