' Reads and writes rows of the TERMOS_PACIENTES table for BOTermoPaciente objects through shared
' ADO.NET methods. The load methods start from the SELECT built by SqlSelect and add WHERE
' conditions from a FiltroTermoPaciente through MontaFiltros. CarregaDR then copies each row into
' an object. Salva and Remove write through parameterized INSERT, UPDATE and DELETE commands, with
' values added by ParametrosSqlCommand. Every public method either opens its own connection
' through DBControl and releases it at the end, or runs on the connection of a transaction the
' caller passes in, which it never commits, rolls back or releases. The TSTAMP read at load time
' is the value each UPDATE is checked against.
Imports System.Text
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex

''' <summary>
''' Holds only Shared methods, and none of the shown methods reads instance state, so callers use
''' the class without creating it.
''' </summary>
Public Class DBTermoPaciente
    Friend BOTermoPaciente As Object

#Region "Métodos Genéricos"
    ''' <summary>
    ''' Loads one row by primary key into obj and returns True, or returns False and leaves obj
    ''' unchanged when no row matches. Only the first row is read. obj must already carry CurrentDB
    ''' when no transaction is passed, because that picks the database.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOTermoPaciente, CodTermoPaciente As Integer, Optional Trans As Object = Nothing) As Boolean
        Dim oCn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bReturn As Boolean = False

        ' Two connection modes are used throughout the file. With no Trans a pooled connection
        ' comes from DBControl and is released below. With a Trans the caller's connection is
        ' borrowed and must stay open, so it is not released here.
        If Trans Is Nothing Then
            Try
                oCn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                ' A connection failure is thrown at once; there is nothing to release yet, so this
                ' path skips the cleanup further down.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
            End Try
        Else
            oCn = Trans.Connection
        End If

        Try
            sb = New StringBuilder
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_TERMO_PACIENTE = @COD_TERMO_PACIENTE ")

            Using cmd As New SqlClient.SqlCommand(sb.ToString, oCn)
                cmd.Parameters.AddWithValue("@COD_TERMO_PACIENTE", CodTermoPaciente)
                If Not Trans Is Nothing Then
                    ' A command on a connection that has an open transaction must be enlisted in
                    ' it, or SqlClient refuses to execute it.
                    cmd.Transaction = Trans
                End If
                oDR = cmd.ExecuteReader()

                If oDR.Read() Then
                    bReturn = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
            End Using
        Catch ex As Exception
            ' Errors are held in oEx instead of being thrown here, so the connection is released
            ' first and the wrapped error is thrown afterwards.
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
        End Try

        ' Release happens whether or not the query failed, because oEx is only thrown after this
        ' point.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oCn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        Return bReturn
    End Function


    ''' <summary>
    ''' Loads the first row whose COD_PACIENTE equals CodPaciente and returns True or False, as
    ''' Carrega does. CodPaciente must have a value, since .Value is read when the parameter is
    ''' added.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOTermoPaciente, CodPaciente As Nullable(Of Integer), Optional Trans As Object = Nothing)
        Dim oCn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bReturn As Boolean = False

        If Trans Is Nothing Then
            Try
                oCn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
            End Try
        Else
            oCn = Trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand()
                sb = New StringBuilder
                sb.Append(SqlSelect())
                sb.Append("WHERE  COD_PACIENTE = @COD_PACIENTE ")
                ' A Nothing CodPaciente makes .Value throw inside the Try, so the caller gets the
                ' wrapped load error and not a connection error.
                cmd.Parameters.AddWithValue("@COD_PACIENTE", CodPaciente.Value)
                cmd.CommandText = sb.ToString
                cmd.Connection = oCn
                If Not Trans Is Nothing Then
                    cmd.Transaction = Trans
                End If

                oDR = cmd.ExecuteReader()

                If oDR.Read() Then
                    bReturn = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
                ' Setting oDR to Nothing after a normal close means FechaDataReader in the Catch
                ' only sees a reader that is still open.
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oCn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        Return bReturn
    End Function


    ''' <summary>
    ''' Fills oList with one ListItem per matching row: the text is COD_PACIENTE and the value is
    ''' COD_TERMO_PACIENTE. Rows whose COD_TERMO_PACIENTE is among the Value entries of
    ''' oExceptionList are skipped. nMaxReg above zero limits the count, and UseDB picks the
    ''' database when no Trans is given.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroTermoPaciente, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
        Dim oCn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oCn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
            End Try
        Else
            oCn = Trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand()
                sb = New StringBuilder
                sb.Append("SELECT	")
                ' TOP is written right after SELECT and before the column list. For nMaxReg = 5
                ' the query starts "SELECT TOP 5 COD_TERMO_PACIENTE, COD_PACIENTE".
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sb.Append("COD_TERMO_PACIENTE, COD_PACIENTE ")
                sb.Append("FROM	TERMOS_PACIENTES AS P ")

                ' bWhere is passed ByRef so that after MontaFiltros this method knows whether to
                ' open the WHERE or add an AND for the exclusion list.
                MontaFiltros(Filtro, sb, cmd, bWhere)

                ' A Nothing or empty exception list adds no clause, which keeps the invalid "NOT
                ' IN ( )" from being emitted.
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_TERMO_PACIENTE NOT IN ( ")

                    Dim oPaste As New StringBuilder
                    Dim li As SyleNia.ListItem
                    Dim nExc As Integer = 0
                    ' Each excluded value gets its own numbered parameter, so no value is pasted
                    ' into the SQL text. With three items the clause becomes "COD_TERMO_PACIENTE
                    ' NOT IN ( @EXC0,@EXC1,@EXC2 )".
                    For Each li In oExceptionList.Items
                        If oPaste.Length > 0 Then
                            oPaste.Append(",")
                        End If
                        oPaste.Append("@EXC" & nExc.ToString)
                        cmd.Parameters.AddWithValue("@EXC" & nExc.ToString, li.Value)
                        nExc += 1
                    Next

                    sb.Append(oPaste.ToString)
                    sb.Append(" ) ")
                End If

                ' Column 2 of this SELECT is COD_PACIENTE, so the list comes out ordered by the
                ' text shown for each item.
                sb.Append("ORDER BY 2 ")

                cmd.CommandText = sb.ToString
                cmd.Connection = oCn
                If Not Trans Is Nothing Then
                    cmd.Transaction = Trans
                End If

                oDR = cmd.ExecuteReader()
                ' The list is cleared only after ExecuteReader succeeds. A failing query therefore
                ' leaves the items oList had before.
                oList.Items.Clear()

                Do While oDR.Read()
                    ' oDR(1) is COD_PACIENTE and oDR(0) is COD_TERMO_PACIENTE, in the column order
                    ' of the SELECT built above.
                    oList.Items.Add(New SyleNia.ListItem(oDR(1).ToString, oDR(0)))
                Loop

                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oCn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub


    ''' <summary>
    ''' Returns every row matching Filtro as a new BOTermoPaciente. A Nothing Filtro returns all
    ''' rows, and no match gives a zero-length array, never Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(Filtro As FiltroTermoPaciente, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As BOTermoPaciente()
        Dim oCn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim listBO As New ArrayList
        Dim obj As BOTermoPaciente


        If Trans Is Nothing Then
            Try
                oCn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
            End Try
        Else
            oCn = Trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand()
                sb = New StringBuilder
                sb.Append(SqlSelect())
                If nMaxReg > 0 Then
                    ' SqlSelect contains the word SELECT once, so Replace adds TOP only there. For
                    ' nMaxReg = 10 the text becomes "SELECT TOP 10 COD_PACIENTE ...".
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sb, cmd, bWhere)

                cmd.CommandText = sb.ToString
                cmd.Connection = oCn
                If Not Trans Is Nothing Then
                    cmd.Transaction = Trans
                End If

                oDR = cmd.ExecuteReader()

                Do While oDR.Read()
                    obj = New BOTermoPaciente
                    ' Each object remembers the database it came from, so a later Salva or Remove
                    ' on it without a transaction connects to the same one.
                    obj.CurrentDB = UseDB
                    CarregaDR(oDR, obj)
                    listBO.Add(obj)
                Loop

                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oCn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        ' The untyped ArrayList is turned into a typed array; ToArray with the element type fails
        ' if any item is not a BOTermoPaciente.
        Return CType(listBO.ToArray(GetType(BOTermoPaciente)), BOTermoPaciente())
    End Function


    ''' <summary>
    ''' Runs the same query as CarregaArray but returns a DataTable whose columns follow SqlSelect,
    ''' with TSTAMP already cast to INT.
    ''' </summary>
    Public Shared Function CarregaDT(Filtro As FiltroTermoPaciente, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As DataTable
        Dim oCn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim dt As New DataTable
        Dim bWhere As Boolean = False


        If Trans Is Nothing Then
            Try
                oCn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
            End Try
        Else
            oCn = Trans.Connection
        End If

        Try
            Using cmd As New SqlClient.SqlCommand()
                sb = New StringBuilder
                sb.Append(SqlSelect())
                If nMaxReg > 0 Then
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sb, cmd, bWhere)

                cmd.CommandText = sb.ToString
                cmd.Connection = oCn
                If Not Trans Is Nothing Then
                    cmd.Transaction = Trans
                End If

                Dim oDA As New SqlDataAdapter(cmd)
                ' Fill reads every row into dt. No SqlDataReader is kept here, so the Catch has no
                ' reader to close.
                oDA.Fill(dt)
                oDA.Dispose()
            End Using
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oCn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        Return dt
    End Function

    Protected Shared Sub MontaFiltros(Filtro As FiltroTermoPaciente, ByRef sb As StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
        ' A Nothing filter adds nothing, so the query returns all rows up to any TOP limit.
        If Filtro Is Nothing Then
            Return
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

        If Filtro.CodPacienteI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_PACIENTE >= @CodPacienteI ")
            oCmd.Parameters.AddWithValue("@CodPacienteI", Filtro.CodPacienteI.Value)
        End If

        If Filtro.CodPacienteF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_PACIENTE <= @CodPacienteF ")
            oCmd.Parameters.AddWithValue("@CodPacienteF", Filtro.CodPacienteF.Value)
        End If

        If Filtro.CodTermoBoletim.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TERMO_BOLETIM = @CodTermoBoletim ")
            oCmd.Parameters.AddWithValue("@CodTermoBoletim", Filtro.CodTermoBoletim.Value)
        End If

        If Filtro.CodTermoBoletimI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TERMO_BOLETIM >= @CodTermoBoletimI ")
            oCmd.Parameters.AddWithValue("@CodTermoBoletimI", Filtro.CodTermoBoletimI.Value)
        End If

        If Filtro.CodTermoBoletimF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TERMO_BOLETIM <= @CodTermoBoletimF ")
            oCmd.Parameters.AddWithValue("@CodTermoBoletimF", Filtro.CodTermoBoletimF.Value)
        End If

        If Filtro.CodTermoPaciente.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TERMO_PACIENTE = @CodTermoPaciente ")
            oCmd.Parameters.AddWithValue("@CodTermoPaciente", Filtro.CodTermoPaciente.Value)
        End If

        If Filtro.CodTermoPacienteI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TERMO_PACIENTE >= @CodTermoPacienteI ")
            oCmd.Parameters.AddWithValue("@CodTermoPacienteI", Filtro.CodTermoPacienteI.Value)
        End If

        If Filtro.CodTermoPacienteF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_TERMO_PACIENTE <= @CodTermoPacienteF ")
            oCmd.Parameters.AddWithValue("@CodTermoPacienteF", Filtro.CodTermoPacienteF.Value)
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

        ' VB compares a Nothing string as equal to String.Empty, so a Documento that is Nothing
        ' also adds no condition.
        If Filtro.Documento <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The value goes to LIKE as given, so the caller supplies any wildcards; text without
            ' % or _ matches only rows equal to it.
            sb.Append("	P.DOCUMENTO LIKE @Documento ")
            oCmd.Parameters.AddWithValue("@Documento", Filtro.Documento)
        End If

        If Filtro.Responsavel <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.RESPONSAVEL LIKE @Responsavel ")
            oCmd.Parameters.AddWithValue("@Responsavel", Filtro.Responsavel)
        End If

        If Filtro.TipoPessoa.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.TIPO_PESSOA = @TipoPessoa ")
            oCmd.Parameters.AddWithValue("@TipoPessoa", Filtro.TipoPessoa.Value)
        End If

        If Filtro.TipoPessoaI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.TIPO_PESSOA >= @TipoPessoaI ")
            oCmd.Parameters.AddWithValue("@TipoPessoaI", Filtro.TipoPessoaI.Value)
        End If

        If Filtro.TipoPessoaF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.TIPO_PESSOA <= @TipoPessoaF ")
            oCmd.Parameters.AddWithValue("@TipoPessoaF", Filtro.TipoPessoaF.Value)
        End If

        If Filtro.Timestamp.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' Keeps rows whose TSTAMP, cast to INT like the value SqlSelect returns, is greater
            ' than Filtro.Timestamp. The value is written into the SQL text, not added as a
            ' parameter.
            sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
        End If

    End Sub

    ''' <summary>
    ''' Builds the shared SELECT and FROM used by Carrega, CarregaAK1, CarregaArray and CarregaDT.
    ''' It has no WHERE, so callers append their own, and CarregaDR reads these columns by name.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
        sb.Append("SELECT	COD_PACIENTE ")
        sb.Append("	,COD_TERMO_BOLETIM ")
        sb.Append("	,COD_TERMO_PACIENTE ")
        sb.Append("	,DATAHORA ")
        ' TSTAMP is cast to INT so it fits obj._Tstamp, which is an Integer. Salva compares it
        ' in the same INT form for the optimistic-lock comparison.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	TERMOS_PACIENTES P ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the five SELECT columns from the current reader row into obj's fields. A DBNull
    ''' column becomes Nothing, so for example a row with a null COD_TERMO_BOLETIM leaves
    ''' _CodTermoBoletim without a value.
    ''' </summary>
    Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOTermoPaciente)

        If oDR.Item("COD_PACIENTE") IsNot DBNull.Value Then
            obj._CodPaciente = CType(oDR.Item("COD_PACIENTE"), Integer)
        Else
            obj._CodPaciente = Nothing
        End If

        If oDR.Item("COD_TERMO_BOLETIM") IsNot DBNull.Value Then
            obj._CodTermoBoletim = CType(oDR.Item("COD_TERMO_BOLETIM"), Integer)
        Else
            obj._CodTermoBoletim = Nothing
        End If

        If oDR.Item("COD_TERMO_PACIENTE") IsNot DBNull.Value Then
            obj._CodTermoPaciente = CType(oDR.Item("COD_TERMO_PACIENTE"), Integer)
        Else
            obj._CodTermoPaciente = Nothing
        End If

        If oDR.Item("DATAHORA") IsNot DBNull.Value Then
            obj._Datahora = CType(oDR.Item("DATAHORA"), Date)
        Else
            obj._Datahora = Nothing
        End If

        If oDR.Item("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Inserts obj when it has no key, or when SaveAs is set. Otherwise it updates the row under
    ''' the optimistic lock. When it opened its own transaction, it commits only after the statement
    ''' and the follow-up reads all succeed. On success obj carries the row's new TSTAMP and, for a
    ''' plain insert, its generated key.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOTermoPaciente, Optional Trans As Object = Nothing)
        Dim bIsInsert As Boolean
        Dim oCn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bExternalTrans As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                oCn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oCn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                ' Opening a local transaction keeps the write and the TSTAMP and identity reads
                ' together, so a failure in any of them rolls all of them back.
                Trans = oCn.BeginTransaction()
            End If
            Using cmd As New SqlClient.SqlCommand()
                cmd.Connection = oCn
                cmd.Transaction = Trans

                sb = New StringBuilder
                With cmd
                    If Not obj._CodTermoPaciente.HasValue Or (obj.SaveAs And obj._CodTermoPaciente.HasValue) Then
                        bIsInsert = True
                        sb.Append("INSERT INTO TERMOS_PACIENTES( ")
                        sb.Append("	COD_PACIENTE ")
                        sb.Append("	,COD_TERMO_BOLETIM ")
                        sb.Append("	,DATAHORA ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_PACIENTE ")
                        sb.Append("	,@COD_TERMO_BOLETIM ")
                        sb.Append("	,@DATAHORA ")
                        sb.Append(") ")
                        ' With SaveAs and a key, the key the caller supplied is written into the
                        ' INSERT. bIsInsert is cleared so the identity read below is skipped and
                        ' that key stays on obj. With no key SaveAs stays a plain insert.
                        If obj.SaveAs AndAlso obj._CodTermoPaciente.HasValue Then
                            bIsInsert = False
                            sb.Replace(",COD_TERMO_BOLETIM", ",COD_TERMO_PACIENTE ,COD_TERMO_BOLETIM ")
                            sb.Replace(",@COD_TERMO_BOLETIM", ",@COD_TERMO_PACIENTE ,@COD_TERMO_BOLETIM ")
                        End If
                    Else
                        sb.Append("UPDATE TERMOS_PACIENTES SET ")
                        sb.Append("	COD_PACIENTE = @COD_PACIENTE ")
                        sb.Append("	,COD_TERMO_BOLETIM = @COD_TERMO_BOLETIM ")
                        sb.Append("	,DATAHORA = @DATAHORA ")
                        sb.Append("WHERE	COD_TERMO_PACIENTE = @COD_TERMO_PACIENTE ")
                        ' Optimistic lock: the row is updated only if its TSTAMP still equals
                        ' the value read by SqlSelect. That value comes back as INT, so the
                        ' column is cast to INT here for the comparison.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ParametrosSqlCommand(cmd, obj)

                    .CommandText = sb.ToString
                    ' Zero affected rows only happens on UPDATE, when no row has the key or its
                    ' TSTAMP no longer matches the one loaded. That case is reported with the
                    ' WDadoAlteradoM message.
                    If .ExecuteNonQuery() = 0 Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTERMOS_PACIENTESSingular")))
                        ' bExternalTrans is True when the caller passed Trans. Only a
                        ' transaction opened here is rolled back, committed or disposed; the
                        ' caller's transaction is left for the caller to end.
                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the reads and the commit. Finally still runs, and oEx is
                        ' thrown after the Try block.
                        Exit Try
                    End If
                    ' A SaveAs copy keeps its source's stamp.
                    If Not obj.SaveAs Then
                        ' After a plain insert @@IDENTITY is the key just generated on this
                        ' connection, so the new row's stamp can be read before the key is fetched
                        ' below.
                        .CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TERMOS_PACIENTES WHERE COD_TERMO_PACIENTE = " & If(bIsInsert, "@@IDENTITY", "@COD_TERMO_PACIENTE")
                        obj._Tstamp = CInt(.ExecuteScalar)
                    End If
                End With

                ' Only a plain insert reaches this, because an update, or a SaveAs that kept its
                ' key, has bIsInsert False. The old parameters are cleared since "SELECT
                ' @@IDENTITY" takes none.
                If bIsInsert Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodTermoPaciente = CType(cmd.ExecuteScalar(), Integer)
                End If
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sqlex As SqlException
            ' When the error number matches SQL_CHAVE_DUPLICADA or SQL_CHAVE_INDICE_DUPLICADA, the
            ' WErroJaCadastradoM message is used in place of the general save message.
            If sqlex.Number = SQL_CHAVE_DUPLICADA Or sqlex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTERMOS_PACIENTESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmQuestoesGruposColCOD_PACIENTE"))), sqlex)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTERMOS_PACIENTESSingular")), sqlex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' A transaction whose Connection is already Nothing can no longer be rolled back,
                ' so Rollback is only called while it still has one.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Finally
            ' Runs on every exit from the Try. When an insert failed after the identity was read,
            ' the key is cleared so obj does not keep an id that was rolled back.
            If bIsInsert AndAlso oEx IsNot Nothing Then obj._CodTermoPaciente = Nothing
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(oCn)
            End If
        End Try

        ' This is reached only on the zero-rows path, because the Catch blocks throw on their own.
        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub


    ''' <summary>
    ''' Deletes the row with obj's key, inside a local transaction unless the caller passes one. The
    ''' affected row count is not checked, so a key with no row finishes without error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOTermoPaciente, Optional Trans As Object = Nothing)
        Dim oCn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bExternalTrans As Boolean

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                ' This uses obj.CurrentDB, as Salva and Carrega do.
                oCn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            oCn = Trans.Connection
        End If

        Try
            If Not bExternalTrans Then
                Trans = oCn.BeginTransaction()
            End If

            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = oCn
                cmd.Transaction = Trans

                With cmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM TERMOS_PACIENTES ")
                    sb.Append("WHERE	COD_TERMO_PACIENTE = @COD_TERMO_PACIENTE ")
                    ' A key with no value makes .Value throw here. The general Catch then reports
                    ' it with the WErroDuranteRemocaoDo message.
                    .Parameters.AddWithValue("@COD_TERMO_PACIENTE", obj._CodTermoPaciente.Value)
                    .CommandText = sb.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch sqlex As SqlException
            ' When the error number matches SQL_POSSUI_DEPENDENCIAS, the WErroDependenciaM message
            ' is used instead of the general removal message.
            If sqlex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTERMOS_PACIENTESSingular")), sqlex)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTERMOS_PACIENTESSingular")), sqlex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTERMOS_PACIENTESSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Unlike Salva, the Catch blocks here do not throw. The connection is released first, and
        ' the stored error is thrown after.
        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(oCn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub


Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, obj As BOTermoPaciente)
With oCmd
If obj._CodTermoPaciente.HasValue Then
	.Parameters.AddWithValue("@COD_TERMO_PACIENTE", obj._CodTermoPaciente.Value)
End If

If obj._CodPaciente.HasValue Then
	.Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
Else
	' A value-less field is sent as DBNull with an explicit SqlDbType, so the column is written as
	' NULL and the parameter still has a declared type.
	.Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
	.Parameters.Item("@COD_PACIENTE").Value = DBNull.Value
End If

If obj._CodTermoBoletim.HasValue Then
	.Parameters.AddWithValue("@COD_TERMO_BOLETIM", obj._CodTermoBoletim.Value)
Else
	.Parameters.Add("@COD_TERMO_BOLETIM", SqlDbType.Int)
	.Parameters.Item("@COD_TERMO_BOLETIM").Value = DBNull.Value
End If

If obj._Datahora.HasValue Then
	.Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
Else
	' A DATAHORA with no value is sent as a DateTime NULL, in the same way as the two key columns
	' above.
	.Parameters.Add("@DATAHORA", SqlDbType.DateTime)
	.Parameters.Item("@DATAHORA").Value = DBNull.Value
End If

End With
End Sub

#End Region

End Class
