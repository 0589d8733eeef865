' Reads, inserts and deletes CHECKLISTS_REMOCOES rows, using a BOOpcoes from InicializaMAT when
' the caller passes none. Reads start from SqlSelect, may add a TOP limit and the parameterized
' conditions from MontaFiltros, and map each row into a BOChecklistRemocao through CarregaDR.
' Every public method calls InicializaConnection before its Try and FinalizaConnection after it,
' and rethrows the error that BOOpcoes converted only after that. Writes run under IniciaTransacao
' and commit or roll back only when bTExterna was False on entry.
Imports System.Text
Imports TeldeRex


Public Class DBChecklistRemocao
    Friend BOChecklistRemocao As Object
#Region "CARREGA OBJETO"
    ''' <summary>
    ''' Fills the caller's obj in place from the row whose COD_CHECKLIST equals CodChecklist and
    ''' returns True. When no row matches it returns False and leaves obj untouched. Only the first
    ''' row is read.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOChecklistRemocao, ByVal CodChecklist As Int32, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
        Dim bReturn As Boolean = False
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If
        Opcoes.InicializaConnection(ML.Valor("TabChecklistRemocoesSingular"), eGenero.Masculino)
        Try

            sb = New StringBuilder

            sb.Append(SqlSelect)
            ' SqlSelect ends with the alias P and a space, so this line adds the only WHERE;
            ' MontaFiltros is not used here.
            sb.Append("WHERE  COD_CHECKLIST = @COD_CHECKLIST ")
            'se preenchido SqlClient specific code é utilizado com maior performance
            Using oCmd As New System.Data.SqlClient.SqlCommand
                'Select específico 

                oCmd.Parameters.AddWithValue("@COD_CHECKLIST", CodChecklist)
                dr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)

                If dr.Read Then
                    bReturn = True
                    DBChecklistRemocao.CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using
            'appl exception tratada
            '18/10/2010
        Catch ex As Exception
            ' dr is still Nothing if the failure came before ExecutaDataReader returned. Either
            ' way it goes to DBControl.FechaDataReader before the error is converted.
            DBControl.FechaDataReader(dr)
            appException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        'Fim do bloco de notificação de erro e limpeza de recursos
        Opcoes.FinalizaConnection(False)

        If Not appException Is Nothing Then
            Throw appException
        End If
        Return bReturn
    End Function
#End Region ' CARREGA OBJETO

#Region "CARREGA ARRAY"
    ''' <summary>
    ''' Returns one object per matching row, in reader order, as a typed array that is empty when
    ''' nothing matches. A Nothing Filtro adds no conditions, and a MaxReg of zero or less means no
    ''' row limit.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0) As BOChecklistRemocao()
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim al As New ArrayList
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If
        Opcoes.InicializaConnection(ML.Valor("TabChecklistRemocoesSingular"), eGenero.Masculino)
        Try

            Dim obj As BOChecklistRemocao
            Using oCmd As New System.Data.SqlClient.SqlCommand
                sb = New StringBuilder

                sb.Append(SqlSelect)

                If MaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))

                'WHERE / JOIN Implementação especifica da customização

                MontaFiltros(Filtro, sb, oCmd, bWhere)


                dr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)

                While dr.Read
                    ' Each row needs a new instance because CarregaDR writes into the object it is
                    ' given; reusing one instance would fill the list with one reference holding
                    ' the last row.
                    obj = New BOChecklistRemocao
                    DBChecklistRemocao.CarregaDR(dr, obj)
                    al.Add(obj)
                End While
                dr.Close()
                dr = Nothing
            End Using
            'appl exception tratada
            '18/10/2010
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            appException = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try

        'Fim do bloco de notificação de erro e limpeza de recursos
        Opcoes.FinalizaConnection(False)

        If Not appException Is Nothing Then
            Throw appException
        End If
        Return DirectCast(al.ToArray(GetType(BOChecklistRemocao)), BOChecklistRemocao())
    End Function
#End Region ' CARREGA ARRAY

