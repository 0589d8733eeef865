' Loads, saves and deletes rows of the CHECKLISTS table as BOChecklist objects, with a BOOpcoes
' instance supplying the connection, command execution, transactions and exception wrapping. Each
' public method defaults Opcoes to BOOpcoes.InicializaMAT, calls InicializaConnection, does its
' work in a Try, turns any exception into one from an Opcoes ExceptionIn method, calls
' FinalizaConnection and only then throws. The three queries start from SqlSelect; CarregaArray
' and CarregaDT append conditions through MontaFiltros, and Carrega and CarregaArray copy each row
' into an object with CarregaDR. Salva and Remove call IniciaTransacao and commit or roll back
' themselves only when Opcoes.bTExterna was False on entry.
Imports SAPHPBO.Sap.eventos
Imports System.Text
Imports SAPHPBO
Imports System.Data.SqlClient
Imports TeldeRex.ML

''' <summary>
''' Has only shared data methods plus an empty constructor, so callers use it without creating an
''' instance.
''' </summary>
Public Class DBChecklist
       Friend BOChecklist
       Sub New()
       End Sub
#Region "Da classe singular"
#Region "Métodos de consulta"
       ''' <summary>
       ''' Returns True and fills obj when a row has the given code; returns False and leaves obj
       ''' unchanged when none does.
       ''' </summary>
       Public Shared Function Carrega(ByRef obj As BOChecklist,
                                     ByVal CodChecklist As Integer,
                                    Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean

           Dim sb As StringBuilder
           Dim oExc As ApplicationException = Nothing
           Dim oDR As SqlDataReader = Nothing
           Dim bAchou As Boolean = False
           If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
           Opcoes.InicializaConnection(Valor("TabChecklistsSingular"), eGenero.Masculino)
           Try
               sb = New StringBuilder
               sb.Append(SqlSelect)
               ' SqlSelect ends with a space after the alias P, so this unqualified condition
               ' joins cleanly after the FROM clause.
               sb.Append("WHERE  COD_CHECKLIST = @COD_CHECKLIST ")
               Using oCmd As New SqlCommand
                   oCmd.Parameters.AddWithValue("@COD_CHECKLIST", CodChecklist)
                   oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                   ' Only the first row returned is copied into obj.
                   If oDR.Read Then
                       bAchou = True
                       CarregaDR(oDR, obj)
                   End If
                   oDR.Close()
               End Using
           Catch ex As Exception
               DBControl.FechaDataReader(oDR)
               oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
           End Try
           Opcoes.FinalizaConnection(False)
           If oExc IsNot Nothing Then Throw oExc
           Return bAchou
       End Function
       ''' <summary>
       ''' Returns one BOChecklist per matching row, a zero-length array when nothing matches, and
       ''' every row when Filtro is Nothing and MaxReg is 0.
       ''' </summary>
       Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklist,
                                   Optional ByVal Opcoes As BOOpcoes = Nothing,
                                   Optional ByVal MaxReg As Integer = 0) As BOChecklist()

           Dim sb As StringBuilder
           Dim oExc As ApplicationException = Nothing
           Dim oDR As SqlDataReader = Nothing
           ' Starts False because SqlSelect has no WHERE clause; MontaFiltros uses it to choose
           ' between WHERE and AND.
           Dim bWhere As Boolean = False
           Dim al As New ArrayList
           If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
           Opcoes.InicializaConnection(Valor("TabChecklistsSingular"), eGenero.Masculino)
           Try
               Dim obj As BOChecklist
               Using oCmd As New SqlCommand
                   sb = New StringBuilder
                   sb.Append(SqlSelect)
                   ' Done before MontaFiltros runs, so Replace sees only the SqlSelect text, which
                   ' has one SELECT; e.g. MaxReg 50 turns it into "SELECT TOP 50" and limits the
                   ' result to 50 rows.
                   If MaxReg > 0 Then
                       sb.Replace("SELECT", "SELECT TOP " & MaxReg.ToString)
                   End If

                   MontaFiltros(Filtro, sb, oCmd, bWhere)

                   oDR = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                   While oDR.Read
                       obj = New BOChecklist
                       CarregaDR(oDR, obj)
                       al.Add(obj)
                   End While
                   ' Cleared so that an exception raised after this point gives the Catch block
                   ' Nothing instead of the closed reader.
                   oDR.Close() : oDR = Nothing
               End Using
           Catch ex As Exception
               DBControl.FechaDataReader(oDR)
               oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
           End Try
           Opcoes.FinalizaConnection(False)
           If oExc IsNot Nothing Then Throw oExc
           ' ArrayList.ToArray with a Type returns a general Array of that element type, which
           ' CType then converts to BOChecklist().
           Return CType(al.ToArray(GetType(BOChecklist)), BOChecklist())
       End Function
       ''' <summary>
       ''' Builds the same SQL as CarregaArray but fills a DataTable through ExecutaDataAdapter, so
       ''' the rows stay as columns and no reader needs closing on error.
       ''' </summary>
       Public Shared Function CarregaDT(ByVal Filtro As FiltroChecklist,
                                   Optional ByVal Opcoes As BOOpcoes = Nothing,
                                   Optional ByVal MaxReg As Integer = 0) As DataTable

           Dim sb As StringBuilder
           Dim oExc As ApplicationException = Nothing
           Dim bWhere As Boolean = False
           Dim ds As New DataTable
           If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
           Opcoes.InicializaConnection(Valor("TabChecklistsSingular"), eGenero.Masculino)
           Try
               Using oCmd As New SqlCommand
                   sb = New StringBuilder
                   sb.Append(SqlSelect)
                   If MaxReg > 0 Then
                       sb.Replace("SELECT", "SELECT TOP " & MaxReg.ToString)
                   End If

                   MontaFiltros(Filtro, sb, oCmd, bWhere)

                   ds = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)
               End Using
           Catch ex As Exception
               oExc = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
           End Try
           Opcoes.FinalizaConnection(False)
           If oExc IsNot Nothing Then Throw oExc
           Return ds
       End Function
       Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklist, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
           If Filtro IsNot Nothing Then
               If Filtro.CodChecklist.HasValue Then
                   If Not bWhere Then
                       sb.Append(" WHERE ")
                       bWhere = True
                   Else
                       sb.Append(" AND ")
                   End If
                   sb.Append("	P.COD_CHECKLIST = @CodChecklist ")
                   oCmd.Parameters.AddWithValue("@CodChecklist", Filtro.CodChecklist.Value)
               End If
               If Filtro.CodChecklistI.HasValue Then
                   If Not bWhere Then
                       sb.Append(" WHERE ")
                       bWhere = True
                   Else
                       sb.Append(" AND ")
                   End If
                   sb.Append("	P.COD_CHECKLIST >= @CodChecklistI ")
                   oCmd.Parameters.AddWithValue("@CodChecklistI", Filtro.CodChecklistI.Value)
               End If
               If Filtro.CodChecklistF.HasValue Then
                   If Not bWhere Then
                       sb.Append(" WHERE ")
                       bWhere = True
                   Else
                       sb.Append(" AND ")
                   End If
                   sb.Append("	P.COD_CHECKLIST <= @CodChecklistF ")
                   oCmd.Parameters.AddWithValue("@CodChecklistF", Filtro.CodChecklistF.Value)
               End If
               If Filtro.CodEstoque.HasValue Then
                   If Not bWhere Then
                       sb.Append(" WHERE ")
                       bWhere = True
                   Else
                       sb.Append(" AND ")
                   End If
                   sb.Append("	P.COD_ESTOQUE = @CodEstoque ")
                   oCmd.Parameters.AddWithValue("@CodEstoque", Filtro.CodEstoque.Value)
               End If
               If Filtro.CodEstoqueI.HasValue Then
                   If Not bWhere Then
                       sb.Append(" WHERE ")
                       bWhere = True
                   Else
                       sb.Append(" AND ")
                   End If
                   sb.Append("	P.COD_ESTOQUE >= @CodEstoqueI ")
                   oCmd.Parameters.AddWithValue("@CodEstoqueI", Filtro.CodEstoqueI.Value)
               End If
               If Filtro.CodEstoqueF.HasValue Then
                   If Not bWhere Then
                       sb.Append(" WHERE ")
                       bWhere = True
                   Else
                       sb.Append(" AND ")
                   End If
                   sb.Append("	P.COD_ESTOQUE <= @CodEstoqueF ")
                   oCmd.Parameters.AddWithValue("@CodEstoqueF", Filtro.CodEstoqueF.Value)
               End If
               If Filtro.CodUsuario.HasValue Then
                   If Not bWhere Then
                       sb.Append(" WHERE ")
                       bWhere = True
                   Else
                       sb.Append(" AND ")
                   End If
                   sb.Append("	P.COD_USUARIO = @CodUsuario ")
                   oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
               End If
               If Filtro.CodUsuarioI.HasValue Then
                   If Not bWhere Then
                       sb.Append(" WHERE ")
                       bWhere = True
                   Else
                       sb.Append(" AND ")
                   End If
                   sb.Append("	P.COD_USUARIO >= @CodUsuarioI ")
                   oCmd.Parameters.AddWithValue("@CodUsuarioI", Filtro.CodUsuarioI.Value)
               End If
               If Filtro.CodUsuarioF.HasValue Then
                   If Not bWhere Then
                       sb.Append(" WHERE ")
                       bWhere = True
                   Else
                       sb.Append(" AND ")
                   End If
                   sb.Append("	P.COD_USUARIO <= @CodUsuarioF ")
                   oCmd.Parameters.AddWithValue("@CodUsuarioF", Filtro.CodUsuarioF.Value)
               End If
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
               ' Keeps rows whose INT form of TSTAMP is strictly greater than the given value,
               ' e.g. 1500 keeps 1501 and up; this value goes into the SQL text itself, not into a
               ' parameter.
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
#End Region

       ''' <summary>
       ''' Holds the column list that CarregaDR reads, the alias P that MontaFiltros uses, and no
       ''' WHERE clause. Its text starts with SELECT, which CarregaArray and CarregaDT rewrite to
       ''' add TOP.
       ''' </summary>
       Protected Shared Function SqlSelect() As String
           Dim sb As New StringBuilder
           sb.Append("SELECT	COD_CHECKLIST ")
           sb.Append("	,COD_ESTOQUE ")
           sb.Append("	,COD_USUARIO ")
           sb.Append("	,DATAHORA ")
           ' TSTAMP comes back as INT so that CarregaDR can unbox it as Integer and Salva can
           ' compare it with the same cast.
           sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
           sb.Append("FROM	CHECKLISTS P ")
           Return sb.ToString
       End Function
       ''' <summary>
       ''' Copies each column into obj's fields, storing Nothing for DBNull. DirectCast only
       ''' unboxes, so each column must arrive as an Integer, or as a Date for DATAHORA, or the cast
       ''' throws.
       ''' </summary>
       Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOChecklist)
           If Not oDR("COD_CHECKLIST") Is DBNull.Value Then
               obj._CodChecklist = DirectCast(oDR("COD_CHECKLIST"), Integer?)
           Else
               obj._CodChecklist = Nothing
           End If
           If Not oDR("COD_ESTOQUE") Is DBNull.Value Then
               obj._CodEstoque = DirectCast(oDR("COD_ESTOQUE"), Integer?)
           Else
               obj._CodEstoque = Nothing
           End If
           If Not oDR("COD_USUARIO") Is DBNull.Value Then
               obj._CodUsuario = DirectCast(oDR("COD_USUARIO"), Integer?)
           Else
               obj._CodUsuario = Nothing
           End If
           If Not oDR("DATAHORA") Is DBNull.Value Then
               obj._Datahora = DirectCast(oDR("DATAHORA"), Date?)
           Else
               obj._Datahora = Nothing
           End If
           If Not oDR("TSTAMP") Is DBNull.Value Then
               obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
           Else
               obj._Tstamp = Nothing
           End If
       End Sub

