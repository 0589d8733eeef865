' Reads and writes rows of the MATERIAIS_CHECKLIST table for BOMaterialChecklist objects, using
' ADO.NET commands run through a BOOpcoes instance. Every public method follows the same frame: it
' takes or creates a BOOpcoes, calls InicializaConnection, builds parameterized SQL in a
' StringBuilder, runs it, captures any error as an ApplicationException, calls FinalizaConnection,
' and only then rethrows. The read methods share SqlSelect for the column list, MontaFiltros for
' the WHERE clause and CarregaDR to copy a reader row into the object's fields. Salva inserts or
' updates with a timestamp check, and Remove records a removal entry before deleting; both run
' inside a transaction that the caller may already own.
Option Explicit On 

Imports System.Text
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex

''' <summary>
''' All working members are Shared, and the object being loaded or saved is passed in ByRef with its
''' underscore fields set directly.
''' </summary>
Public Class DBMaterialChecklist

    Friend BOMaterialChecklist As Object

#Region "Cargas"

#Region "Carrega"

    ''' <summary>
    ''' Loads the row with the given COD_MATERIAL_CHECKLIST into obj and returns True. With no
    ''' matching row it returns False and leaves obj as it was. A missing Opcoes is replaced by
    ''' BOOpcoes.InicializaMAT().
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOMaterialChecklist, _
                                   ByVal CodMaterialChecklist As Integer, _
                                   Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim sb As StringBuilder
        ' oException stays Nothing unless the Catch assigns it, and that is what the check before
        ' Return tests.
        Dim oException As ApplicationException
        Dim oDR As SqlClient.SqlDataReader
        Dim bRet As Boolean
        oDR = Nothing
        bRet = False

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistSingular"), eGenero.Masculino)

        Try
            sb = New StringBuilder
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_MATERIAL_CHECKLIST = @COD_MATERIAL_CHECKLIST ")
            Using oCmd As New SqlClient.SqlCommand

                oCmd.Parameters.AddWithValue("@COD_MATERIAL_CHECKLIST", CodMaterialChecklist)

                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString())
                ' The key is matched by equality, so only the first row is read.
                If (oDR.Read()) Then

                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                ' oDR is set to Nothing once closed, so only a reader left open by a failure
                ' reaches FechaDataReader in the Catch.
                oDR.Close()
                oDR = Nothing
            End Using


        Catch oExc As Exception

            ' A reader that failed mid-read may still be open, so it is closed before the error is
            ' translated.
            DBControl.FechaDataReader(oDR)

            oException = Opcoes.ExceptionInConsulta(oExc, eMetodoDaException.Consulta)
        End Try

        ' This runs on both the success and the failure path before the captured error is thrown,
        ' so the connection is finalized even when the query fails.
        Opcoes.FinalizaConnection(False)

        If (Not oException Is Nothing) Then

            Throw oException
        End If

        Return bRet
    End Function

#End Region

