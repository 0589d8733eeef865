' Reads and writes rows of the FECHAMENTO_CONSUMO table as BOFechamentoConsumo objects. The load
' methods start from the column list in SqlSelect, narrow it with a fixed WHERE, an IN list or
' MontaFiltros, run it through a BOOpcoes instance, and copy each row into an object with
' CarregaDR. Salva inserts or updates inside a transaction and then reads back the key and TSTAMP,
' and Remove writes a BOFechamentoConsumoRemocao record before deleting. Each public method uses a
' default BOOpcoes when none is passed, calls InicializaConnection, stores any error in Excp,
' calls FinalizaConnection, and only then throws.
Option Explicit On
Option Strict On

Imports System.Text
Imports TeldeRex

Public Class DBFechamentoConsumo

    Friend BOFechamentoConsumo As Object
    ''' <summary>
    ''' Loads the first row whose COD_MC equals codMc into the caller's obj and returns True. If no
    ''' row matches, it returns False and leaves obj unchanged. Any failure is passed through
    ''' ExceptionInConsulta and thrown after the connection is finalized.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOFechamentoConsumo, codMc As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        Dim Excp As ApplicationException = Nothing
        Dim O As BOFechamentoConsumo = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim achou As Boolean = False

        ' Without caller options, a default BOOpcoes from InicializaMAT is used, so the query does
        ' not join any transaction the caller holds.
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        'Inicializa a transa??o e nomes das tabelas
        Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoingular"), eGenero.Masculino)

        Try
            Dim sb As New Text.StringBuilder
            sb.Append(SqlSelect())
            ' The text from SqlSelect ends with a space after the table alias, so the WHERE clause
            ' can be appended directly.
            sb.Append("WHERE  COD_MC = @COD_MC ")

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Parameters.AddWithValue("@COD_MC", codMc)

                dr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                ' Only the first row is read. If several rows match, the others are ignored.
                If dr.Read Then
                    achou = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
            End Using

        Catch ex As Exception
            ' An error can occur while the reader is still open, so it is closed here before the
            ' connection is finalized.
            DBControl.FechaDataReader(dr)
            Excp = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        ' This runs on both the success path and the error path, before any throw. Read methods
        ' pass False, while Salva and Remove pass True.
        Opcoes.FinalizaConnection(False)

        'Lan?a excess?o
        If Not Excp Is Nothing Then Throw Excp

        Return achou
    End Function
    ''' <summary>
    ''' Same flow as Carrega, but matches on COD_PACIENTE. It returns True and fills obj from the
    ''' first matching row, or returns False when there is none.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOFechamentoConsumo, codPaciente As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
        Dim Excp As ApplicationException = Nothing
        Dim O As BOFechamentoConsumo = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim achou As Boolean = False

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        'Inicializa a transa??o e nomes das tabelas
        Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoingular"), eGenero.Masculino)

        Try
            Dim sb As New Text.StringBuilder
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_PACIENTE = @COD_PACIENTE ")

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Parameters.AddWithValue("@COD_PACIENTE", codPaciente)

                dr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                If dr.Read Then
                    achou = True
                    CarregaDR(dr, obj)
                End If

                dr.Close()
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            Excp = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        'Lan?a excess?o
        If Not Excp Is Nothing Then Throw Excp

        Return achou
    End Function
    ''' <summary>
    ''' Returns every row that matches Filtro as a new array, or an empty array when nothing
    ''' matches. A Nothing filter adds no WHERE, so all rows come back. MaxReg of zero or less means
    ''' no row limit.
    ''' </summary>
    Public Shared Function CarregaArray(Filtro As FiltroFechamentoConsumo, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOFechamentoConsumo()
        Dim Excp As ApplicationException = Nothing
        Dim O As BOFechamentoConsumo = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim WhereOn As Boolean = False

        Dim L As ArrayList = New ArrayList
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        'Inicializa a transa??o e nomes das tabelas
        Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                Dim sb As New Text.StringBuilder
                sb.Append(SqlSelect())
                ' At this point the builder holds only the SqlSelect text, which contains SELECT
                ' once. For example, MaxReg 50 gives "SELECT TOP 50 COD_FECHAMENTO_CONSUMO ...".
                If MaxReg > 0 Then sb.Replace("SELECT", $"SELECT TOP {MaxReg.ToString}")
                ' WhereOn starts as False, so the first active filter writes WHERE and each later
                ' one writes AND.
                MontaFiltros(Filtro, sb, oCmd, WhereOn)
                dr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                While dr.Read
                    ' A new object is created for every row. Reusing one instance would fill the
                    ' list with the same reference many times.
                    O = New BOFechamentoConsumo
                    CarregaDR(dr, O)
                    L.Add(O)
                End While
                dr.Close()
                ' Clearing dr means the catch handler will not touch a reader that is already
                ' closed if a later step in the block fails.
                dr = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            Excp = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        'Lan?a excess?o
        If Not Excp Is Nothing Then
            Throw Excp
        End If

        ' The untyped ArrayList is converted to a typed array. With no rows, the result is an
        ' empty array, not Nothing.
        Return CType(L.ToArray(GetType(BOFechamentoConsumo)), BOFechamentoConsumo())

    End Function


    ''' <summary>
    ''' Returns the rows whose COD_PRESCRICAO is in lCodPrescricoes. An empty list adds no WHERE, so
    ''' every row is returned, limited only by MaxReg. A Nothing list fails on Count inside the Try
    ''' and is rethrown as a query exception.
    ''' </summary>
    Public Shared Function CarregaArray(lCodPrescricoes As List(Of Int32), Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOFechamentoConsumo()
        Dim Excp As ApplicationException = Nothing
        Dim O As BOFechamentoConsumo = Nothing
        Dim dr As SqlClient.SqlDataReader = Nothing

        Dim L As ArrayList = New ArrayList
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        'Inicializa a transa??o e nomes das tabelas
        Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoSingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                Dim sb As New Text.StringBuilder
                sb.Append(SqlSelect())
                If MaxReg > 0 Then sb.Replace("SELECT", $"SELECT TOP {MaxReg.ToString}")
                If lCodPrescricoes.Count > 0 Then
                    ' The integers are joined into the SQL text. For example, [3, 7] gives "WHERE
                    ' COD_PRESCRICAO IN (3,7) ".
                    sb.Append($"WHERE  COD_PRESCRICAO IN ({String.Join(",", lCodPrescricoes)}) ")
                End If
                dr = Opcoes.ExecutaDataReader(oCmd, sb.ToString)
                While dr.Read
                    O = New BOFechamentoConsumo
                    CarregaDR(dr, O)
                    L.Add(O)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(dr)
            Excp = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        'Lan?a excess?o
        If Not Excp Is Nothing Then
            Throw Excp
        End If

        Return CType(L.ToArray(GetType(BOFechamentoConsumo)), BOFechamentoConsumo())

    End Function
    ''' <summary>
    ''' Applies the same filter and MaxReg handling as CarregaArray, but returns a DataTable from
    ''' ExecutaDataAdapter with the SqlSelect columns, including TSTAMP as INT.
    ''' </summary>
    Public Shared Function CarregaDT(Filtro As FiltroFechamentoConsumo, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
        Dim Excp As ApplicationException = Nothing
        Dim WhereOn As Boolean = False
        Dim dt As New DataTable

        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        'Inicializa a transa??o e nomes das tabelas
        Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoingular"), eGenero.Masculino)

        Try
            Using oCmd As New SqlClient.SqlCommand
                Dim sb As New Text.StringBuilder
                sb.Append(SqlSelect())
                If MaxReg > 0 Then sb.Replace("SELECT", $"SELECT TOP {MaxReg.ToString}")
                MontaFiltros(Filtro, sb, oCmd, WhereOn)

                ' No reader is opened here, so the catch handler only converts the exception.
                dt = Opcoes.ExecutaDataAdapter(oCmd, sb.ToString)
            End Using

        Catch ex As Exception
            Excp = Opcoes.ExceptionInConsulta(ex, eMetodoDaException.Consulta)
        End Try
        Opcoes.FinalizaConnection(False)

        'Lan?a excess?o
        If Not Excp Is Nothing Then Throw Excp

        Return dt

    End Function

    Protected Shared Sub MontaFiltros(Filtro As FiltroFechamentoConsumo, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)

        If Not Filtro Is Nothing Then
            If Filtro.CodFechamentoConsumo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' Every condition qualifies its column with the alias P, which SqlSelect gives to
                ' FECHAMENTO_CONSUMO.
                sb.Append("	P.COD_FECHAMENTO_CONSUMO = @CodFechamentoConsumo ")

                oCmd.Parameters.AddWithValue("@CodFechamentoConsumo", Filtro.CodFechamentoConsumo.Value)
            End If
            If Filtro.CodUsuarioChecagem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_USUARIO_CHECAGEM = @CodUsuarioChecagem ")

                oCmd.Parameters.AddWithValue("@CodUsuarioChecagem", Filtro.CodUsuarioChecagem.Value)
            End If
            If Filtro.CodJCP.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_JCP = @CodJCP ")

                oCmd.Parameters.AddWithValue("@CodJCP", Filtro.CodJCP.Value)
            End If
            If Filtro.CodPaciente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_PACIENTE = @CodPaciente ")

                oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
            End If
            If Filtro.DataChecagem.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' DataChecagem matches one exact value, while DataChecagemI and DataChecagemF set
                ' inclusive bounds. All three can be combined.
                sb.Append("	P.DATA_CHECAGEM = @DataChecagem ")

                oCmd.Parameters.AddWithValue("@DataChecagem", Filtro.DataChecagem.Value)
            End If
            If Filtro.DataChecagemI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATA_CHECAGEM >= @DataChecagemI ")

                oCmd.Parameters.AddWithValue("@DataChecagemI", Filtro.DataChecagemI.Value)
            End If
            If Filtro.DataChecagemF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATA_CHECAGEM <= @DataChecagemF ")

                oCmd.Parameters.AddWithValue("@DataChecagemF", Filtro.DataChecagemF.Value)
            End If
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The value is written into the SQL text as a literal rather than as a parameter.
                ' The condition keeps rows whose stamp, cast to INT, is greater than it. For
                ' example, 1200 keeps a row stamped 1201 but not one stamped 1200.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds the shared column list. Callers rely on its single SELECT keyword for the TOP
    ''' replacement, on the alias P for MontaFiltros, and on the trailing space before they append
    ''' WHERE.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New Text.StringBuilder
        sb.Append("SELECT	COD_FECHAMENTO_CONSUMO ")
        sb.Append("	,COD_USUARIO_CHECAGEM ")
        sb.Append("	,COD_JCP ")
        sb.Append("	,COD_PACIENTE ")
        sb.Append("	,DATA_CHECAGEM ")
        ' TSTAMP is returned as INT so that CarregaDR can read it as Integer and Salva can
        ' compare it in the version check. Changing this cast breaks both.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	FECHAMENTO_CONSUMO P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's backing fields and turns each database NULL into
    ''' Nothing. Columns are read by name, so each one must appear in SqlSelect.
    ''' </summary>
    Protected Overloads Shared Sub CarregaDR(oDR As SqlClient.SqlDataReader, ByRef obj As BOFechamentoConsumo)
        If oDR.Item("COD_FECHAMENTO_CONSUMO") IsNot DBNull.Value Then
            obj._CodFechamentoConsumo = CType(oDR.Item("COD_FECHAMENTO_CONSUMO"), Integer?)
        Else
            obj._CodFechamentoConsumo = Nothing
        End If

        If oDR.Item("COD_JCP") IsNot DBNull.Value Then
            obj._CodJCP = CType(oDR.Item("COD_JCP"), Integer?)
        Else
            obj._CodJCP = Nothing
        End If

        If oDR.Item("COD_USUARIO_CHECAGEM") IsNot DBNull.Value Then
            obj._CodUsuarioChecagem = CType(oDR.Item("COD_USUARIO_CHECAGEM"), Integer?)
        Else
            obj._CodUsuarioChecagem = Nothing
        End If

        If oDR.Item("DATA_CHECAGEM") IsNot DBNull.Value Then
            obj._DataChecagem = CType(oDR.Item("DATA_CHECAGEM"), Date?)
        Else
            obj._DataChecagem = Nothing
        End If

        If oDR.Item("COD_PACIENTE") IsNot DBNull.Value Then
            obj._CodPaciente = CType(oDR.Item("COD_PACIENTE"), Integer?)
        Else
            obj._CodPaciente = Nothing
        End If

        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Inserts when obj has no key and otherwise updates with a TSTAMP check. On success, obj holds
    ''' its key and current stamp. On failure, the exception is thrown, and for an insert the key
    ''' and stamp are reset first.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOFechamentoConsumo, Optional Opcoes As BOOpcoes = Nothing)
        Dim Excp As ApplicationException = Nothing
        Dim inserir As Boolean
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoSingular"), eGenero.Masculino)
        ' TE is True when the transaction belongs to the caller. In that case this method neither
        ' commits nor rolls back and leaves that to the caller.
        Dim TE As Boolean = Opcoes.bTExterna

        Try
            'Inicia transacao

            Opcoes.IniciaTransacao()

            Using oCmd As New SqlClient.SqlCommand
                Dim sb As New Text.StringBuilder

                'Salva a tabela principal
                If obj._CodFechamentoConsumo Is Nothing Then
                    ' inserir stays False for an update. The identity read and the reset in
                    ' Finally both depend on it.
                    inserir = True
                    sb.Append("INSERT INTO FECHAMENTO_CONSUMO( ")
                    sb.Append("	COD_JCP ")
                    sb.Append("	,COD_USUARIO_CHECAGEM ")
                    sb.Append("	,COD_PACIENTE ")
                    sb.Append("	,DATA_CHECAGEM ")
                    sb.Append("	) VALUES ( ")
                    sb.Append("	@COD_JCP ")
                    sb.Append("	,@COD_USUARIO_CHECAGEM ")
                    sb.Append("	,@COD_PACIENTE ")
                    sb.Append("	,@DATA_CHECAGEM ")
                    sb.Append(" ) ")
                Else
                    sb.Append("UPDATE FECHAMENTO_CONSUMO SET ")
                    sb.Append("	COD_JCP= @COD_JCP ")
                    sb.Append("	,COD_USUARIO_CHECAGEM = @COD_USUARIO_CHECAGEM ")
                    sb.Append("	,COD_PACIENTE = @COD_PACIENTE ")
                    sb.Append("	,DATA_CHECAGEM = @DATA_CHECAGEM ")
                    sb.Append(" WHERE COD_FECHAMENTO_CONSUMO = @COD_FECHAMENTO_CONSUMO ")
                    oCmd.Parameters.AddWithValue("@COD_FECHAMENTO_CONSUMO", obj._CodFechamentoConsumo.Value)
                    ' The version check makes the update optimistic. TSTAMP was read as an INT
                    ' by SqlSelect, so the row's stamp is cast to INT here before comparing. If
                    ' the row was changed or deleted since it was loaded, no row matches, and
                    ' the zero count below turns into an exception.
                    sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                    oCmd.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                End If

                ' Each nullable value is sent as a typed parameter set to DBNull.Value when it is
                ' empty, so the column is stored as NULL.
                If Not obj._CodJCP Is Nothing Then
                    oCmd.Parameters.AddWithValue("@COD_JCP", obj._CodJCP.Value)
                Else
                    oCmd.Parameters.Add("@COD_JCP", SqlDbType.Int)
                    oCmd.Parameters("@COD_JCP").Value = DBNull.Value
                End If

                If Not obj._DataChecagem Is Nothing Then
                    oCmd.Parameters.AddWithValue("@DATA_CHECAGEM", obj._DataChecagem.Value)
                Else
                    oCmd.Parameters.Add("@DATA_CHECAGEM", SqlDbType.DateTime)
                    oCmd.Parameters("@DATA_CHECAGEM").Value = DBNull.Value
                End If

                If Not obj._CodUsuarioChecagem Is Nothing Then
                    oCmd.Parameters.AddWithValue("@COD_USUARIO_CHECAGEM", obj._CodUsuarioChecagem.Value)
                Else
                    oCmd.Parameters.Add("@COD_USUARIO_CHECAGEM", SqlDbType.Int)
                    oCmd.Parameters("@COD_USUARIO_CHECAGEM").Value = DBNull.Value
                End If

                If Not obj._CodPaciente Is Nothing Then
                    oCmd.Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
                Else
                    oCmd.Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
                    oCmd.Parameters("@COD_PACIENTE").Value = DBNull.Value
                End If

                ' No affected rows means the insert failed, or the update found no row with the
                ' same key and stamp. Exit Try skips the key and stamp reads and the commit, the
                ' Finally block runs, and the stored exception is thrown at the end.
                If Opcoes.ExecutaNonQuery(oCmd, sb.ToString) = 0 Then
                    Excp = Opcoes.ExceptionInExecuteNonQuery(New ApplicationException(""), eMetodoDaException.ExecuteNonQuery)
                    If Not TE Then Opcoes.RollbackTransacao(True)
                    Exit Try
                End If

                'Obtem o Identity
                If inserir Then
                    ' The key query takes no parameters, so the update parameters are cleared. It
                    ' runs on the same command right after the insert.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodFechamentoConsumo = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                ' This read-back runs after both an insert and an update.
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM FECHAMENTO_CONSUMO WHERE COD_FECHAMENTO_CONSUMO = @COD_FECHAMENTO_CONSUMO"
                oCmd.Parameters.AddWithValue("@COD_FECHAMENTO_CONSUMO", obj._CodFechamentoConsumo.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            ' The commit happens only when this method started its own transaction.
            If Not TE Then Opcoes.CommitTransacao(True)

        Catch ex As Exception
            ' The catch converts and rethrows the error. The Finally block still runs before the
            ' exception leaves the method, so the final Throw is reached only from the zero-rows
            ' path.
            Excp = Opcoes.ExceptionInSalva(ex, eMetodoDaException.Manutencao, "frmFechamentoConsumoColCODFECHAMENTOCONSUMO", "frmFechamentoConsumoColCODFECHAMENTOCONSUMO")
            If Not TE Then Opcoes.RollbackTransacao(True)
            Throw Excp
        Finally
            ' In a single-line If, both statements after the colon are conditional. After a failed
            ' insert, obj looks new again, so the next Salva inserts instead of updating a key
            ' that was never committed.
            If inserir AndAlso Excp IsNot Nothing Then obj._CodFechamentoConsumo = Nothing : obj._Tstamp = Nothing
            Opcoes.FinalizaConnection(True)
        End Try
        If Not Excp Is Nothing Then Throw Excp

    End Sub
    ''' <summary>
    ''' Writes a BOFechamentoConsumoRemocao record for the key, then deletes the row inside the
    ''' transaction started here. obj must have a key, because a Nothing key fails at Value inside
    ''' the Try. No TSTAMP check is made.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOFechamentoConsumo, Optional Opcoes As BOOpcoes = Nothing)
        Dim Excp As ApplicationException = Nothing
        If Opcoes Is Nothing Then Opcoes = BOOpcoes.InicializaMAT()
        Opcoes.InicializaConnection(ML.Valor("TabFechamentoConsumoingular"), eGenero.Masculino)
        Dim Te As Boolean = Opcoes.bTExterna

        Try
            Opcoes.IniciaTransacao()

            Dim OReg As New BOFechamentoConsumoRemocao
            OReg.CodFechamentoConsumo = obj._CodFechamentoConsumo.Value
            ' The record is saved with the same Opcoes the transaction was started on, before the
            ' delete runs.
            OReg.Salva(Opcoes)

            Using oCmd As New SqlClient.SqlCommand
                Dim sb As New Text.StringBuilder

                'Monta o comando sql
                sb.Append("DELETE FROM FECHAMENTO_CONSUMO ")
                sb.Append("WHERE	COD_FECHAMENTO_CONSUMO = @COD_FECHAMENTO_CONSUMO ")
                oCmd.Parameters.AddWithValue("@COD_FECHAMENTO_CONSUMO", obj._CodFechamentoConsumo.Value)
                ' The affected-row count is not checked, so removing a row that is already gone
                ' raises no error.
                Opcoes.ExecutaNonQuery(oCmd, sb.ToString)

            End Using

            ' As in Salva, commit and rollback happen here only when this method owns the
            ' transaction.
            If Not Te Then Opcoes.CommitTransacao(True)


        Catch ex As Exception
            Excp = Opcoes.ExceptionInExclusao(ex, eMetodoDaException.Exclusao)
            If Not Te Then Opcoes.RollbackTransacao(True)
        Finally
            Opcoes.FinalizaConnection(True)
        End Try

        'Lan?a excess?o
        If Not Excp Is Nothing Then Throw Excp

    End Sub
End Class