#Region "Métodos de manutenção"
       ''' <summary>
       ''' Inserts when obj has no code, otherwise updates. After an insert, obj receives the
       ''' generated code. Either way obj._Tstamp is read back, so obj can be saved again.
       ''' </summary>
       Public Shared Sub Salva(ByRef obj As BOChecklist,
                              Optional ByVal Opcoes As BOOpcoes = Nothing)

           Dim sb As StringBuilder
           Dim oExc As ApplicationException = Nothing
           Dim bInsert As Boolean
           If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
           Opcoes.InicializaConnection(Valor("TabChecklistsSingular"), eGenero.Masculino)
           ' Read before IniciaTransacao; the commit and both rollbacks below run only when it was
           ' False.
           Dim bTExterna As Boolean = Opcoes.bTExterna
           Try
               Opcoes.IniciaTransacao()
               Using oCmd As New SqlCommand
                   With oCmd
                       sb = New StringBuilder
                       ' An object without a code is inserted; COD_CHECKLIST is left out of the
                       ' INSERT, and the code the database generates is read back below.
                       If Not obj._CodChecklist.HasValue Then
                           bInsert = True
                           sb.Append("INSERT INTO CHECKLISTS( ")
                           sb.Append("	COD_ESTOQUE ")
                           sb.Append("	,COD_USUARIO ")
                           sb.Append("	,DATAHORA ")
                           sb.Append(") VALUES ( ")
                           sb.Append("	@COD_ESTOQUE ")
                           sb.Append("	,@COD_USUARIO ")
                           sb.Append("	,@DATAHORA ")
                           sb.Append(") ")
                       Else
                           sb.Append("UPDATE CHECKLISTS SET ")
                           sb.Append("	COD_ESTOQUE = @COD_ESTOQUE ")
                           sb.Append("	,COD_USUARIO = @COD_USUARIO ")
                           sb.Append("	,DATAHORA = @DATAHORA ")
                           sb.Append("WHERE	COD_CHECKLIST = @COD_CHECKLIST ")
                           .Parameters.AddWithValue("@COD_CHECKLIST", obj._CodChecklist.Value)
                           ' Optimistic concurrency: the stamp read as INT in SqlSelect is compared
                           ' as INT here, so the UPDATE matches only if no one changed
                           ' the row since it was loaded.
                           sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                           .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                       End If
                       ' A null field is bound with an explicit SqlDbType and DBNull.Value,
                       ' because there is no value for AddWithValue to take a type from.
                       If obj._CodEstoque.HasValue Then
                           .Parameters.AddWithValue("@COD_ESTOQUE", obj._CodEstoque.Value)
                       Else
                           .Parameters.Add("@COD_ESTOQUE", SqlDbType.Int)
                           .Parameters("@COD_ESTOQUE").Value = DBNull.Value
                       End If
                       If obj._CodUsuario.HasValue Then
                           .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                       Else
                           .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                           .Parameters("@COD_USUARIO").Value = DBNull.Value
                       End If
                       If obj._Datahora.HasValue Then
                           .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
                       Else
                           .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                           .Parameters("@DATAHORA").Value = DBNull.Value
                       End If
                       ' Zero affected rows means the stamp no longer matched or the row is gone.
                       ' A transaction of this method is rolled back, Exit Try skips the commit,
                       ' and the exception is thrown after the connection is finalized.
                       If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
                           oExc = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                           If Not bTExterna Then Opcoes.RollbackTransacao(True)
                           Exit Try
                       End If
                   End With
                   ' Runs on the same command after the INSERT. The insert's parameters are
                   ' cleared first because the query takes none.
                   If bInsert Then
                       oCmd.Parameters.Clear()
                       oCmd.CommandText = ("SELECT @@IDENTITY")
                       obj._CodChecklist = CInt(oCmd.ExecuteScalar)

                   End If
                   ' The stored TSTAMP is read back in its INT form, so the next update of this
                   ' object compares against the current value.
                   oCmd.Parameters.Clear()
                   ' By this point obj._CodChecklist has a value, either from the caller for an
                   ' update or from @@IDENTITY for an insert.
                   oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHECKLISTS WHERE COD_CHECKLIST = @COD_CHECKLIST"
                   oCmd.Parameters.AddWithValue("@COD_CHECKLIST", obj._CodChecklist.Value)
                   obj._Tstamp = CInt(oCmd.ExecuteScalar())
               End Using
               ' Comes after the stamp is read, so the write and the read-back belong to the same
               ' transaction.
               If Not bTExterna Then Opcoes.CommitTransacao(True)
           Catch ex As Exception
               ' The Finally block still runs after this Throw, so the object is reset and the
               ' connection finalized before the exception reaches the caller.
               oExc = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmChecklistsColCOD_ESTOQUE")
               If Not bTExterna Then Opcoes.RollbackTransacao(True)
               Throw oExc
           Finally
               ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
               If bInsert AndAlso oExc IsNot Nothing Then obj._CodChecklist = Nothing : obj._Tstamp = Nothing
               Opcoes.FinalizaConnection(True)
           End Try
           ' Reached with an exception only on the zero-rows path, where Exit Try skipped the
           ' commit.
           If oExc IsNot Nothing Then Throw oExc
       End Sub
       ''' <summary>
       ''' Deletes the row for obj's code; obj itself is not changed. A code of Nothing makes .Value
       ''' throw inside the Try, and that error is passed through ExceptionInExclusao like any
       ''' other.
       ''' </summary>
       Public Shared Sub Remove(ByRef obj As BOChecklist,
                               Optional ByVal Opcoes As BOOpcoes = Nothing)
           Dim sb As StringBuilder
           Dim oExc As ApplicationException = Nothing
           If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT
           Opcoes.InicializaConnection(Valor("TabChecklistsSingular"), eGenero.Masculino)
           Dim bTExterna As Boolean = Opcoes.bTExterna
           Try
               Opcoes.IniciaTransacao()
               ' The BOChecklistRemocao record is saved with the same Opcoes before the DELETE, so
               ' when this method owns the transaction, a failed delete rolls both back.
               Dim oChecklistRemocao As New BOChecklistRemocao
               oChecklistRemocao.CodChecklist = obj._CodChecklist.Value
               oChecklistRemocao.Salva(Opcoes)
               Using oCmd As New SqlCommand
                   sb = New StringBuilder
                   sb.Append("DELETE FROM CHECKLISTS ")
                   sb.Append("WHERE	COD_CHECKLIST = @COD_CHECKLIST ")
                   oCmd.Parameters.AddWithValue("@COD_CHECKLIST", obj._CodChecklist.Value)
                   ' The affected-row count is not checked here, so deleting a code that has no
                   ' row raises no error.
                   Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
               End Using
               If Not bTExterna Then Opcoes.CommitTransacao(True)
           Catch ex As Exception
               oExc = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
               If Not bTExterna Then Opcoes.RollbackTransacao(True)
           Finally
               Opcoes.FinalizaConnection(True)
           End Try
           If oExc IsNot Nothing Then Throw oExc
       End Sub
#End Region

#End Region

   End Class