#Region "CarregaAK1"

    ''' <summary>
    ''' Looks up a row by the pair COD_CHECKLIST and COD_MATERIAL_ESTOQUE. Both arguments must have
    ''' values. Calling .Value on an empty Nullable throws InvalidOperationException, and the Catch
    ''' turns that into a query error through ExceptionInConsulta rather than a False result.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOMaterialChecklist, _
                                      ByVal CodChecklist As System.Nullable(Of Integer), _
                                      ByVal CodMaterialEstoque As System.Nullable(Of Integer), _
                                      Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim sb As StringBuilder
        Dim oException As ApplicationException
        Dim oDR As SqlClient.SqlDataReader
        Dim bRet As Boolean
        oDR = Nothing
        bRet = False

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand

                sb = New StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  COD_CHECKLIST = @COD_CHECKLIST ")
                oCmd.Parameters.AddWithValue("@COD_CHECKLIST", CodChecklist.Value)
                sb.Append("AND  COD_MATERIAL_ESTOQUE = @COD_MATERIAL_ESTOQUE ")
                oCmd.Parameters.AddWithValue("@COD_MATERIAL_ESTOQUE", CodMaterialEstoque.Value)
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString())
                ' If the pair matches several rows, only the first one the server returns is
                ' copied into obj.
                If (oDR.Read()) Then

                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using

        Catch oExc As Exception

            DBControl.FechaDataReader(oDR)

            oException = Opcoes.ExceptionInConsulta(oExc, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If (Not oException Is Nothing) Then

            Throw oException
        End If

        Return bRet
    End Function

#End Region

#Region "CarregaCol"

    ''' <summary>
    ''' Fills a late-bound list, anything exposing Items.Clear and Items.Add of ListItem, with text
    ''' and value pairs for rows matching Filtro. Codes already present in oExceptionList are left
    ''' out. MaxReg greater than zero adds TOP n, while zero or a negative value returns all rows.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterialChecklist, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        Dim sb As StringBuilder
        Dim oException As ApplicationException
        Dim oDR As SqlClient.SqlDataReader
        Dim bWhere As Boolean
        oDR = Nothing
        bWhere = False

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand

                sb = New StringBuilder
                sb.Append("SELECT	")
                If (MaxReg > 0) Then
                    sb.AppendFormat("TOP {0} ", MaxReg.ToString)
                End If
                ' The text column joins the two codes: COD_CHECKLIST 12 and COD_MATERIAL_ESTOQUE
                ' 340 give '12 - 340', and a NULL code becomes an empty string, giving ' - 340'.
                ' VARCHAR(11) fits any Int value including the sign.
                sb.Append("COD_MATERIAL_CHECKLIST, ISNULL(CAST(COD_CHECKLIST AS VARCHAR(11)), '') + ' - ' + ISNULL(CAST(COD_MATERIAL_ESTOQUE AS VARCHAR(11)), '') ")
                ' The alias P is required because MontaFiltros qualifies its columns with P.
                sb.Append("FROM	MATERIAIS_CHECKLIST AS P ")

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' The NOT IN clause is only added for a non-empty exception list, since an empty
                ' IN list is not valid SQL.
                If (Not oExceptionList Is Nothing) Then
                    If (oExceptionList.Items.Count > 0) Then
                        If (Not bWhere) Then
                            sb.Append(" WHERE ")
                            bWhere = True
                        Else
                            sb.Append(" AND ")
                        End If
                        sb.Append(" COD_MATERIAL_CHECKLIST NOT IN ( ")
                        Dim sbExc As New StringBuilder
                        Dim iExc As Integer = 0
                        ' Each excluded value gets its own parameter, so three items yield NOT IN
                        ' ( @Exc0,@Exc1,@Exc2 ) and no value is spliced into the text.
                        For Each oItemE As ListItem In oExceptionList.Items
                            If (sbExc.Length > 0) Then
                                sbExc.Append(",")
                            End If
                            sbExc.Append("@Exc" & iExc.ToString)
                            oCmd.Parameters.AddWithValue("@Exc" & iExc.ToString, oItemE.Value)
                            iExc += 1
                        Next
                        sb.Append(sbExc.ToString)
                        sb.Append(" ) ")
                    End If
                End If

                ' This orders by the second select column, the joined text, so the ordering is by
                ' string: '10 - 5' sorts before '9 - 5'.
                sb.Append("ORDER BY 2 ")
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString())
                ' The list is cleared only after the query has run, so if the query throws, the
                ' existing items remain.
                oList.Items.Clear()
                Do While (oDR.Read())
                    ' Column 1, the joined text, becomes the item's text, and column 0, the code,
                    ' becomes its value.
                    oList.Items.Add(New ListItem(CStr(oDR(1)), CStr(oDR(0))))
                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch oExc As Exception

            DBControl.FechaDataReader(oDR)

            oException = Opcoes.ExceptionInConsulta(oExc, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If (Not oException Is Nothing) Then

            Throw oException
        End If

    End Sub

#End Region

#Region "CarregaArray"

    ''' <summary>
    ''' Returns one new BOMaterialChecklist per matching row as a typed array. With no rows the
    ''' array is empty, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialChecklist, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOMaterialChecklist()
        Dim sb As StringBuilder
        Dim oException As ApplicationException
        Dim oDR As SqlClient.SqlDataReader
        Dim bWhere As Boolean
        Dim oCol As New ArrayList
        oDR = Nothing
        bWhere = False

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand

                sb = New StringBuilder
                sb.Append(SqlSelect())
                ' Replace acts on every 'SELECT' in the builder, so it must run before
                ' MontaFiltros. The CodEstoque and OrdebyDesc subqueries also contain SELECT and
                ' would otherwise get TOP n as well. At this point only the single SELECT from
                ' SqlSelect is present.
                If (MaxReg > 0) Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString())
                Do While (oDR.Read())
                    ' A fresh object is created per row because CarregaDR writes into the instance
                    ' it is given and the collection holds references.
                    Dim obj As New BOMaterialChecklist

                    CarregaDR(oDR, obj)
                    oCol.Add(obj)

                Loop
                oDR.Close()
                oDR = Nothing
            End Using

        Catch oExc As Exception

            DBControl.FechaDataReader(oDR)

            oException = Opcoes.ExceptionInConsulta(oExc, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If (Not oException Is Nothing) Then

            Throw oException
        End If

        ' Passing the element type to ToArray yields a BOMaterialChecklist() instead of an
        ' Object().
        Return oCol.ToArray(GetType(BOMaterialChecklist))
    End Function

#End Region

#Region "CarregaDT"

    ''' <summary>
    ''' Runs the same query as CarregaArray but returns the rows as a DataTable filled by
    ''' ExecutaDataAdapter, with the column names from SqlSelect.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialChecklist, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Dim sb As StringBuilder
        Dim oException As ApplicationException
        Dim bWhere As Boolean
        Dim oTable As New DataTable
        bWhere = False

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand

                sb = New StringBuilder
                sb.Append(SqlSelect())
                If (MaxReg > 0) Then
                    ' This is the same TOP n substitution as in CarregaArray, and it must likewise
                    ' come before MontaFiltros adds its subqueries.
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))
                End If
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                oTable = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString())
            End Using

        Catch oExc As Exception

            ' No reader is opened in this method, so there is nothing to close before translating
            ' the error.
            oException = Opcoes.ExceptionInConsulta(oExc, eMetodoDaException.Consulta)
        End Try

        Opcoes.FinalizaConnection(False)

        If (Not oException Is Nothing) Then

            Throw oException
        End If

        Return oTable
    End Function