#Region "CARREGA DT"
    ''' <summary>
    ''' Builds the same query as CarregaArray but returns a DataTable from ExecutaDataAdapter, with
    ''' columns named as in SqlSelect. Unlike the other reads, any failure is wrapped in an
    ''' ApplicationException with a fixed message instead of going through ExceptionInConsulta.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroChecklistRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Int32 = 0) As DataTable
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        Dim bWhere As Boolean = False
        Dim dt As New DataTable
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If
        Opcoes.InicializaConnection(ML.Valor("TabChecklistRemocoesSingular"), eGenero.Masculino)
        Try

            Using oCmd As New System.Data.SqlClient.SqlCommand

                sb = New StringBuilder

                sb.Append(SqlSelect)

                If MaxReg > 0 Then sb.Replace("SELECT", String.Format("SELECT TOP {0}", MaxReg.ToString))

                'WHERE / JOIN Implementação especifica da customização


                MontaFiltros(Filtro, sb, oCmd, bWhere)


                dt = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)

            End Using
            'appl exception tratada
            '18/10/2010
        Catch ex As Exception
            appException = New ApplicationException("Erro durante a carga do data table de ChecklistRemocao. ", ex)
        End Try

        'Fim do bloco de notificação de erro e limpeza de recursos
        Opcoes.FinalizaConnection(False)

        If Not appException Is Nothing Then
            Throw appException
        End If
        Return dt
    End Function
#End Region ' CARREGA DT

#Region "MONTA FILTROS"
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChecklistRemocao, ByRef sb As StringBuilder, ByRef oCmd As System.Data.SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then

            If Filtro.CodChecklist.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_CHECKLIST = @CodChecklist ")
                oCmd.Parameters.AddWithValue("@CodChecklist", Filtro.CodChecklist.Value)
            End If

            If Filtro.CodChecklistI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_CHECKLIST >= @CodChecklistI ")
                oCmd.Parameters.AddWithValue("@CodChecklistI", Filtro.CodChecklistI.Value)
            End If
            If Filtro.CodChecklistF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_CHECKLIST <= @CodChecklistF ")
                oCmd.Parameters.AddWithValue("@CodChecklistF", Filtro.CodChecklistF.Value)
            End If


            If Filtro.Datahora.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' The exact Datahora match compares the full date and time, so only rows stored at
                ' that same instant match.
                sb.Append("	P.DATAHORA = @Datahora ")
                oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
            End If

            If Filtro.DatahoraI.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA >= @DatahoraI ")
                oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
            End If
            If Filtro.DatahoraF.HasValue Then
                If bWhere = False Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA <= @DatahoraF ")
                oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If


        End If
    End Sub
#End Region ' MONTA FILTROS

#Region "SQL SELECT"
    ''' <summary>
    ''' Must start with SELECT for the TOP rewrite in CarregaArray and CarregaDT, and must list
    ''' every column CarregaDR reads.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder

        'customizar a chamada DBChecklistRemocao.SqlSelect para trazer apenas os campos necessários
        sb.Append("SELECT	COD_CHECKLIST ")
        sb.Append("	,DATAHORA ")
        ' The CAST keeps the name TSTAMP through its alias, so CarregaDR and DataTable callers
        ' find the column under that name.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	CHECKLISTS_REMOCOES P ")
        Return sb.ToString
    End Function
#End Region ' SQL SELECT

#Region "CARREGA DR"
    ''' <summary>
    ''' Copies the current row into obj's fields. A DBNull column sets its field to Nothing, so a
    ''' reused object keeps no value from an earlier row.
    ''' </summary>
    Protected Shared Sub CarregaDR(oDR As System.Data.SqlClient.SqlDataReader, ByRef obj As BOChecklistRemocao)

        If oDR("COD_CHECKLIST") IsNot DBNull.Value Then
            obj._CodChecklist = oDR("COD_CHECKLIST")
        Else
            obj._CodChecklist = Nothing
        End If
        If oDR("DATAHORA") IsNot DBNull.Value Then
            obj._Datahora = oDR("DATAHORA")
        Else
            obj._Datahora = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

    End Sub
#End Region ' CARREGA DR

#Region "SALVA"
    ''' <summary>
    ''' Caso a sua chave primária seja uma IDENTITY, a propriedade CODIGO não será preenchida
    ''' e deverá ser devolvida através do parâmetro ref obj com outra Query
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOChecklistRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If
        Opcoes.InicializaConnection(ML.Valor("TabChecklistRemocoesSingular"), eGenero.Masculino)
        ' Read before IniciaTransacao so it reflects the state on entry; when True, this method
        ' neither commits nor rolls back and leaves that to code outside it.
        Dim bInTransaction = Opcoes.bTExterna
        Try

            Opcoes.IniciaTransacao()

            Using oCmd As New System.Data.SqlClient.SqlCommand

                sb = New StringBuilder

                ' Only COD_CHECKLIST comes from obj and DATAHORA comes from the server's
                ' GETDATE(). obj is not reloaded, so its _Datahora and _Tstamp keep their values
                ' from before the call.
                sb.Append("INSERT INTO CHECKLISTS_REMOCOES( ")
                sb.Append("	COD_CHECKLIST ")
                sb.Append("	,DATAHORA ")
                sb.Append(") VALUES ( ")
                sb.Append("	@COD_CHECKLIST ")
                sb.Append("	,GETDATE() ")
                sb.Append(") ")

                ' _CodChecklist must hold a value; otherwise reading .Value fails and the Catch
                ' handles it like a database error.
                oCmd.Parameters.AddWithValue("@COD_CHECKLIST", obj._CodChecklist.Value)

                ' Zero affected rows counts as a failure. A transaction of this method is rolled
                ' back, Exit Try skips the commit, and the exception is thrown after the Finally
                ' releases the connection.
                If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
                    appException = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                    If Not bInTransaction Then Opcoes.RollbackTransacao(True)
                    Exit Try
                End If
            End Using

            If Not bInTransaction Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            ' This converted exception is thrown from inside the Catch, so the Finally below still
            ' finalizes the connection before it leaves the method.
            appException = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmChecklistsRemocoesColCOD_CHECKLIST")
            If Not bInTransaction Then

                Opcoes.RollbackTransacao(True)

            End If
            Throw appException

        Finally
            Opcoes.FinalizaConnection(True)
        End Try
        ' Only the zero-affected-rows path reaches this with an exception set, because the Catch
        ' throws on its own.
        If Not appException Is Nothing Then
            Throw appException
        End If
    End Sub
