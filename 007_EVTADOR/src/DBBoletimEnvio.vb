' Reads and writes BOLETINS_ENVIOS rows for BOBoletimEnvio objects through SqlClient commands.
' Each public method either gets its own connection from DBControl, chosen by the object's
' CurrentDB or by the database argument, or runs on the connection of a transaction passed in by
' the caller, which it then leaves for the caller to finish. The loaders build their query from
' SqlSelect plus a WHERE clause, MontaFiltros appends optional filter conditions, and CarregaDR
' copies one reader row into the object's fields. Salva and Remove wrap their statements in a
' transaction of their own when none is given. Salva uses the INT form of TSTAMP to reject updates
' to rows that changed since they were loaded.
Imports System.Text
Imports System.Data.SqlClient
''' <summary>
''' Holds only Shared members and keeps no state between calls. Each call gets its connection,
''' command and transaction anew.
''' </summary>
Public Class DBBoletimEnvio

    ''' <summary>
    ''' Loads the record with the given code into obj and returns True. It returns False when no row
    ''' matches, and then leaves obj's fields as they were. obj must not be Nothing, because its
    ''' CurrentDB chooses the database when no transaction is passed.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOBoletimEnvio, ByVal CodBoletimEnvio As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        Dim sSql As StringBuilder
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        ' Stays False unless a row is actually read, which is how callers tell "not found" from a
        ' load.
        Dim Ret As Boolean = False
        ' A query failure is stored here and thrown later, so the connection opened below is
        ' released before the exception leaves the method.
        Dim oEx As ApplicationException = Nothing

        'Conexão com o banco de dados
        If Trans Is Nothing Then
            ' A connection failure is thrown at once, because nothing has been opened yet that
            ' would need releasing.
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("BoletimEnvio: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' Trans is typed Object, so Connection is resolved at run time. Because it is also
            ' assigned to SqlCommand.Transaction, it has to be a SqlTransaction, and its
            ' connection is used as is.
            oConn = Trans.Connection
        End If

        '---------------------------------------------
        Try
            sSql = New StringBuilder
            sSql.Append(SqlSelect)
            ' SqlSelect ends with the FROM clause, so this WHERE follows it directly. The column
            ' needs no P prefix because only one table is read.
            sSql.Append("WHERE  COD_BOLETIM_ENVIO = @COD_BOLETIM_ENVIO ")
            ' Using disposes the command even when ExecuteReader throws, and the Catch below still
            ' sees the exception.
            Using oCmd As New SqlClient.SqlCommand(sSql.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_BOLETIM_ENVIO", CodBoletimEnvio)

                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command's Transaction is set, so this line is needed
                ' whenever a caller passes one.
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                ' The lookup is by the record's own code, so at most the first row is read and any
                ' other row is ignored.
                If oDR.Read Then
                    Ret = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' On failure the reader is handed to DBControl before the error is stored. Nothing is
            ' thrown here, so the connection release below still runs.
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException("Erro durante a carga da BoletimEnvio. ", ex)
        End Try

        ' Only a connection opened by this method is released. A transaction's connection still
        ' belongs to the caller, who may use it for more work.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' Loads a record by its event code instead of its own code, with the same connection,
    ''' transaction and error rules as Carrega. A True result means a row was found and copied into
    ''' obj, and False leaves obj unchanged.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOBoletimEnvio, ByVal CodEvento As Integer?, Optional ByVal Trans As Object = Nothing)

        Dim sSql As StringBuilder
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim Ret As Boolean = False
        Dim oEx As ApplicationException = Nothing

        'Conexão com o banco de dados
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("BoletimEnvio: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        '---------------------------------------------
        Try
            ' The command starts empty and gets its text and connection after the parameter is
            ' added. The order does not matter, because nothing runs until ExecuteReader.
            Using oCmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append(SqlSelect)
                sSql.Append("WHERE  COD_EVENTO = @COD_EVENTO ")
                ' CodEvento must have a value; a Nothing argument fails at .Value and is
                ' reported as a load error.
                oCmd.Parameters.AddWithValue("@COD_EVENTO", CodEvento.Value)

                oCmd.CommandText = sSql.ToString
                oCmd.Connection = oConn


                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                ' If the event has several records, only the first row returned is loaded. The
                ' query has no ORDER BY, so which row comes first is not fixed.
                If oDR.Read Then
                    Ret = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException("Erro durante a carga da BoletimEnvio. ", ex)
        End Try

        ' As in Carrega, the caller's connection stays open when a transaction was passed.
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        ' A load error is rethrown only after the connection release above, wrapped with the SQL
        ' exception as its inner exception.
        If Not oEx Is Nothing Then
            Throw oEx
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' Returns every record that matches Filtro, or at most nMaxReg of them when nMaxReg is
    ''' positive. No match gives an empty array. Without a transaction it connects to the database
    ''' argument, which defaults to eDatabases.Producao, not to an object's CurrentDB. A Nothing
    ''' filter adds no conditions, so every row of the table is read.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroBoletimEnvio, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOBoletimEnvio()
        Dim sSql As StringBuilder
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        ' Starts False because SqlSelect has no WHERE. MontaFiltros sets it when it writes the
        ' first condition, so later conditions are joined with AND.
        Dim bWhere As Boolean = False
        ' An ArrayList collects the rows because their count is unknown until the reader ends. It
        ' is converted to a typed array at the end.
        Dim aRet As ArrayList = New ArrayList
        Dim obj As BOBoletimEnvio
        Dim oEx As ApplicationException = Nothing

        'Conexão com o banco de dados
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(database)
            Catch ex As Exception
                Throw New ApplicationException("BoletimEnvio: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        '---------------------------------------------
        Try
            Using oCmd As New SqlCommand
                sSql = New StringBuilder
                sSql.Append(SqlSelect)
                ' For example, nMaxReg = 50 turns "SELECT COD_BOLETIM_ENVIO ..." into "SELECT TOP
                ' 50 COD_BOLETIM_ENVIO ...". Replace changes every "SELECT" in the text, which
                ' works here because SqlSelect contains the word once. Zero or a negative value
                ' leaves the row count unlimited.
                If nMaxReg > 0 Then sSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                ' The filter conditions and their parameters go into this same command, and sSql
                ' is passed ByRef so the appended text is the text that runs.
                MontaFiltros(Filtro, sSql, oCmd, bWhere)

                oCmd.CommandText = sSql.ToString
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader
                ' A new object is created for each row, so the returned elements share no
                ' instance. Unread fields keep the defaults of a new BOBoletimEnvio.
                While oDR.Read
                    obj = New BOBoletimEnvio
                    CarregaDR(oDR, obj)
                    aRet.Add(obj)
                End While
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            oEx = New ApplicationException("Erro durante a carga do array de BoletimEnvio. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oEx Is Nothing Then
            Throw oEx
        End If

        ' ToArray with the element type builds a real BOBoletimEnvio() rather than an Object(),
        ' which is what lets the CType succeed.
        Return CType(aRet.ToArray(GetType(BOBoletimEnvio)), BOBoletimEnvio())
    End Function

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroBoletimEnvio, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' A Nothing filter leaves sb and bWhere untouched, so the query runs without conditions.
        If Filtro Is Nothing Then Exit Sub
        If Filtro.CodBoletimEnvio.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' Every condition refers to the alias P declared in SqlSelect's FROM clause, so this
            ' text only works when appended after it.
            sb.Append("	P.COD_BOLETIM_ENVIO = @CodBoletimEnvio ")
            oCmd.Parameters.AddWithValue("@CodBoletimEnvio", Filtro.CodBoletimEnvio.Value)
        End If

        If Filtro.CodBoletimEnvioI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_BOLETIM_ENVIO >= @CodBoletimEnvioI ")
            oCmd.Parameters.AddWithValue("@CodBoletimEnvioI", Filtro.CodBoletimEnvioI.Value)
        End If

        If Filtro.CodBoletimEnvioF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_BOLETIM_ENVIO <= @CodBoletimEnvioF ")
            oCmd.Parameters.AddWithValue("@CodBoletimEnvioF", Filtro.CodBoletimEnvioF.Value)
        End If

        If Filtro.CodEvento.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_EVENTO = @CodEvento ")
            oCmd.Parameters.AddWithValue("@CodEvento", Filtro.CodEvento.Value)
        End If

        If Filtro.CodHospital.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_HOSPITAL = @CodHospital ")
            oCmd.Parameters.AddWithValue("@CodHospital", Filtro.CodHospital.Value)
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

        ' VB's <> treats a Nothing string as equal to String.Empty, so both Nothing and "" skip
        ' this filter. The value goes to LIKE as given, so % or _ in it act as wildcards, and
        ' without them it matches the whole value.
        If Filtro.EmailDestino <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.EMAIL_DESTINO LIKE @EmailDestino ")
            oCmd.Parameters.AddWithValue("@EmailDestino", Filtro.EmailDestino)
        End If

        ' The exact value and the bounds can all be set at once. Every set field is ANDed, so
        ' conflicting values, such as Erros = 5 with ErrosF = 3, return no rows.
        If Filtro.Erros.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ERROS = @Erros ")
            oCmd.Parameters.AddWithValue("@Erros", Filtro.Erros.Value)
        End If

        If Filtro.ErrosI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ERROS >= @ErrosI ")
            oCmd.Parameters.AddWithValue("@ErrosI", Filtro.ErrosI.Value)
        End If

        If Filtro.ErrosF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.ERROS <= @ErrosF ")
            oCmd.Parameters.AddWithValue("@ErrosF", Filtro.ErrosF.Value)
        End If

        ' The times are compared as full DateTime values. A HorarioF whose time part is 00:00
        ' therefore leaves out rows later on that same day.
        If Filtro.Horario.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.HORARIO = @Horario ")
            oCmd.Parameters.AddWithValue("@Horario", Filtro.Horario.Value)
        End If

        If Filtro.HorarioI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.HORARIO >= @HorarioI ")
            oCmd.Parameters.AddWithValue("@HorarioI", Filtro.HorarioI.Value)
        End If

        If Filtro.HorarioF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.HORARIO <= @HorarioF ")
            oCmd.Parameters.AddWithValue("@HorarioF", Filtro.HorarioF.Value)
        End If

        If Filtro.HorarioRegistro.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.HORARIO_REGISTRO = @HorarioRegistro ")
            oCmd.Parameters.AddWithValue("@HorarioRegistro", Filtro.HorarioRegistro.Value)
        End If

        If Filtro.HorarioRegistroI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.HORARIO_REGISTRO >= @HorarioRegistroI ")
            oCmd.Parameters.AddWithValue("@HorarioRegistroI", Filtro.HorarioRegistroI.Value)
        End If

        If Filtro.HorarioRegistroF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.HORARIO_REGISTRO <= @HorarioRegistroF ")
            oCmd.Parameters.AddWithValue("@HorarioRegistroF", Filtro.HorarioRegistroF.Value)
        End If

        ' Situacao and ListaSituacao can both be set. Their conditions are ANDed, so a row must
        ' equal the single value and also appear in the list.
        If Filtro.Situacao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.SITUACAO = @Situacao ")
            oCmd.Parameters.AddWithValue("@Situacao", Filtro.Situacao.Value)
        End If

        ' An empty list adds nothing rather than an invalid IN () clause. The values are written
        ' into the SQL text through ToString, so a list of 1 and 3 gives P.SITUACAO IN (1,3).
        If Filtro.ListaSituacao IsNot Nothing AndAlso Filtro.ListaSituacao.Any Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append($"	P.SITUACAO IN ({String.Join(",", Filtro.ListaSituacao.Select(Function(x) x.ToString()).ToArray)}) ")
        End If



    End Sub


    ''' <summary>
    ''' Builds the column list and FROM clause shared by all three loaders. It aliases the table as
    ''' P and ends without a WHERE so each caller can append its own. The column names here are the
    ''' ones CarregaDR reads by name, so adding a column needs a matching line there.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sSql As StringBuilder

        sSql = New StringBuilder
        sSql.Append("SELECT ")
        sSql.Append("	COD_BOLETIM_ENVIO ")
        sSql.Append("	,COD_EVENTO ")
        sSql.Append("	,COD_HOSPITAL ")
        sSql.Append("	,COD_PACIENTE ")
        sSql.Append("	,EMAIL_DESTINO ")
        sSql.Append("	,ERROS ")
        sSql.Append("	,HORARIO ")
        sSql.Append("	,HORARIO_REGISTRO ")
        sSql.Append("	,MENSAGEM ")
        sSql.Append("	,SITUACAO ")
        ' The row version is read as INT so it fits the Integer? _Tstamp field. Salva sends it
        ' back and compares it with the stored value cast to INT to detect concurrent edits.
        sSql.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sSql.Append("FROM	BOLETINS_ENVIOS P ")


        Return sSql.ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields by column name, so the reader must already
    ''' be on a row from a query built on SqlSelect. A NULL becomes Nothing for the number and date
    ''' fields and String.Empty for the two text fields. Salva writes empty text back as NULL, so
    ''' NULL and "" cannot be told apart after a save and reload.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOBoletimEnvio)

        If oDR("COD_BOLETIM_ENVIO") IsNot DBNull.Value Then
            obj._CodBoletimEnvio = CType(oDR("COD_BOLETIM_ENVIO"), Integer?)
        Else
            obj._CodBoletimEnvio = Nothing
        End If

        If oDR("COD_EVENTO") IsNot DBNull.Value Then
            obj._CodEvento = CType(oDR("COD_EVENTO"), Integer?)
        Else
            obj._CodEvento = Nothing
        End If

        If oDR("COD_HOSPITAL") IsNot DBNull.Value Then
            obj._CodHospital = CType(oDR("COD_HOSPITAL"), Integer?)
        Else
            obj._CodHospital = Nothing
        End If

        If oDR("COD_PACIENTE") IsNot DBNull.Value Then
            obj._CodPaciente = CType(oDR("COD_PACIENTE"), Integer?)
        Else
            obj._CodPaciente = Nothing
        End If

        ' Text columns never come back as Nothing, which is what lets Salva test them against
        ' String.Empty.
        If oDR("EMAIL_DESTINO") IsNot DBNull.Value Then
            obj._EmailDestino = CType(oDR("EMAIL_DESTINO"), String)
        Else
            obj._EmailDestino = String.Empty
        End If

        If oDR("ERROS") IsNot DBNull.Value Then
            obj._Erros = CType(oDR("ERROS"), Integer?)
        Else
            obj._Erros = Nothing
        End If

        If oDR("HORARIO") IsNot DBNull.Value Then
            obj._Horario = CType(oDR("HORARIO"), DateTime?)
        Else
            obj._Horario = Nothing
        End If

        If oDR("HORARIO_REGISTRO") IsNot DBNull.Value Then
            obj._HorarioRegistro = CType(oDR("HORARIO_REGISTRO"), DateTime?)
        Else
            obj._HorarioRegistro = Nothing
        End If

        If oDR("MENSAGEM") IsNot DBNull.Value Then
            obj._Mensagem = CType(oDR("MENSAGEM"), String)
        Else
            obj._Mensagem = String.Empty
        End If

        If oDR("SITUACAO") IsNot DBNull.Value Then
            obj._Situacao = CType(oDR("SITUACAO"), Integer?)
        Else
            obj._Situacao = Nothing
        End If

        ' This is the INT produced by the CAST in SqlSelect, not the raw column, so it fits
        ' Integer? and matches the form Salva compares against.
        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = CType(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Inserts or updates obj inside one transaction. It runs the INSERT or UPDATE, reads a new
    ''' identity for a plain insert, reads back TSTAMP, and commits only when all of these succeed.
    ''' An UPDATE whose row is not found with the same code and stamp changes nothing and is
    ''' reported as an edit by another user. After a failed insert, obj again has no code and no
    ''' stamp.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOBoletimEnvio, Optional ByVal Trans As Object = Nothing)
        Dim sSql As StringBuilder
        Dim oConn As SqlClient.SqlConnection = Nothing
        ' bExternalTrans is True when the caller passed a transaction. In that case this method
        ' never begins, commits, rolls back or disposes it, and never releases the caller's
        ' connection.
        Dim bExternalTrans As Boolean
        Dim oEx As ApplicationException = Nothing
        ' Taken before anything changes obj, so the Finally block can tell whether a code was
        ' assigned during this call.
        Dim bNovo As Boolean = Not obj._CodBoletimEnvio.HasValue

        If Trans Is Nothing Then
            bExternalTrans = False
            'Conexão com o banco de dados
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("BoletimEnvio: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        '---------------------------------------------
        Try
            ' The transaction covers the write and both read-backs, so a failure while reading the
            ' identity or the stamp also undoes the insert.
            If Not bExternalTrans Then Trans = oConn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn ' Attribute the connection to the command object
                oCmd.Transaction = Trans

                sSql = New StringBuilder
                With oCmd
                    ' A record with no id is inserted. SaveAs also inserts, keeping the id already
                    ' set on obj. A SaveAs with no id stays a plain insert and reads its new id
                    ' back.
                    If obj._CodBoletimEnvio.HasValue = False Or obj.SaveAs Then
                        'Inclusão
                        sSql.Append("INSERT INTO BOLETINS_ENVIOS( ")
                        sSql.Append("	COD_EVENTO ")
                        ' The column list and the VALUES list must add COD_BOLETIM_ENVIO under the
                        ' same condition, or their counts would differ and the INSERT would fail.
                        If obj.SaveAs AndAlso obj._CodBoletimEnvio.HasValue Then
                            sSql.Append(", COD_BOLETIM_ENVIO ")
                        End If
                        sSql.Append("	,COD_HOSPITAL ")
                        sSql.Append("	,COD_PACIENTE ")
                        sSql.Append("	,EMAIL_DESTINO ")
                        sSql.Append("	,ERROS ")
                        sSql.Append("	,HORARIO ")
                        sSql.Append("	,HORARIO_REGISTRO ")
                        sSql.Append("	,MENSAGEM ")
                        sSql.Append("	,SITUACAO ")

                        sSql.Append(") VALUES ( ")
                        sSql.Append("	@COD_EVENTO ")

                        If obj.SaveAs AndAlso obj._CodBoletimEnvio.HasValue Then
                            sSql.Append(", @COD_BOLETIM_ENVIO ")
                            .Parameters.AddWithValue("@COD_BOLETIM_ENVIO", obj._CodBoletimEnvio.Value)
                        End If
                        sSql.Append("	,@COD_HOSPITAL ")
                        sSql.Append("	,@COD_PACIENTE ")
                        sSql.Append("	,@EMAIL_DESTINO ")
                        sSql.Append("	,@ERROS ")
                        sSql.Append("	,@HORARIO ")
                        sSql.Append("	,@HORARIO_REGISTRO ")
                        sSql.Append("	,@MENSAGEM ")
                        sSql.Append("	,@SITUACAO ")
                        sSql.Append(") ")

                    Else
                        'Atualização
                        sSql.Append("UPDATE BOLETINS_ENVIOS SET ")
                        sSql.Append("	COD_EVENTO = @COD_EVENTO ")
                        sSql.Append("	,COD_HOSPITAL = @COD_HOSPITAL ")
                        sSql.Append("	,COD_PACIENTE = @COD_PACIENTE ")
                        sSql.Append("	,EMAIL_DESTINO = @EMAIL_DESTINO ")
                        sSql.Append("	,ERROS = @ERROS ")
                        sSql.Append("	,HORARIO = @HORARIO ")
                        sSql.Append("	,HORARIO_REGISTRO = @HORARIO_REGISTRO ")
                        sSql.Append("	,MENSAGEM = @MENSAGEM ")
                        sSql.Append("	,SITUACAO = @SITUACAO ")
                        sSql.Append("WHERE	COD_BOLETIM_ENVIO = @COD_BOLETIM_ENVIO ")

                        .Parameters.AddWithValue("@COD_BOLETIM_ENVIO", obj._CodBoletimEnvio.Value)
                        ' Example: an object loaded with stamp 1234 is saved after another save
                        ' has changed the stored stamp. The WHERE then matches no row and
                        ' ExecuteNonQuery returns 0, which is handled below.
                        sSql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ' The field parameters are added once after the branch, because the INSERT and
                    ' the UPDATE use the same names. A missing value is sent as DBNull.Value with
                    ' an explicit SqlDbType.
                    If obj._CodEvento.HasValue Then
                        .Parameters.AddWithValue("@COD_EVENTO", obj._CodEvento.Value)
                    Else
                        .Parameters.Add("@COD_EVENTO", SqlDbType.Int)
                        .Parameters("@COD_EVENTO").Value = DBNull.Value
                    End If

                    If obj._CodHospital.HasValue Then
                        .Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value)
                    Else
                        .Parameters.Add("@COD_HOSPITAL", SqlDbType.Int)
                        .Parameters("@COD_HOSPITAL").Value = DBNull.Value
                    End If

                    If obj._CodPaciente.HasValue Then
                        .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
                    Else
                        .Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
                        .Parameters("@COD_PACIENTE").Value = DBNull.Value
                    End If

                    ' VB's = treats a Nothing string as empty, so both Nothing and "" are stored
                    ' as NULL.
                    If Not obj._EmailDestino = String.Empty Then
                        .Parameters.AddWithValue("@EMAIL_DESTINO", obj._EmailDestino)
                    Else
                        .Parameters.Add("@EMAIL_DESTINO", SqlDbType.VarChar)
                        .Parameters("@EMAIL_DESTINO").Value = DBNull.Value
                    End If

                    If obj._Erros.HasValue Then
                        .Parameters.AddWithValue("@ERROS", obj._Erros.Value)
                    Else
                        .Parameters.Add("@ERROS", SqlDbType.Int)
                        .Parameters("@ERROS").Value = DBNull.Value
                    End If

                    If obj._Horario.HasValue Then
                        .Parameters.AddWithValue("@HORARIO", obj._Horario.Value)
                    Else
                        .Parameters.Add("@HORARIO", SqlDbType.DateTime)
                        .Parameters("@HORARIO").Value = DBNull.Value
                    End If

                    If obj._HorarioRegistro.HasValue Then
                        .Parameters.AddWithValue("@HORARIO_REGISTRO", obj._HorarioRegistro.Value)
                    Else
                        .Parameters.Add("@HORARIO_REGISTRO", SqlDbType.DateTime)
                        .Parameters("@HORARIO_REGISTRO").Value = DBNull.Value
                    End If

                    If Not obj._Mensagem = String.Empty Then
                        .Parameters.AddWithValue("@MENSAGEM", obj._Mensagem)
                    Else
                        .Parameters.Add("@MENSAGEM", SqlDbType.VarChar)
                        .Parameters("@MENSAGEM").Value = DBNull.Value
                    End If

                    If obj._Situacao.HasValue Then
                        .Parameters.AddWithValue("@SITUACAO", obj._Situacao.Value)
                    Else
                        .Parameters.Add("@SITUACAO", SqlDbType.Int)
                        .Parameters("@SITUACAO").Value = DBNull.Value
                    End If

                    .CommandText = sSql.ToString
                    ' Zero affected rows means the UPDATE found no row with this code and stamp.
                    ' An own transaction is rolled back and set to Nothing so the Catch blocks
                    ' skip it. Exit Try then goes through Finally, and the stored oEx is thrown
                    ' after End Try. A caller's transaction is left for the caller to roll back.
                    If .ExecuteNonQuery = 0 Then
                        oEx = New ApplicationException("Esta BoletimEnvio foi alterada recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")

                        If Not bExternalTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If

                        Exit Try
                    End If

                End With

                ' Only a plain insert lacks an id. A SaveAs with an id and updates skip this step
                ' because the id is already known. The query runs on the same connection and
                ' transaction as the INSERT.
                If Not obj._CodBoletimEnvio.HasValue Then
                    ' Read the inserted ID to return it 
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"

                    ' @@IDENTITY comes back as a decimal, so CInt converts it to the Integer code.
                    ' It is read on the same connection and transaction as the INSERT.
                    obj._CodBoletimEnvio = CInt(oCmd.ExecuteScalar)
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM BOLETINS_ENVIOS WHERE COD_BOLETIM_ENVIO = @COD_BOLETIM_ENVIO"
                    oCmd.Parameters.AddWithValue("@COD_BOLETIM_ENVIO", obj._CodBoletimEnvio.Value)
                    obj._Tstamp = CInt(oCmd.ExecuteScalar())
                End If

            End Using

            ' Only an own transaction is committed. With a caller's transaction, the row becomes
            ' permanent only when the caller commits, although obj already holds its new code and
            ' stamp.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' The two duplicate-key error numbers named by these constants get a message about a
            ' repeated COD_EVENTO. Every other SQL error gets the general save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oEx = New ApplicationException( _
                    "Esta boletim envio já está cadastrada no sistema. Não pode haver repetição entre COD_EVENTO", _
                    ex)
            Else
                oEx = New ApplicationException("Erro durante a gravação da boletim envio. ", ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction has ended, for example
                ' when the server already rolled it back. Rollback is therefore attempted only on
                ' a live transaction.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from a Catch still runs Finally first, so obj's code is reset and the
            ' connection is released before the caller sees the error.
            Throw oEx
        Catch ex As Exception
            oEx = New ApplicationException("Erro durante a gravação da boletim envio. ", ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If bNovo AndAlso oEx IsNot Nothing Then obj._CodBoletimEnvio = Nothing : obj._Tstamp = Nothing
            ' An own connection is released on every path, including the zero-row path and thrown
            ' errors.
            If Not bExternalTrans Then DBControl.ReleaseDBConnection(oConn)
        End Try

        ' This is reached with oEx set only through the zero-row Exit Try path, since both Catch
        ' blocks throw directly.
        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row with obj's code, in a transaction of its own unless one is passed. No stamp
    ''' is checked, and zero deleted rows is not an error, so removing a record that is already gone
    ''' succeeds silently. obj's fields are left as they were, so it keeps its code afterwards.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOBoletimEnvio, Optional ByVal Trans As Object = Nothing)
        Dim sSql As StringBuilder
        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim bExternalTrans As Boolean
        Dim oEx As ApplicationException = Nothing

        If Trans Is Nothing Then
            bExternalTrans = False
            'Conexão com o banco de dados
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("BoletimEnvio: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bExternalTrans = True
            oConn = Trans.Connection
        End If

        '---------------------------------------------
        Try
            If Not bExternalTrans Then Trans = oConn.BeginTransaction

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn ' Attribute the connection to the command object
                oCmd.Transaction = Trans

                With oCmd
                    sSql = New StringBuilder
                    sSql.Append("DELETE FROM BOLETINS_ENVIOS ")
                    sSql.Append("WHERE	COD_BOLETIM_ENVIO = @COD_BOLETIM_ENVIO ")

                    ' A Nothing code fails at .Value inside the Try. It is caught as a general
                    ' removal error and the own transaction is rolled back.
                    .Parameters.AddWithValue("@COD_BOLETIM_ENVIO", obj._CodBoletimEnvio.Value)

                    .CommandText = sSql.ToString
                    .ExecuteNonQuery()
                End With

            End Using

            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' The dependency error number named by this constant gets a message saying other
            ' records depend on this one. Any other SQL error gets the general removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oEx = New ApplicationException( _
                    "Esta boletim envio não pode ser removida porque outros objetos dependem dela. ", _
                    ex)
            Else
                oEx = New ApplicationException("Erro durante a remoção da boletim envio. ", ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            ' Neither Catch throws. Errors are stored in oEx so the connection release below runs
            ' before anything is rethrown.
            oEx = New ApplicationException("Erro durante a remoção da boletim envio. ", ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Releases only a connection opened here, after any rollback above, so a failed removal
        ' never leaves an own connection held.
        If Not bExternalTrans Then DBControl.ReleaseDBConnection(oConn)

        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub

End Class