#End Region

#Region "MontaFiltros"

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroMaterialChecklist, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Not (Filtro Is Nothing) Then

            If (Filtro.CodChecklist.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST = @CodChecklist ")
                oCmd.Parameters.AddWithValue("@CodChecklist", Filtro.CodChecklist.Value)
            End If

            If (Filtro.CodChecklistI.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST >= @CodChecklistI ")
                oCmd.Parameters.AddWithValue("@CodChecklistI", Filtro.CodChecklistI.Value)
            End If

            If (Filtro.CodChecklistF.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST <= @CodChecklistF ")
                oCmd.Parameters.AddWithValue("@CodChecklistF", Filtro.CodChecklistF.Value)
            End If

            If (Filtro.CodMaterialChecklist.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MATERIAL_CHECKLIST = @CodMaterialChecklist ")
                oCmd.Parameters.AddWithValue("@CodMaterialChecklist", Filtro.CodMaterialChecklist.Value)
            End If

            If (Filtro.CodMaterialChecklistI.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MATERIAL_CHECKLIST >= @CodMaterialChecklistI ")
                oCmd.Parameters.AddWithValue("@CodMaterialChecklistI", Filtro.CodMaterialChecklistI.Value)
            End If

            If (Filtro.CodMaterialChecklistF.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MATERIAL_CHECKLIST <= @CodMaterialChecklistF ")
                oCmd.Parameters.AddWithValue("@CodMaterialChecklistF", Filtro.CodMaterialChecklistF.Value)
            End If

            If (Filtro.CodMaterialEstoque.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MATERIAL_ESTOQUE = @CodMaterialEstoque ")
                oCmd.Parameters.AddWithValue("@CodMaterialEstoque", Filtro.CodMaterialEstoque.Value)
            End If

            If (Filtro.CodMaterialEstoqueI.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MATERIAL_ESTOQUE >= @CodMaterialEstoqueI ")
                oCmd.Parameters.AddWithValue("@CodMaterialEstoqueI", Filtro.CodMaterialEstoqueI.Value)
            End If

            If (Filtro.CodMaterialEstoqueF.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MATERIAL_ESTOQUE <= @CodMaterialEstoqueF ")
                oCmd.Parameters.AddWithValue("@CodMaterialEstoqueF", Filtro.CodMaterialEstoqueF.Value)
            End If

            If (Filtro.Conforme.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.CONFORME = @Conforme ")
                oCmd.Parameters.AddWithValue("@Conforme", Filtro.Conforme.Value)
            End If

            If (Filtro.EstoqueObservado.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ESTOQUE_OBSERVADO = @EstoqueObservado ")
                oCmd.Parameters.AddWithValue("@EstoqueObservado", Filtro.EstoqueObservado.Value)
            End If

            If (Filtro.EstoqueObservadoI.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ESTOQUE_OBSERVADO >= @EstoqueObservadoI ")
                oCmd.Parameters.AddWithValue("@EstoqueObservadoI", Filtro.EstoqueObservadoI.Value)
            End If

            If (Filtro.EstoqueObservadoF.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ESTOQUE_OBSERVADO <= @EstoqueObservadoF ")
                oCmd.Parameters.AddWithValue("@EstoqueObservadoF", Filtro.EstoqueObservadoF.Value)
            End If

            If (Filtro.Timestamp.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Unlike the other filters this comparison is strict: only rows whose TSTAMP, read
                ' as INT, is greater than the given value are kept.
                sb.Append(" CAST(P.TSTAMP AS INT) > @Timestamp ")
                oCmd.Parameters.AddWithValue("@Timestamp", Filtro.Timestamp.Value)
            End If

            ' Keeps rows whose material-stock code belongs to the given COD_ESTOQUE, matched
            ' through a subquery on MATERIAIS_ESTOQUES rather than a column of P.
            If (Filtro.CodEstoque.HasValue) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_MATERIAL_ESTOQUE IN ( ")
                sb.Append("	                           SELECT ME.COD_MATERIAL_ESTOQUE ")
                sb.Append("	                           FROM MATERIAIS_ESTOQUES ME ")
                sb.Append("	                           WHERE ME.COD_ESTOQUE = @CodEstoque ")
                sb.Append("	                          )  ")
                oCmd.Parameters.AddWithValue("@CodEstoque", Filtro.CodEstoque.Value)
            End If

            ' This adds a filter, not an ORDER BY on the outer query. A row is kept only when its
            ' COD_CHECKLIST equals the newest checklist, by highest DATAHORA, among CHECKLISTS
            ' whose COD_ESTOQUE is linked to the row's material. The subquery is correlated on P
            ' and takes no parameter.
            If (Filtro.OrdebyDesc.HasValue AndAlso Filtro.OrdebyDesc.Value) Then
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST = ( ")
                sb.Append("	                    SELECT TOP 1 C.COD_CHECKLIST ")
                sb.Append("	                    FROM CHECKLISTS C ")
                sb.Append("	                    WHERE C.COD_ESTOQUE IN (SELECT ME.COD_ESTOQUE FROM MATERIAIS_ESTOQUES ME WHERE ME.COD_MATERIAL_ESTOQUE = P.COD_MATERIAL_ESTOQUE) ")
                sb.Append("	                    ORDER BY C.DATAHORA DESC ")
                sb.Append("	                   )  ")
            End If
        End If
    End Sub

#End Region

#End Region

#Region "SqlCommand"

    ''' <summary>
    ''' Builds the shared column list and FROM clause for the record readers. The alias P is what
    ''' MontaFiltros refers to, and the trailing space lets a WHERE follow directly. TSTAMP is cast
    ''' to INT so it can be compared with the integer that Salva keeps in _Tstamp.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT	COD_CHECKLIST ")
        sb.Append("	,COD_MATERIAL_CHECKLIST ")
        sb.Append("	,COD_MATERIAL_ESTOQUE ")
        sb.Append("	,CONFORME ")
        sb.Append("	,ESTOQUE_OBSERVADO ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	MATERIAIS_CHECKLIST P ")

        Return sb.ToString()
    End Function

#End Region

#Region "CarregaDR"

    ''' <summary>
    ''' Copies one reader row into obj by column name, so any query passed here must return these
    ''' six columns under these names. A DBNull column sets the matching Nullable field to Nothing,
    ''' meaning no value, rather than to 0 or False.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOMaterialChecklist)
        If (oDR.Item("COD_CHECKLIST") IsNot DBNull.Value) Then

            obj._CodChecklist = CType(oDR("COD_CHECKLIST"), Integer)
        Else

            obj._CodChecklist = Nothing
        End If


        If (oDR.Item("COD_MATERIAL_CHECKLIST") IsNot DBNull.Value) Then

            obj._CodMaterialChecklist = CType(oDR("COD_MATERIAL_CHECKLIST"), Integer)
        Else

            obj._CodMaterialChecklist = Nothing
        End If


        If (oDR.Item("COD_MATERIAL_ESTOQUE") IsNot DBNull.Value) Then

            obj._CodMaterialEstoque = CType(oDR("COD_MATERIAL_ESTOQUE"), Integer)
        Else

            obj._CodMaterialEstoque = Nothing
        End If


        If (oDR.Item("CONFORME") IsNot DBNull.Value) Then

            obj._Conforme = CType(oDR("CONFORME"), Boolean)
        Else

            obj._Conforme = Nothing
        End If


        If (oDR.Item("ESTOQUE_OBSERVADO") IsNot DBNull.Value) Then

            obj._EstoqueObservado = CType(oDR("ESTOQUE_OBSERVADO"), Decimal)
        Else

            obj._EstoqueObservado = Nothing
        End If


        If (oDR.Item("TSTAMP") IsNot DBNull.Value) Then

            obj._Tstamp = CType(oDR("TSTAMP"), Integer)
        Else

            obj._Tstamp = Nothing
        End If


    End Sub

#End Region

    ''' <summary>
    ''' Inserts obj when _CodMaterialChecklist has no value and otherwise updates that row. It then
    ''' reads the key and _Tstamp back from the database. Zero affected rows counts as failure: for
    ''' an update this happens when the row is gone or its stored TSTAMP, read as INT, differs from
    ''' _Tstamp.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOMaterialChecklist, _
                            Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sb As StringBuilder
        Dim oException As ApplicationException
        Dim bInsert As Boolean
        oException = Nothing

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistSingular"), eGenero.Masculino)
        ' This is read before IniciaTransacao so the method knows whether the caller already owns
        ' a transaction, and in that case commit and rollback are left to the caller.
        Dim bTransacaoExterna As Boolean = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand

                sb = New StringBuilder
                With oCmd
                    If Not (obj._CodMaterialChecklist.HasValue) Then

                        bInsert = True

                        sb.Append("INSERT INTO MATERIAIS_CHECKLIST( ")
                        sb.Append("	COD_CHECKLIST ")
                        sb.Append("	,COD_MATERIAL_ESTOQUE ")
                        sb.Append("	,CONFORME ")
                        sb.Append("	,ESTOQUE_OBSERVADO ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_CHECKLIST ")
                        sb.Append("	,@COD_MATERIAL_ESTOQUE ")
                        sb.Append("	,@CONFORME ")
                        sb.Append("	,@ESTOQUE_OBSERVADO ")
                        sb.Append(") ")

                    Else

                        sb.Append("UPDATE MATERIAIS_CHECKLIST SET ")
                        sb.Append("	COD_CHECKLIST = @COD_CHECKLIST ")
                        sb.Append("	,COD_MATERIAL_ESTOQUE = @COD_MATERIAL_ESTOQUE ")
                        sb.Append("	,CONFORME = @CONFORME ")
                        sb.Append("	,ESTOQUE_OBSERVADO = @ESTOQUE_OBSERVADO ")
                        sb.Append("WHERE	COD_MATERIAL_CHECKLIST = @COD_MATERIAL_CHECKLIST ")
                        .Parameters.AddWithValue("@COD_MATERIAL_CHECKLIST", obj._CodMaterialChecklist.Value)
                        ' This is the optimistic check: the update only matches while the row
                        ' still carries the TSTAMP value last read into obj, so a concurrent
                        ' change is not silently overwritten.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

                    End If


                    ' Empty Nullable fields are sent as DBNull with an explicit SqlDbType, because
                    ' a DBNull value alone gives no type to infer.
                    If (obj._CodChecklist.HasValue) Then
                        .Parameters.AddWithValue("@COD_CHECKLIST", obj._CodChecklist.Value)
                    Else
                        .Parameters.Add("@COD_CHECKLIST", SqlDbType.Int)
                        .Parameters("@COD_CHECKLIST").Value = DBNull.Value
                    End If

                    If (obj._CodMaterialEstoque.HasValue) Then
                        .Parameters.AddWithValue("@COD_MATERIAL_ESTOQUE", obj._CodMaterialEstoque.Value)
                    Else
                        .Parameters.Add("@COD_MATERIAL_ESTOQUE", SqlDbType.Int)
                        .Parameters("@COD_MATERIAL_ESTOQUE").Value = DBNull.Value
                    End If

                    If (obj._Conforme.HasValue) Then
                        .Parameters.AddWithValue("@CONFORME", obj._Conforme.Value)
                    Else
                        .Parameters.Add("@CONFORME", SqlDbType.Bit)
                        .Parameters("@CONFORME").Value = DBNull.Value
                    End If

                    If (obj._EstoqueObservado.HasValue) Then
                        .Parameters.AddWithValue("@ESTOQUE_OBSERVADO", obj._EstoqueObservado.Value)
                    Else
                        .Parameters.Add("@ESTOQUE_OBSERVADO", SqlDbType.Decimal)
                        .Parameters("@ESTOQUE_OBSERVADO").Value = DBNull.Value
                    End If


                    ' When no row is affected, an error is built, the local transaction is rolled
                    ' back, and Exit Try skips both the read-back and the commit. The Finally
                    ' block then runs, and the error is thrown after it.
                    If (Opcoes.ExecutaNonQuery(oCmd, sb.ToString()) = 0) Then
                        oException = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                        If Not (bTransacaoExterna) Then Opcoes.RollbackTransacao(True)
                        Exit Try
                    End If

                End With

                ' The identity is read on the same command, which relies on ExecutaNonQuery having
                ' left a connection and transaction on oCmd. The parameters are cleared first
                ' because the new text uses none.
                If (bInsert) Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodMaterialChecklist = CInt(oCmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM MATERIAIS_CHECKLIST WHERE COD_MATERIAL_CHECKLIST = @COD_MATERIAL_CHECKLIST"
                oCmd.Parameters.AddWithValue("@COD_MATERIAL_CHECKLIST", obj._CodMaterialChecklist.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            ' The commit happens only when this call began the transaction itself.
            If Not (bTransacaoExterna) Then
                Opcoes.CommitTransacao(True)
            End If

        Catch oExc As Exception

            ' Errors from the statements, the read-backs or the commit land here. The error is
            ' translated and thrown at once, with Finally running before it leaves the method.
            oException = Opcoes.ExceptionInSalva(oExc, eMetodoDaException.Manutencao, "frmMateriaisChecklistColCOD_CHECKLIST")
            If Not (bTransacaoExterna) Then
                Opcoes.RollbackTransacao(True)
            End If
            Throw oException
        Finally
            ' A failed insert may already have stored a new key in obj. Clearing it keeps obj
            ' marked as new, so the next Salva issues an INSERT rather than an UPDATE against that
            ' key.
            If bInsert AndAlso oException IsNot Nothing Then obj._CodMaterialChecklist = Nothing
            Opcoes.FinalizaConnection(True)
        End Try

        ' An error is only reached here through the zero-rows path, since the Catch throws on its
        ' own.
        If (Not oException Is Nothing) Then
            Throw oException
        End If

    End Sub

#Region "Remove"

    ''' <summary>
    ''' Deletes the row for obj._CodMaterialChecklist. First, after IniciaTransacao and through the
    ''' same Opcoes, it saves a BOMaterialChecklistRemocao entry carrying that code. Commit or
    ''' rollback of the local transaction covers everything run after IniciaTransacao here.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOMaterialChecklist, _
                        Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sb As StringBuilder
        Dim oException As ApplicationException
        oException = Nothing

        If (Opcoes Is Nothing) Then
            Opcoes = BOOpcoes.InicializaMAT()
        End If
        Opcoes.InicializaConnection(ML.Valor("TabMateriaisChecklistSingular"), eGenero.Masculino)

        Dim bTransacaoExterna As Boolean = Opcoes.bTExterna
        Try

            Opcoes.IniciaTransacao()

            With New BOMaterialChecklistRemocao
                ' obj must have a key: .Value on an empty Nullable throws, and the Catch reports
                ' that through ExceptionInExclusao.
                .CodMaterialChecklist = obj._CodMaterialChecklist.Value
                .Salva(Opcoes)
            End With

            Using oCmd As New SqlClient.SqlCommand

                sb = New StringBuilder
                sb.Append("DELETE FROM MATERIAIS_CHECKLIST ")
                sb.Append("WHERE	COD_MATERIAL_CHECKLIST = @COD_MATERIAL_CHECKLIST ")
                oCmd.Parameters.AddWithValue("@COD_MATERIAL_CHECKLIST", obj._CodMaterialChecklist.Value)

                ' The affected row count is not checked, so deleting a code that has no row
                ' completes without error.
                Opcoes.ExecutaNonQuery(oCmd, sb.ToString())
            End Using

            If Not (bTransacaoExterna) Then
                Opcoes.CommitTransacao(True)
            End If
        Catch oExc As Exception

            ' The error is kept and thrown only after the Finally block has finalized the
            ' connection.
            oException = Opcoes.ExceptionInExclusao(oExc, eMetodoDaException.Exclusao)
            If Not (bTransacaoExterna) Then
                Opcoes.RollbackTransacao(True)
            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        If (Not oException Is Nothing) Then
            Throw oException
        End If

    End Sub

#End Region


End Class