#End Region ' SALVA

#Region "REMOVE"
    ''' <summary>
    ''' Deletes by obj._CodChecklist without checking the affected-row count, so removing a code
    ''' that does not exist completes without error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOChecklistRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If
        Opcoes.InicializaConnection(ML.Valor("TabChecklistRemocoesSingular"), eGenero.Masculino)
        Dim bInTransaction = Opcoes.bTExterna
        Try

            Opcoes.IniciaTransacao()

            Using oCmd As New System.Data.SqlClient.SqlCommand
                sb = New StringBuilder

                sb.Append("DELETE FROM CHECKLISTS_REMOCOES ")
                sb.Append("WHERE	COD_CHECKLIST = @COD_CHECKLIST ")

                oCmd.Parameters.AddWithValue("@COD_CHECKLIST", obj._CodChecklist.Value)

                Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
            End Using

            If Not bInTransaction Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            appException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bInTransaction Then

                Opcoes.RollbackTransacao(True)

            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try
        If Not appException Is Nothing Then
            Throw appException
        End If
    End Sub
#End Region ' REMOVE

#Region "REMOVE ALL"
    ''' <summary>
    ''' Because bWhere starts False, a Nothing Filtro or one with no values set appends no WHERE,
    ''' and the statement deletes every row of the table.
    ''' </summary>
    Public Shared Sub RemoveAll(Filtro As FiltroChecklistRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        Dim sb As StringBuilder
        Dim appException As ApplicationException = Nothing
        If Opcoes Is Nothing Then
            Opcoes = BOOpcoes.InicializaMAT
        End If
        Opcoes.InicializaConnection(ML.Valor("TabChecklistRemocoesSingular"), eGenero.Masculino)
        Dim bInTransaction = Opcoes.bTExterna
        Try

            Opcoes.IniciaTransacao()

            Using oCmd As New System.Data.SqlClient.SqlCommand

                sb = New StringBuilder

                ' This form declares the alias P that MontaFiltros' conditions reference; a plain
                ' DELETE FROM without the alias could not resolve P.
                sb.Append("DELETE P FROM CHECKLISTS_REMOCOES P ")

                MontaFiltros(Filtro, sb, oCmd, False)

                Opcoes.ExecutaNonQuery(oCmd, sb.ToString)
            End Using

            If Not bInTransaction Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            appException = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not bInTransaction Then

                Opcoes.RollbackTransacao(True)

            End If
        Finally
            Opcoes.FinalizaConnection(True)
        End Try
        If Not appException Is Nothing Then
            Throw appException
        End If
    End Sub
#End Region ' REMOVE ALL

End Class
