' Reads and writes rows of HOSPITAIS_ESPECIALIDADES, the table that links a specialty code to a
' hospital code and stores an EH24HS flag and a TSTAMP used to detect concurrent changes. Single
' loads, array loads and list fills build their SELECT from SqlSelect or from a literal column
' list, add conditions through MontaFiltros, and copy rows into objects through CarregaDR. Methods
' with an optional Trans open and release their own connection when none is given; otherwise they
' run on that transaction's connection and leave commit and release to the caller. The SalvaLista
' methods compare the stored set with a wanted set inside one transaction, calling back into the
' object's load, save and remove. Salva and Remove also call DBHorarioEspecialidade.RemoveTodos
' inside the same transaction as their own statement.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports TeldeRex

''' <summary>
''' Every method used below is Shared and keeps no state between calls, so each call must receive
''' its own transaction or build its own connection.
''' </summary>
Public Class DBHospitalEspecialidade

    Friend BOHospitalEspecialidade As Object

#Region "Load"
	''' <summary>
	''' Loads one row by its COD_HOSP_ESPECIALIDADE key into obj and returns True, or returns False
	''' and leaves obj untouched when no row matches. A failure during the query is held in oExcept
	''' rather than thrown at once, so a connection opened here is released first. The caller then
	''' receives one ApplicationException with the original error as its InnerException.
	''' </summary>
	Public Shared Function Carrega( _
                            ByRef obj As BOHospitalEspecialidade, _
                            ByVal CodHospEspecialidade As Integer, _
                            Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bExists As Boolean = False

        ' Without a transaction the connection comes from obj.CurrentDB and is owned by this call.
        ' With one, the connection is borrowed and must not be released, which is why the release
        ' further down repeats this same test.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so .Connection is resolved late-bound at run time, and the
            ' DirectCast succeeds only when it yields an SqlConnection.
            oConn = DirectCast(Trans.Connection, SqlConnection)
        End If

        Try
            sb = New StringBuilder
            sb.Append(SqlSelect())
            sb.Append("WHERE  COD_HOSP_ESPECIALIDADE = @COD_HOSP_ESPECIALIDADE ")

            Using oCmd As New SqlCommand(sb.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_HOSP_ESPECIALIDADE", CodHospEspecialidade)

                ' A command on a connection with a pending local transaction must be enlisted in
                ' that transaction, or SqlClient refuses to execute it.
                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()
                ' At most the first row is copied into obj; when Read returns False, bExists stays
                ' False and obj keeps its previous values.
                If oDR.Read Then
                    bExists = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' Closes a reader left open by a failure after ExecuteReader, so the connection can be
            ' released below.
            DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (oExcept Is Nothing) Then
            Throw oExcept
        End If

        Return (bExists)
    End Function
#End Region
#Region "Carrega AK1 - COD_ESPECIALIDADE and COD_HOSPITAL"
    ''' <summary>
    ''' Loads by the specialty and hospital pair, and both must have values. Calling .Value on an
    ''' empty one throws, which surfaces as a load error. Without Trans it reads the obj.CurrentDB
    ''' database.
    ''' </summary>
    Public Shared Function CarregaAK1( _
                        ByRef obj As BOHospitalEspecialidade, _
                        ByVal CodEspecialidade As Integer?, _
                        ByVal CodHospital As Integer?, _
                        Optional ByVal Trans As Object = Nothing)


        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bExists As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
            End Try
        Else
            oConn = DirectCast(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())

                sb.Append("WHERE  COD_ESPECIALIDADE = @COD_ESPECIALIDADE ")
				' Parameters are added before the SQL text is assigned; SqlCommand matches them by
				' name only when it executes, so this order does not matter.
				oCmd.Parameters.AddWithValue("@COD_ESPECIALIDADE", CodEspecialidade.Value)
                sb.Append("AND  COD_HOSPITAL = @COD_HOSPITAL ")
				oCmd.Parameters.AddWithValue("@COD_HOSPITAL", CodHospital.Value)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = oConn

                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()

                If oDR.Read Then
                    bExists = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                ' Clearing oDR after closing keeps the catch block from handling a reader that is
                ' already closed if a later step fails.
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (oExcept Is Nothing) Then
            Throw oExcept
        End If

        Return (bExists)
    End Function
#End Region
#Region "Load List"
	''' <summary>
	''' Fills oList with one item per link row. Each item shows the text "specialty - hospital" and
	''' has COD_HOSP_ESPECIALIDADE as its key, and keys already present in oExceptionList are
	''' skipped. Without a transaction it reads the production database, and an nMaxReg above zero
	''' caps the row count with TOP.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao( _
					ByVal oList As Object, _
					ByVal Filtro As FiltroHospitalEspecialidade, _
					ByVal oExceptionList As Object, _
	                Optional ByVal nMaxReg As Integer = 0, _
	                Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
		Dim sb, sbEx As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
            End Try
        Else
            oConn = DirectCast(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append("SELECT" & vbTab)

                ' An nMaxReg of 0 or less adds no TOP, so all matching rows are returned; 25 gives
                ' "SELECT TOP 25 COD_HOSP_ESPECIALIDADE, ..." (tab omitted).
                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If

                sb.Append("COD_HOSP_ESPECIALIDADE, ")
				' Each code is cast to VARCHAR(11), which is wide enough for any Int including
				' -2147483648. The combined column is text, so ORDER BY 2 sorts it as text: "10 -
				' 1" comes before "2 - 1".
				sb.Append("CAST(COD_ESPECIALIDADE AS VARCHAR(11)) + ' - ' + CAST(COD_HOSPITAL AS VARCHAR(11)) ")

                sb.Append("FROM" & vbTab & "HOSPITAIS_ESPECIALIDADES AS P ")

				' The table is aliased P so that the P.-qualified conditions from MontaFiltros
				' resolve, and bWhere tells the exclusion block whether to continue with AND.
				MontaFiltros(Filtro, sb, oCmd, bWhere)

                ' oExceptionList is late-bound and must expose Items. An empty list adds no
                ' clause, because NOT IN with an empty value list is not valid SQL.
                If Not (oExceptionList) Is Nothing AndAlso oExceptionList.Items.Count > 0 Then

                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append(" COD_HOSP_ESPECIALIDADE NOT IN ( ")

                    sbEx = New StringBuilder
                    Dim nEx As Integer = 0

                    ' Each excluded key gets its own numbered parameter instead of being written
                    ' into the text; three items give "NOT IN ( @EX0,@EX1,@EX2 )" and leave nEx at
                    ' 3.
                    For Each oItem As SyleNia.ListItem In oExceptionList.Items
                        If sbEx.Length > 0 Then
                            sbEx.Append(",")
                        End If
                        sbEx.Append("@EX" & nEx.ToString)
                        oCmd.Parameters.AddWithValue("@EX" & nEx.ToString, oItem.Value)
                        nEx += 1
                    Next

                    sb.Append(sbEx.ToString)
                    sb.Append(" ) ")
                End If

                sb.Append("ORDER BY 2 ")

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn

                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()

                ' The list is cleared only after the query has run, so a failure while building or
                ' executing it leaves the previous items in place.
                oList.Items.Clear()
                While oDR.Read()
                    ' Column 1, the display text, is passed first and column 0, the key, second.
                    oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (oExcept Is Nothing) Then
            Throw oExcept
        End If

    End Sub
#End Region

#Region "Carrega Array"
    ''' <summary>
    ''' Returns one new BOHospitalEspecialidade for each row that passes the filter, in server order
    ''' because no ORDER BY is added. UseDB chooses the database when no transaction is supplied. No
    ''' match yields a zero-length array, not Nothing.
    ''' </summary>
    Public Shared Function CarregaArray( _
                            ByVal Filtro As FiltroHospitalEspecialidade, _
                            Optional ByVal nMaxReg As Integer = 0, _
                            Optional ByVal Trans As Object = Nothing, _
                            Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOHospitalEspecialidade()


        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oArr As New ArrayList
        Dim o As BOHospitalEspecialidade

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
            End Try
        Else
            oConn = DirectCast(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect())

                If nMaxReg > 0 Then
                    ' The text from SqlSelect contains the word SELECT only once, so Replace
                    ' inserts the cap only once; nMaxReg = 50 turns "SELECT" + tab +
                    ' "COD_ESPECIALIDADE" into "SELECT TOP 50" + tab + "COD_ESPECIALIDADE".
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn

                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()

                While oDR.Read()
                    ' A fresh object is needed for each row because ArrayList stores references;
                    ' reusing one object would leave every slot pointing at the last row read.
                    o = New BOHospitalEspecialidade
                    CarregaDR(oDR, o)
                    oArr.Add(o)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (oExcept Is Nothing) Then
            Throw oExcept
        End If

        ' ToArray with the element type builds a typed array, which is what lets the DirectCast to
        ' BOHospitalEspecialidade() succeed.
        Return DirectCast(oArr.ToArray(GetType(BOHospitalEspecialidade)), BOHospitalEspecialidade())
    End Function
#End Region

#Region "Sql Info & Firlters"
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroHospitalEspecialidade, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not (Filtro Is Nothing) Then

            If Filtro.CodEspecialidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
				sb.Append(vbTab & "P.COD_ESPECIALIDADE = @CodEspecialidade ")
                oCmd.Parameters.AddWithValue("@CodEspecialidade", Filtro.CodEspecialidade.Value)
            End If
            If Filtro.CodEspecialidadeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
				sb.Append(vbTab & "P.COD_ESPECIALIDADE >= @CodEspecialidadeI ")
                oCmd.Parameters.AddWithValue("@CodEspecialidadeI", Filtro.CodEspecialidadeI.Value)
            End If
            If Filtro.CodEspecialidadeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
				sb.Append(vbTab & "P.COD_ESPECIALIDADE <= @CodEspecialidadeF ")
                oCmd.Parameters.AddWithValue("@CodEspecialidadeF", Filtro.CodEspecialidadeF.Value)
            End If
            If Filtro.CodHospEspecialidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
				sb.Append(vbTab & "P.COD_HOSP_ESPECIALIDADE = @CodHospEspecialidade ")
                oCmd.Parameters.AddWithValue("@CodHospEspecialidade", Filtro.CodHospEspecialidade.Value)
            End If
            If Filtro.CodHospEspecialidadeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
				sb.Append(vbTab & "P.COD_HOSP_ESPECIALIDADE >= @CodHospEspecialidadeI ")
                oCmd.Parameters.AddWithValue("@CodHospEspecialidadeI", Filtro.CodHospEspecialidadeI.Value)
            End If
            If Filtro.CodHospEspecialidadeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
				sb.Append(vbTab & "P.COD_HOSP_ESPECIALIDADE <= @CodHospEspecialidadeF ")
                oCmd.Parameters.AddWithValue("@CodHospEspecialidadeF", Filtro.CodHospEspecialidadeF.Value)
            End If
            If Filtro.CodHospital.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
				sb.Append(vbTab & "P.COD_HOSPITAL = @CodHospital ")
                oCmd.Parameters.AddWithValue("@CodHospital", Filtro.CodHospital.Value)
            End If
            If Filtro.CodHospitalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
				sb.Append(vbTab & "P.COD_HOSPITAL >= @CodHospitalI ")
                oCmd.Parameters.AddWithValue("@CodHospitalI", Filtro.CodHospitalI.Value)
            End If
            If Filtro.CodHospitalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
				sb.Append(vbTab & "P.COD_HOSPITAL <= @CodHospitalF ")
                oCmd.Parameters.AddWithValue("@CodHospitalF", Filtro.CodHospitalF.Value)
            End If
            If Filtro.Eh24hs.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
				sb.Append(vbTab & "P.EH24HS = @Eh24hs ")
                oCmd.Parameters.AddWithValue("@Eh24hs", Filtro.Eh24hs.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the shared column list. It ends with the table aliased P and has no WHERE, so callers
    ''' append conditions directly after it. CarregaDR reads these columns by name, so renaming a
    ''' column here requires the same change there.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sb As New StringBuilder
		sb.Append("SELECT" & vbTab & "COD_ESPECIALIDADE ")
        sb.Append(vbTab & ",COD_HOSP_ESPECIALIDADE ")
        sb.Append(vbTab & ",COD_HOSPITAL ")
        sb.Append(vbTab & ",EH24HS ")
        ' Read as INT to fit the Integer? _Tstamp field. Salva compares it with the row's stamp cast
        ' to INT for its concurrency check.
        sb.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM" & vbTab & "HOSPITAIS_ESPECIALIDADES P ")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the row the reader is positioned on into obj's underscore fields directly, not
    ''' through properties. Each DBNull becomes Nothing, so the nullable fields can tell a missing
    ''' value apart from 0 or False. Read must already have returned True.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOHospitalEspecialidade)
        If oDR("COD_ESPECIALIDADE") IsNot DBNull.Value Then
            obj._CodEspecialidade = CType(oDR("COD_ESPECIALIDADE"), Integer?)
        Else
            obj._CodEspecialidade = Nothing
        End If
        If oDR("COD_HOSP_ESPECIALIDADE") IsNot DBNull.Value Then
            obj._CodHospEspecialidade = CType(oDR("COD_HOSP_ESPECIALIDADE"), Integer?)
        Else
            obj._CodHospEspecialidade = Nothing
        End If
        If oDR("COD_HOSPITAL") IsNot DBNull.Value Then
            obj._CodHospital = CType(oDR("COD_HOSPITAL"), Integer?)
        Else
            obj._CodHospital = Nothing
        End If
        If oDR("EH24HS") IsNot DBNull.Value Then
            obj._Eh24hs = CType(oDR("EH24HS"), Boolean?)
        Else
            obj._Eh24hs = Nothing
        End If
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
    End Sub
#End Region

#Region "Save"
    ''' <summary>
    ''' Inserts obj when _CodHospEspecialidade is Nothing and updates it otherwise, then reads the
    ''' key and stamp back into obj. Without Trans it opens its own connection and transaction and
    ''' ends them here. With Trans, every statement joins the caller's transaction and only the
    ''' caller ends it. Failures reach the caller as an ApplicationException, and a failed insert
    ''' has its key and stamp reset first.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOHospitalEspecialidade, Optional ByVal Trans As Object = Nothing)
        Dim bIsNew As Boolean
        Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
		Dim oExcept As ApplicationException = Nothing
		Dim bInTrans As Boolean

		If Trans Is Nothing Then
			'Define se a transação é local ou não
			bInTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
            End Try
		Else
			bInTrans = True
			' With a borrowed connection, bInTrans keeps this method from committing, rolling back
			' or releasing anything it did not open.
			oConn = Trans.Connection
		End If

        Try
            'Inicia transação
			If Not (bInTrans) Then
				' The local transaction covers the write, the read-back of key and stamp, and the
				' RemoveTodos call, so they commit or roll back together.
				Trans = oConn.BeginTransaction()
			End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                sb = New StringBuilder

                With oCmd

                    ' A Nothing key is the only test for new versus existing. The INSERT leaves
                    ' out COD_HOSP_ESPECIALIDADE, and its value is read back afterwards with
                    ' SELECT @@IDENTITY.
                    If (obj._CodHospEspecialidade Is Nothing) Then
                        bIsNew = True
                        sb.Append("INSERT INTO HOSPITAIS_ESPECIALIDADES( ")
						sb.Append(vbTab & "COD_ESPECIALIDADE ")
                        sb.Append(vbTab & ",COD_HOSPITAL ")
                        sb.Append(vbTab & ",EH24HS ")
                        sb.Append(") VALUES ( ")
						sb.Append(vbTab & "@COD_ESPECIALIDADE ")
                        sb.Append(vbTab & ",@COD_HOSPITAL ")
                        sb.Append(vbTab & ",@EH24HS ")
                        sb.Append(") ")
                    Else
                        sb.Append("UPDATE HOSPITAIS_ESPECIALIDADES SET ")
						sb.Append(vbTab & "COD_ESPECIALIDADE = @COD_ESPECIALIDADE ")
                        sb.Append(vbTab & ",COD_HOSPITAL = @COD_HOSPITAL ")
                        sb.Append(vbTab & ",EH24HS = @EH24HS ")
						sb.Append("WHERE" & vbTab & "COD_HOSP_ESPECIALIDADE = @COD_HOSP_ESPECIALIDADE ")
                        .Parameters.AddWithValue("@COD_HOSP_ESPECIALIDADE", obj._CodHospEspecialidade.Value)
                        ' TSTAMP was read cast to INT (see SqlSelect). Casting the row's stamp to INT here makes
                        ' the UPDATE match only while the row's timestamp still equals the loaded
                        ' value.
                        sb.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

				    ' Each absent value is added with an explicit SqlDbType and DBNull, so NULL is
				    ' sent with the column's type instead of a type inferred from the value.
				    If obj._CodEspecialidade IsNot Nothing Then
					    .Parameters.AddWithValue("@COD_ESPECIALIDADE", obj._CodEspecialidade.Value)
				    Else
					    .Parameters.Add("@COD_ESPECIALIDADE", SqlDbType.Int)
                        .Parameters("@COD_ESPECIALIDADE").Value = DBNull.Value
				    End If

				    If obj._CodHospital IsNot Nothing Then
					    .Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value)
				    Else
					    .Parameters.Add("@COD_HOSPITAL", SqlDbType.Int)
                        .Parameters("@COD_HOSPITAL").Value = DBNull.Value
				    End If

				    If obj._Eh24hs IsNot Nothing Then
					    .Parameters.AddWithValue("@EH24HS", obj._Eh24hs.Value)
				    Else
					    .Parameters.Add("@EH24HS", SqlDbType.Bit)
                        .Parameters("@EH24HS").Value = DBNull.Value
				    End If

                    .CommandText = sb.ToString

                    ' For the UPDATE, zero affected rows means no row has this key with the loaded
                    ' stamp. For example, a loaded _Tstamp of 1234 against a stored stamp that now
                    ' casts to 1240 matches nothing, and the save is refused with an exception.
                    Dim i As Integer = .ExecuteNonQuery()
                    If i = 0 Then
                        oExcept = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")))
						If Not (bInTrans) Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
			            ' Exit Try skips the read-back, RemoveTodos and commit. Finally still
			            ' runs, and the captured exception is thrown after the Try ends.
			            Exit Try
		            End If

                End With

                If bIsNew Then
                    oCmd.Parameters.Clear()
                    ' @@IDENTITY gives the last identity value produced in this connection's
                    ' session, so it has to run on the same connection right after the INSERT.
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodHospEspecialidade = CInt(oCmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value.
                oCmd.Parameters.Clear()
                oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM HOSPITAIS_ESPECIALIDADES WHERE COD_HOSP_ESPECIALIDADE = @COD_HOSP_ESPECIALIDADE"
                oCmd.Parameters.AddWithValue("@COD_HOSP_ESPECIALIDADE", obj._CodHospEspecialidade.Value)
                obj._Tstamp = CInt(oCmd.ExecuteScalar())
            End Using

            ' This call runs for inserts and updates alike, with this object's key and inside the
            ' same transaction. A failure here rolls back the save as well.
            DBHorarioEspecialidade.RemoveTodos(obj.CodHospEspecialidade.Value, Trans)

            'Comita a transação
            If Not (bInTrans) Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As SqlException
            ' Error numbers equal to SQL_CHAVE_DUPLICADA or SQL_CHAVE_INDICE_DUPLICADA get a
            ' message that names the specialty and hospital columns, the pair CarregaAK1 loads by.
            ' Any other SqlException gets the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular"), String.Format("{0} {1},{2}.", _
																									ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
																									ML.Valor("frmHospitaisEspecialidadesColCOD_ESPECIALIDADE"), _
																									ML.Valor("frmHospitaisEspecialidadesColCOD_HOSPITAL"))), _
                                                                            ex)
            Else
				oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
            End If
			If Not (bInTrans) AndAlso Trans IsNot Nothing Then
				' A transaction's Connection is Nothing once the transaction is no longer usable,
				' so Rollback is attempted only while it can still run.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oExcept
		Catch ex As Exception
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
			If Not (bInTrans) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oExcept
		Finally
		    ' Both assignments belong to the single-line If. A failed insert has its key and stamp
		    ' cleared, so the next Salva treats the object as new again instead of updating a row
		    ' that was rolled back.
		    If bIsNew AndAlso oExcept IsNot Nothing Then obj._CodHospEspecialidade = Nothing : obj._Tstamp = Nothing
		    If Not (bInTrans) Then
                DBControl.ReleaseDBConnection(oConn)
            End If
		End Try

        ' An exception arrives here only from the zero-rows path, because both catch blocks throw
        ' from inside the Try.
        If Not (oExcept Is Nothing) Then
            Throw oExcept
        End If
    End Sub
#End Region

#Region "Remove"
    ''' <summary>
    ''' Deletes obj's row by COD_HOSP_ESPECIALIDADE after calling DBHorarioEspecialidade.RemoveTodos
    ''' for the same key in the same transaction, so both steps commit or roll back together. obj
    ''' must hold a key: a Nothing key fails at .Value and is reported as a removal error. A DELETE
    ''' that matches no row is not reported.
    ''' </summary>
    Public Shared Sub Remove( _
					ByRef obj As BOHospitalEspecialidade, _
					Optional ByVal Trans As Object = Nothing)

        Dim bInTrans As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExcept As ApplicationException = Nothing

        If Trans Is Nothing Then
            bInTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
            End Try
        Else
            bInTrans = True
            oConn = DirectCast(Trans.Connection, SqlConnection)
        End If

        Try
            If Not bInTrans Then
                Trans = oConn.BeginTransaction
            End If

            ' This call comes before the DELETE. If rows reached through RemoveTodos refer to this
            ' key, removing them first keeps them from blocking the delete.
            DBHorarioEspecialidade.RemoveTodos(obj.CodHospEspecialidade.Value, Trans)

            Using oCmd As New SqlCommand

                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM HOSPITAIS_ESPECIALIDADES ")
					sb.Append("WHERE" & vbTab & "COD_HOSP_ESPECIALIDADE = @COD_HOSP_ESPECIALIDADE ")
                    .Parameters.AddWithValue("@COD_HOSP_ESPECIALIDADE", obj._CodHospEspecialidade.Value)
                    .CommandText = sb.ToString

                    .ExecuteNonQuery()
                End With
            End Using

            If Not bInTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
		Catch ex As SqlException
			' An error number equal to SQL_POSSUI_DEPENDENCIAS gets the message keyed
			' WErroDependenciaM, and every other failure gets the generic removal message; both
			' roll back a local transaction.
			If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
			Else
                oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
			End If
			If Not (bInTrans) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
			If Not (bInTrans) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
        End Try
		' The release comes after the whole Try, whether it succeeded or not, and before the
		' captured error is thrown.
		If Not bInTrans Then
			DBControl.ReleaseDBConnection(oConn)
		End If

        If Not (oExcept Is Nothing) Then
            Throw oExcept
        End If

    End Sub
#End Region

#Region "Load ListFK"

	''' <summary>
	''' Fills oList with specialties from ESPECIALIDADES in relation to one hospital. Dentro True
	''' lists those linked to CodHospital through HOSPITAIS_ESPECIALIDADES, and Dentro False lists
	''' those not linked to it. Each item shows NOME, carries COD_ESPECIALIDADE as its value and is
	''' sorted by name through ORDER BY 2. SalvaListaCodHospital reads the current set through the
	''' Dentro True form.
	''' </summary>
	Public Shared Sub CarregaListaFKCodHospital( _
					ByVal oList As Object, _
					ByVal CodHospital As Integer?, _
					ByVal Dentro As Boolean, _
					ByVal Filtro As FiltroHospitalEspecialidade, _
	                Optional ByVal nMaxReg As Integer = 0, _
	                Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
            End Try
        Else
            oConn = DirectCast(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
				sb.Append("SELECT" & vbTab)

                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If

				sb.Append("P.COD_ESPECIALIDADE, P.NOME ")
				sb.Append("FROM" & vbTab & "ESPECIALIDADES P ")
				' The join branch opens no WHERE, so its hospital condition is added after
				' MontaFiltros, with bWhere choosing WHERE or AND. The NOT IN branch opens the
				' WHERE itself and sets bWhere so that the filters continue with AND.
				If Dentro Then
					sb.Append(" INNER JOIN HOSPITAIS_ESPECIALIDADES F  " & _
										 "  ON P.COD_ESPECIALIDADE = F.COD_ESPECIALIDADE ")
				Else
					sb.Append(" WHERE   P.COD_ESPECIALIDADE NOT IN ( ")
					sb.Append("     SELECT  COD_ESPECIALIDADE ")
					sb.Append("     FROM    HOSPITAIS_ESPECIALIDADES ")
					sb.Append("     WHERE   COD_HOSPITAL = @CodHospital ")
					sb.Append(" ) ")
					oCmd.Parameters.AddWithValue("@CodHospital", CodHospital)
					bWhere = True
				End If

                MontaFiltros(Filtro, sb, oCmd, bWhere)

				If Dentro Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append(vbTab & "F.COD_HOSPITAL = @CodHospital ")
					oCmd.Parameters.AddWithValue("@CodHospital", CodHospital)
				End If

				sb.Append("ORDER BY 2 ")

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn

                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()

                oList.Items.Clear()
                While oDR.Read()
                    oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (oExcept Is Nothing) Then
            Throw oExcept
        End If

    End Sub


	''' <summary>
	''' Mirrors CarregaListaFKCodHospital with the roles swapped. It lists hospitals from HOSPITAIS
	''' that are linked to CodEspecialidade, or, with Dentro False, not linked to it, showing NOME
	''' and carrying COD_HOSPITAL as the value.
	''' </summary>
	Public Shared Sub CarregaListaFKCodEspecialidade( _
					ByVal oList As Object, _
					ByVal CodEspecialidade As Integer?, _
					ByVal Dentro As Boolean, _
					ByVal Filtro As FiltroHospitalEspecialidade, _
	                Optional ByVal nMaxReg As Integer = 0, _
	                Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlConnection = Nothing
		Dim sb As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
				Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
            End Try
        Else
            oConn = DirectCast(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
				sb.Append("SELECT" & vbTab)

                If nMaxReg > 0 Then
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If

				sb.Append("P.COD_HOSPITAL, P.NOME ")
				sb.Append("FROM" & vbTab & "HOSPITAIS P ")
				If Dentro Then
					sb.Append(" INNER JOIN HOSPITAIS_ESPECIALIDADES F  " & _
										 "  ON P.COD_HOSPITAL = F.COD_HOSPITAL ")
				Else
					' The subquery runs before any filter, and bWhere is set so that MontaFiltros
					' continues with AND after it.
					sb.Append(" WHERE   P.COD_HOSPITAL NOT IN ( ")
					sb.Append("     SELECT  COD_HOSPITAL ")
					sb.Append("     FROM    HOSPITAIS_ESPECIALIDADES ")
					sb.Append("     WHERE   COD_ESPECIALIDADE = @CodEspecialidade ")
					sb.Append(" ) ")
					oCmd.Parameters.AddWithValue("@CodEspecialidade", CodEspecialidade)
					bWhere = True
				End If

                MontaFiltros(Filtro, sb, oCmd, bWhere)

				If Dentro Then
					If Not bWhere Then
						sb.Append(" WHERE ")
						bWhere = True
					Else
						sb.Append(" AND ")
					End If
					sb.Append(vbTab & "F.COD_ESPECIALIDADE = @CodEspecialidade ")
					oCmd.Parameters.AddWithValue("@CodEspecialidade", CodEspecialidade)
				End If

				sb.Append("ORDER BY 2 ")

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn

                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()

                oList.Items.Clear()
                While oDR.Read()
                    oList.Items.Add(New SyleNia.ListItem(oDR(1), oDR(0)))
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (oExcept Is Nothing) Then
            Throw oExcept
        End If

    End Sub


#End Region

#Region "Save List FK"

    ''' <summary>
    ''' Makes the specialties linked to CodHospital match the codes held in oList, inside one local
    ''' transaction on the production database. It reads the current set, sorts both sets and walks
    ''' them in step. Old-only codes are loaded by CarregaAK1 and removed, new-only codes are saved
    ''' as links with Eh24hs False, and shared codes are left alone. Any failure rolls back every
    ''' change.
    ''' </summary>
    Public Shared Sub SalvaListaCodHospital(ByVal oList As Object, ByVal CodHospital As Integer?)
        Dim oConn As SqlConnection = Nothing
        Dim oExcept As ApplicationException = Nothing
        ' The ListBox serves only as a holder for the Items collection that
        ' CarregaListaFKCodHospital fills.
        Dim oTempList As New ListBox
        Dim oTrans As SqlTransaction = Nothing

        Try
            oConn = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
        End Try

        Try
            oTrans = oConn.BeginTransaction()

            ' Passing oTrans runs the read on this transaction's connection, and a Nothing filter
            ' leaves only the hospital condition.
            CarregaListaFKCodHospital(oTempList, CodHospital, True, Nothing, , oTrans)

            Dim oArr As New ArrayList
            For Each oItem As SyleNia.ListItem In oTempList.Items
                oArr.Add(CType(oItem.Value, Integer))
            Next
            ' The walk below relies on both arrays being sorted ascending; sorting boxed Integers
            ' compares them numerically.
            oArr.Sort()
            Dim arrOld As Integer() = CType(oArr.ToArray(GetType(Integer)), Integer())

            oArr = New ArrayList
            For Each oItem As SyleNia.ListItem In oList.Items
                oArr.Add(CType(oItem.Value, Integer))
            Next
            oArr.Sort()
            Dim arrNew As Integer() = CType(oArr.ToArray(GetType(Integer)), Integer())

            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim bAchou As Boolean = False

            ' Example with old {2,5,7} and new {3,5}: for 3, old 2 is smaller, so it is removed
            ' and j moves on; 3 < 5 exits without moving j, and 3 is inserted. For 5, the match
            ' sets bAchou and j moves past it. The trailing loop then removes 7.
            While i < arrNew.Length

                bAchou = False
                While (Not bAchou) And (j < arrOld.Length)
                    ' Exit While leaves j unchanged, so the same old code is compared again with
                    ' the next new code.
                    If (arrNew(i) < arrOld(j)) Then
                        Exit While
                    ElseIf (arrNew(i) = arrOld(j)) Then
                        bAchou = True
                    Else
                        ' Nao foi encontrado, entao dever ser removido
						Dim o As New BOHospitalEspecialidade
						' CarregaAK1 takes the specialty first and the hospital second, and here
						' arrOld(j) is the specialty code.
						If o.CarregaAK1(arrOld(j), CodHospital, oTrans) Then
							o.Remove(oTrans)
						End If
                    End If
                    j += 1
                End While

                If Not bAchou Then
                    ' Registro nao encontrado devera ser incluido
					Dim o As New BOHospitalEspecialidade
					o.CodHospital = CodHospital
					o.CodEspecialidade = arrNew(i)
					' New links start with Eh24hs False. Existing links keep their stored flag
					' because matched codes are not saved again.
					o.Eh24hs = False
					o.Salva(oTrans)
                End If
                i += 1
            End While

            ' Old codes greater than every new code are never reached by the inner loop, so they
            ' are removed here; with an empty oList, every old code is removed by this loop.
            While j < arrOld.Length
                ' O restante deverao ser deletados
				Dim o As New BOHospitalEspecialidade
				If o.CarregaAK1(arrOld(j), CodHospital, oTrans) Then
					o.Remove(oTrans)
				End If
                j += 1
            End While

            ' Commit happens only after every removal and insert has succeeded; the nested calls
            ' receive oTrans and leave ending it to this method.
            oTrans.Commit()

		Catch ex As Exception
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESPlural")), ex)
			If Not (oTrans Is Nothing) Then
				If oTrans.Connection IsNot Nothing Then oTrans.Rollback()
				oTrans.Dispose()
				oTrans = Nothing
			End If
		Finally
            ' Finally releases the connection on both paths, and the captured error is thrown
            ' after it.
            DBControl.ReleaseDBConnection(oConn)
        End Try

        If Not (oExcept Is Nothing) Then
            Throw oExcept
        End If
    End Sub


	''' <summary>
	''' Applies the same sorted comparison as SalvaListaCodHospital with the roles swapped: the sets
	''' hold hospital codes linked to CodEspecialidade, and missing hospitals are removed, or added
	''' as links with Eh24hs False.
	''' </summary>
	Public Shared Sub SalvaListaCodEspecialidade(ByVal oList As Object, ByVal CodEspecialidade As Integer?)
		Dim oConn As SqlConnection = Nothing
		Dim oExcept As ApplicationException = Nothing
		Dim oTempList As New ListBox
		Dim oTrans As SqlTransaction = Nothing

		Try
			oConn = DBControl.GetDBConnection(eDatabases.Producao)
		Catch ex As Exception
			Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
		End Try

		Try
			oTrans = oConn.BeginTransaction()

            CarregaListaFKCodEspecialidade(oTempList, CodEspecialidade, True, Nothing, , oTrans)

			Dim oArr As New ArrayList
			For Each oItem As SyleNia.ListItem In oTempList.Items
				oArr.Add(CType(oItem.Value, Integer))
			Next
			oArr.Sort()
			Dim arrOld As Integer() = CType(oArr.ToArray(GetType(Integer)), Integer())

			oArr = New ArrayList
			For Each oItem As SyleNia.ListItem In oList.Items
				oArr.Add(CType(oItem.Value, Integer))
			Next
			oArr.Sort()
			Dim arrNew As Integer() = CType(oArr.ToArray(GetType(Integer)), Integer())

			Dim i As Integer = 0
			Dim j As Integer = 0
			Dim bAchou As Boolean = False

			While i < arrNew.Length

				bAchou = False
				While (Not bAchou) And (j < arrOld.Length)
					If (arrNew(i) < arrOld(j)) Then
						Exit While
					ElseIf (arrNew(i) = arrOld(j)) Then
						bAchou = True
					Else
						' Nao foi encontrado, entao dever ser removido
						Dim o As New BOHospitalEspecialidade
                        ' Here CodEspecialidade is passed first and the old hospital code second,
                        ' matching CarregaAK1's parameter order.
                        If o.CarregaAK1(CodEspecialidade, arrOld(j), oTrans) Then
							o.Remove(oTrans)
						End If
					End If
					j += 1
				End While

				If Not bAchou Then
					' Registro nao encontrado devera ser incluido
					Dim o As New BOHospitalEspecialidade
					o.CodEspecialidade = CodEspecialidade
					o.CodHospital = arrNew(i)
					o.Eh24hs = False
					o.Salva(oTrans)
				End If
				i += 1
			End While

			While j < arrOld.Length
				' O restante deverao ser deletados
				Dim o As New BOHospitalEspecialidade
                If o.CarregaAK1(CodEspecialidade, arrOld(j), oTrans) Then
					o.Remove(oTrans)
				End If
				j += 1
			End While

			oTrans.Commit()

		Catch ex As Exception
			oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoListaM"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESPlural")), ex)
			If Not (oTrans Is Nothing) Then
				If oTrans.Connection IsNot Nothing Then oTrans.Rollback()
				oTrans.Dispose()
				oTrans = Nothing
			End If
		Finally
			DBControl.ReleaseDBConnection(oConn)
		End Try

		If Not (oExcept Is Nothing) Then
			Throw oExcept
		End If
	End Sub

    ''' <summary>
    ''' Returns True when at least one row links CodHospital through HOSPITAIS_ESPECIALIDADES to a
    ''' specialty that ESPECIALIDADES_SOCORROS associates with CodTS. It also fills sTipoSocorro and
    ''' sEspecialidade from TIPOS_SOCORRO and one associated specialty name. When CodTS has no row
    ''' there, both ByRef strings keep the values the caller passed in.
    ''' </summary>
    Public Shared Function ValidaHospitalEspecialidade(ByVal CodHospital As Integer, ByVal CodTS As Integer, ByRef sEspecialidade As String, ByRef sTipoSocorro As String,
                            Optional ByVal Trans As Object = Nothing) As Boolean

        Dim oConn As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim oExcept As ApplicationException = Nothing
        Dim nResult As Integer
        Dim oDR As SqlDataReader = Nothing

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
            End Try
        Else
            oConn = DirectCast(Trans.Connection, SqlConnection)
        End If

        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder

                sb.AppendFormat("select count(*) from HOSPITAIS h" & vbTab & " {0}", Environment.NewLine)
                sb.AppendFormat(" inner join HOSPITAIS_ESPECIALIDADES he on h.COD_HOSPITAL = he.COD_HOSPITAL " & vbTab & " {0}", Environment.NewLine)
                sb.AppendFormat(" inner join ESPECIALIDADES_SOCORROS hs on hs.COD_ESPECIALIDADE= he.COD_ESPECIALIDADE " & vbTab & " {0}", Environment.NewLine)
                ' count(*) counts joined rows, so a hospital with two matching specialties gives
                ' 2; only zero versus non-zero affects the result.
                sb.AppendFormat(" where hs.COD_TS = @COD_TS and h.COD_HOSPITAL = @COD_HOSPITAL" & vbTab & " {0}", Environment.NewLine)

                oCmd.Parameters.AddWithValue("@COD_TS", CodTS)
                oCmd.Parameters.AddWithValue("@COD_HOSPITAL", CodHospital)

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn

                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                End If

                nResult = CInt(oCmd.ExecuteScalar())

                ' The second query reuses oCmd and its parameters; @COD_HOSPITAL stays attached
                ' but is not referenced, which SQL Server accepts.
                sb = New StringBuilder
                ' The left joins keep the type row even when no specialty is associated, and
                ' isnull turns the missing name into an empty string. With several specialties,
                ' TOP 1 without ORDER BY returns any one of them.
                sb.AppendFormat(vbTab & "select top 1 descricao, isnull(nome,'') as especilidade from TIPOS_SOCORRO ts" & vbTab & " {0}", Environment.NewLine)
                sb.AppendFormat(vbTab & "left outer join ESPECIALIDADES_SOCORROS  es on es.cod_ts = ts.COD_TS " & vbTab & " {0}", Environment.NewLine)
                sb.AppendFormat(vbTab & "left outer join ESPECIALIDADES e on e.COD_ESPECIALIDADE = es.COD_ESPECIALIDADE " & vbTab & " {0}", Environment.NewLine)
                sb.AppendFormat(vbTab & "where  ts.COD_TS = @COD_TS" & vbTab & " {0}", Environment.NewLine)

                oCmd.CommandText = sb.ToString()
                oCmd.Connection = oConn

                If Not (Trans Is Nothing) Then
                    oCmd.Transaction = DirectCast(Trans, SqlTransaction)
                End If

                oDR = oCmd.ExecuteReader()
                ' HasRows is checked first so that the fields are read only when a row exists.
                If oDR.HasRows() Then
                    oDR.Read()
                    sTipoSocorro = oDR.Item("descricao")
                    sEspecialidade = oDR.Item("especilidade")
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oExcept = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabHOSPITAIS_ESPECIALIDADESSingular")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not (oExcept Is Nothing) Then
            Throw oExcept
        End If

        ' The count is taken before the descriptive query, so the result does not depend on
        ' whether TIPOS_SOCORRO has a row for CodTS.
        Return (nResult <> 0)
    End Function
#End Region

End Class
