' Reads and writes rows of the TORVILIA_INCIDENTES table for BOTorviliaIncidente objects through
' ADO.NET SqlClient. Every query starts from the column list built by SqlSelect, and every row
' read is copied into an object by CarregaDR. CarregaArray adds WHERE conditions through
' MontaFiltros, and Salva binds values through ParametrosSqlCommand. Each public method takes an
' optional transaction. Without one, it borrows a connection from DBControl and releases it at the
' end, and Salva and Remove also open and commit their own transaction; with one, it reuses that
' transaction's connection and leaves commit and release to the caller. Failures are wrapped in
' ApplicationException with localized text from ML.Valor and thrown only after cleanup.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Namespace Torvilia
''' <summary>
''' Classe de coleção BOTorviliaIncidente.
''' </summary>
''' <remarks>
''' Tabela: TORVILIA_INCIDENTES.
''' </remarks>
Public Class DBTorviliaIncidente
    ''' <summary>
    ''' Carga pela Primary Key.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="CodTorviliaIncidente"></param>
    ''' <param name="Trans"></param>
    ''' <returns></returns>
	Public Shared Function Carrega(ByRef obj As BOTorviliaIncidente _
 , CodTorviliaIncidente As Int32 _
 , Optional Trans As Object = Nothing) As Boolean
        ' Looks up one row by its code and copies it into obj. obj is changed only when a row
        ' exists, and the Boolean result says whether one was found, so a missing row returns
        ' False with obj untouched.
        Dim Conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRet As Boolean = False
        ' Without a caller transaction, a connection is borrowed here and released at the end. A
        ' failure to get it is thrown at once, since nothing needs cleaning up yet.
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), exp)
            End Try
        Else
            ' Trans is typed Object, so its Connection is resolved at run time. The command is
            ' enlisted in the same transaction below, because SqlClient refuses to run a command
            ' without it on a connection that has a pending local transaction.
            Conn = Trans.Connection
        End If

        Try
            sql = New StringBuilder
            sql.Append(SqlSelect)
            sql.Append("WHERE  COD_TORVILIA_INCIDENTE = @COD_TORVILIA_INCIDENTE ")

            Using oCmd As New SqlCommand(sql.ToString, Conn)
                oCmd.Parameters.AddWithValue("@COD_TORVILIA_INCIDENTE", CodTorviliaIncidente)

                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()
                If oDR.Read() Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
            End Using
        Catch Exp As Exception
            ' The error is stored rather than thrown so the borrowed connection below is released
            ' first. The reader is closed here because the Using block only disposes the command.
            DBControl.FechaDataReader(oDR)

            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), Exp)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not oErr Is Nothing Then
            Throw oErr
        End If

        Return bRet
	End Function
    ''' <summary>
    ''' Carga pela AK1.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="Tipo"></param>
    ''' <param name="Horario"></param>
    ''' <param name="Referencia"></param>
    ''' <param name="Trans"></param>
    ''' <returns></returns>
	Public Shared Function CarregaAK1(ByRef obj As BOTorviliaIncidente _
 , Tipo As Integer _
 , Horario As DateTime _
 , Referencia As String _
 , Optional Trans As Object = Nothing)
        ' Follows the same flow as Carrega, but the row is found by the three columns TIPO,
        ' HORARIO and REFERENCIA together, and obj is filled only on a match.
        Dim Conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), exp)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sql = New StringBuilder
                sql.Append(SqlSelect)
                sql.Append("WHERE  TIPO = @Tipo ")
                sql.Append("AND    HORARIO = @Horario ")

                oCmd.Parameters.AddWithValue("@Tipo", Tipo)
                oCmd.Parameters.AddWithValue("@Horario", Horario)

                ' A null, empty or whitespace Referencia matches only rows whose REFERENCIA is
                ' NULL, which is how ParametrosSqlCommand stores such values. An equality test
                ' against a NULL parameter would match no row in SQL.
                If String.IsNullOrWhiteSpace(Referencia) Then
                    sql.Append("AND    REFERENCIA IS NULL ")
                Else
                    sql.Append("AND    REFERENCIA = @Referencia ")
                    oCmd.Parameters.AddWithValue("@Referencia", Referencia)
                End If

                oCmd.CommandText = sql.ToString
                oCmd.Connection = Conn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()
                If oDR.Read() Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If

                oDR.Close()
                ' Set to Nothing after closing, so the Catch has no reader left to close if a
                ' later step fails.
                oDR = Nothing
            End Using
        Catch Exp As Exception
            DBControl.FechaDataReader(oDR)

            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), Exp)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not oErr Is Nothing Then
            Throw oErr
        End If

        Return bRet
	End Function
    ''' <summary>
    ''' Carga uma coleção BOTorviliaIncidente.
    ''' </summary>
    ''' <param name="Filtro">Opcional, parâmetros do filtro.</param>
    ''' <param name="nMaxReg">Opcional, máximo de registros a retornar, default = 0 (sem limite).</param>
    ''' <param name="Trans">Opcional, transação na qual a operação será executada, default = Nothing.</param>
    ''' <returns>Coleção BOTorviliaIncidente, vazio se nada encontrado ou erro.</returns>
	Public Shared Function CarregaArray ( Filtro As FiltroTorviliaIncidente _
 , Optional nMaxReg As Integer = 0 _
 , Optional Trans As Object = Nothing) As BOTorviliaIncidente()
        ' Builds one SELECT from the optional row limit and filter and returns every matching row
        ' as a new object. No match gives an empty array, not Nothing.
        Dim Conn As SqlConnection = Nothing
        Dim sql As StringBuilder
        Dim oErr As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim al As New ArrayList
        Dim obj As BOTorviliaIncidente
        If Trans Is Nothing Then
            Try
                Conn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), exp)
            End Try
        Else
            Conn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand 
                sql = New StringBuilder
                sql.Append(SqlSelect)
                ' For nMaxReg = 50 the text starts "SELECT TOP 50 P.COD_TORVILIA_INCIDENTE". Zero
                ' or a negative value means no limit. Replace changes every "SELECT" in the
                ' builder, and SqlSelect contains just one.
                If nMaxReg > 0 Then
                    sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' bWhere is False here and is the "WHERE already written" flag, because
                ' SqlSelect ends at FROM. The first active filter opens the WHERE clause.
                MontaFiltros(Filtro, sql, oCmd, bWhere)

                oCmd.CommandText = sql.ToString
                oCmd.Connection = Conn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()
                ' A fresh object is created for each row so the array holds independent items
                ' rather than one object overwritten by CarregaDR.
                While oDR.Read()
                    obj = New BOTorviliaIncidente
                    CarregaDR(oDR, obj)
                    al.Add(obj)
                End While

                oDR.Close()
                oDR = Nothing
            End Using
        Catch Exp As Exception
            DBControl.FechaDataReader(oDR)

            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaArray"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), Exp)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Conn)
        End If

        If Not oErr Is Nothing Then
            Throw oErr
        End If

        Return CType(al.ToArray(GetType(BOTorviliaIncidente)), BOTorviliaIncidente())
    End Function

    ''' <summary>
    ''' Appends one condition for each filter value that is set, joined by AND, and adds the
    ''' matching parameter to oCmd. bWhere tells whether WHERE is already in sb and is updated for
    ''' the caller. A Nothing Filtro adds no condition, so every row is returned.
    ''' </summary>
    Protected Shared Sub MontaFiltros(Filtro As FiltroTorviliaIncidente, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        'filtro
		If Not Filtro Is Nothing Then
			If Filtro.CodTorviliaIncidente.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

				sb.Append(	"	P.COD_TORVILIA_INCIDENTE = @CodTorviliaIncidente ")
				oCmd.Parameters.AddWithValue("@CodTorviliaIncidente", Filtro.CodTorviliaIncidente.Value)
			End If

			' EmailEnviado is tested for presence, not for a date. True gives "IS NOT NULL", and
			' False gives "IS  NULL", which selects rows with no email time. No parameter is
			' needed because only fixed words are inserted into the text.
			If Filtro.EmailEnviado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

				sb.AppendFormat(	"	P.EMAIL_ENVIADO IS {0} NULL", IIf(Filtro.EmailEnviado.Value, "NOT", ""))
			End If

			' HorarioI is inclusive and HorarioF exclusive. With HorarioI at midnight of one day
			' and HorarioF at midnight of the next, exactly that day is selected, and back-to-back
			' ranges never share a row.
			If Filtro.HorarioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

				sb.Append(	"	P.HORARIO >= @HorarioI ")
				oCmd.Parameters.AddWithValue("@HorarioI", Filtro.HorarioI.Value)
			End If

			If Filtro.HorarioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append(	"	P.HORARIO < @HorarioF ")
                oCmd.Parameters.AddWithValue("@HorarioF", Filtro.HorarioF.Value)
			End If

			' A blank Referencia means no condition here, unlike CarregaAK1, where a blank value
			' means REFERENCIA IS NULL.
			If Not String.IsNullOrWhiteSpace(Filtro.Referencia) Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

				sb.Append(	"	P.REFERENCIA = @Referencia ")
				oCmd.Parameters.AddWithValue("@Referencia", Filtro.Referencia)
			End If

			If Filtro.Tipo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

				sb.Append(	"	P.TIPO = @Tipo ")
				oCmd.Parameters.AddWithValue("@Tipo", Filtro.Tipo.Value)
			End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the column list shared by every read. It ends after FROM with a trailing space so
    ''' callers can append WHERE directly, and the alias P is what the conditions in MontaFiltros
    ''' refer to.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sql As New StringBuilder

        sql.Append("SELECT ")
        sql.Append(	"	P.COD_TORVILIA_INCIDENTE ")
        sql.Append(	"	,P.EMAIL_ENVIADO ")
        sql.Append(	"	,P.HORARIO ")
        sql.Append(	"	,P.OBSERVACOES ")
        sql.Append(	"	,P.OCORRENCIAS ")
        sql.Append(	"	,P.REFERENCIA ")
        sql.Append(	"	,P.TIPO ")
        sql.Append("FROM	TORVILIA_INCIDENTES P ")

        Return sql.ToString
    End Function

    ''' <summary>
    ''' Reads columns by name, so their order in SqlSelect does not matter. NULL becomes Nothing for
    ''' the code, date and number fields and String.Empty for OBSERVACOES and REFERENCIA, so those
    ''' two text fields read back are never Nothing.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTorviliaIncidente)
        If oDR.Item( "COD_TORVILIA_INCIDENTE") IsNot DBNull.Value Then
            obj._CodTorviliaIncidente = CType(oDR.Item( "COD_TORVILIA_INCIDENTE"), Int32)
        Else
            obj._CodTorviliaIncidente = Nothing
        End If

        If oDR.Item( "EMAIL_ENVIADO") IsNot DBNull.Value Then
            obj._EmailEnviado = CType(oDR.Item( "EMAIL_ENVIADO"), DateTime)
        Else
            obj._EmailEnviado = Nothing
        End If

        If oDR.Item( "HORARIO") IsNot DBNull.Value Then
            obj._Horario = CType(oDR.Item( "HORARIO"), DateTime)
        Else
            obj._Horario = Nothing
        End If

        If oDR.Item( "OBSERVACOES") IsNot DBNull.Value Then
            obj._Observacoes = CType(oDR.Item( "OBSERVACOES"), String)
        Else
            obj._Observacoes = String.Empty
        End If

        If oDR.Item( "OCORRENCIAS") IsNot DBNull.Value Then
            obj._Ocorrencias = CType(oDR.Item( "OCORRENCIAS"), Int32)
        Else
            obj._Ocorrencias = Nothing
        End If

        If oDR.Item( "REFERENCIA") IsNot DBNull.Value Then
            obj._Referencia = CType(oDR.Item( "REFERENCIA"), String)
        Else
            obj._Referencia = String.Empty
        End If

        If oDR.Item( "TIPO") IsNot DBNull.Value Then
            obj._Tipo = CType(oDR.Item( "TIPO"), Int32)
        Else
            obj._Tipo = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Grava o objeto.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="Trans"></param>
	Public Shared Sub Salva(ByRef obj As BOTorviliaIncidente _
 , Optional Trans As Object = Nothing)
		' Inserts when obj has no code and updates otherwise, all inside one transaction. After an
		' insert, the generated code is written back into obj.
		Dim oConn As SqlConnection = Nothing
        Dim bTrans As Boolean
        Dim bInsert As Boolean
		Dim sql As StringBuilder
		Dim oErr As ApplicationException = Nothing

		If Trans Is Nothing Then
            bTrans = False
			Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), exp)
			End Try
		Else
            bTrans = True
            oConn = Trans.Connection
        End If

        Try
            ' A transaction is opened even for a single statement, so the insert and the identity
            ' read that follows run as one unit and commit or roll back together.
            If bTrans = False Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                sql = New StringBuilder

                With oCmd
                    If obj._CodTorviliaIncidente Is Nothing Then
                        bInsert = True
                        sql.Append("INSERT INTO TORVILIA_INCIDENTES( ")
                        sql.Append( "	EMAIL_ENVIADO ")
                        sql.Append( "	,HORARIO ")
                        sql.Append( "	,OBSERVACOES ")
                        sql.Append( "	,OCORRENCIAS ")
                        sql.Append( "	,REFERENCIA ")
                        sql.Append( "	,TIPO ")
                        sql.Append( ") VALUES ( ")
                        sql.Append( "	@EMAIL_ENVIADO ")
                        sql.Append( "	,@HORARIO ")
                        sql.Append( "	,@OBSERVACOES ")
                        sql.Append( "	,@OCORRENCIAS ")
                        sql.Append( "	,@REFERENCIA ")
                        sql.Append( "	,@TIPO ")
                        sql.Append( ") ")
                    Else
                        sql.Append("UPDATE TORVILIA_INCIDENTES SET ")
                        sql.Append( "	EMAIL_ENVIADO = @EMAIL_ENVIADO ")
                        sql.Append( "	,HORARIO = @HORARIO ")
                        sql.Append( "	,OBSERVACOES = @OBSERVACOES ")
                        sql.Append( "	,OCORRENCIAS = @OCORRENCIAS ")
                        sql.Append( "	,REFERENCIA = @REFERENCIA ")
                        sql.Append( "	,TIPO = @TIPO ")
                        sql.Append( "WHERE	COD_TORVILIA_INCIDENTE = @COD_TORVILIA_INCIDENTE ")
                    End If

                    ' @COD_TORVILIA_INCIDENTE is added only when a code exists. The UPDATE needs
                    ' it in its WHERE clause and the INSERT text does not use it.
                    ParametrosSqlCommand(oCmd, obj)

                    .CommandText = sql.ToString
                    ' No affected row means the UPDATE found no row with that code. Only a
                    ' transaction opened here is rolled back, and Exit Try skips the commit. The
                    ' stored error is thrown after the Finally block runs.
                    If .ExecuteNonQuery() = 0 Then
                        oErr = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTORVILIA_INCIDENTESSingular")))

						If bTrans = False Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If

						Exit Try
					End If

                    If bInsert Then
                        ' Parameters are cleared because the identity query takes none. @@IDENTITY
                        ' is read on the same connection and transaction, so it returns the last
                        ' identity value created in that session, which is converted with CInt.
                        .Parameters.Clear()

                        .CommandText = "SELECT @@IDENTITY"
                        obj._CodTorviliaIncidente = CInt(.ExecuteScalar)
                    End If
				End With
			End Using

			If bTrans = False Then
				Trans.Commit
				Trans.Dispose
				Trans = Nothing
			End If
        Catch sqlExp As SqlClient.SqlException
            ' Duplicate-key errors get a message naming the TIPO column as the field that cannot
            ' repeat. Any other SQL error gets the generic save message, with the original
            ' exception kept as the inner one.
            If sqlExp.Number = SQL_CHAVE_DUPLICADA Or sqlExp.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oErr = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabTORVILIA_INCIDENTESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTorviliaIncidentesColTIPO"))), sqlExp)
            Else
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), sqlExp)
            End If

            ' Only a transaction opened by this method is rolled back; a caller's transaction is
            ' left for the caller to end. The Connection test skips Rollback when the transaction
            ' has already been ended on the server side.
            If bTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErr
        Catch Exp As Exception
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), Exp)

            If bTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oErr
        Finally
            ' After a failed insert the code is set back to Nothing, so calling Salva again
            ' inserts the row instead of updating one that was never committed.
            If bInsert AndAlso oErr IsNot Nothing Then obj._CodTorviliaIncidente = Nothing
            If bTrans = False Then
                DBControl.ReleaseDBConnection(oConn)
            End If
		End Try

        ' This point is reached with an error only on the zero-rows path, where Exit Try left oErr
        ' set. The Catch blocks throw before it.
        If Not oErr Is Nothing Then
            Throw oErr
        End If
    End Sub
    ''' <summary>
    ''' Remove o objeto.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="Trans"></param>
	Public Shared Sub Remove(ByRef obj As BOTorviliaIncidente _
 , Optional Trans As Object = Nothing)
		' Deletes the row carrying obj's code, inside a transaction opened here when the caller
		' passes none. obj must hold a code: reading .Value on Nothing throws, and that exception
		' is reported through the generic removal message.
		Dim oConn As SqlConnection = Nothing
        Dim bTrans As Boolean
		Dim sql As StringBuilder
        Dim oErr As ApplicationException = Nothing
        If Trans Is Nothing Then
            bTrans = False
			Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
			Catch exp As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), exp)
			End Try
		Else
            bTrans = True
			oConn = Trans.Connection
		End If

        Try
            If bTrans = False Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                With oCmd
                    sql = New StringBuilder

                    sql.Append("DELETE FROM TORVILIA_INCIDENTES ")
                    sql.Append("WHERE	COD_TORVILIA_INCIDENTE = @COD_TORVILIA_INCIDENTE ")
                    .Parameters.AddWithValue("@COD_TORVILIA_INCIDENTE", obj._CodTorviliaIncidente.Value)

                    .CommandText = sql.ToString
                    .ExecuteNonQuery()
                End With
			End Using

			If bTrans = False Then
				Trans.Commit
				Trans.Dispose
				Trans = Nothing
			End If
        Catch sqlExp As SqlClient.SqlException
            ' A dependency error from the server gets its own message. In both Catch blocks the
            ' error is stored and thrown only after the connection has been released below.
            If sqlExp.Number = SQL_POSSUI_DEPENDENCIAS Then
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), sqlExp)
            Else
                oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), sqlExp)
            End If

            If bTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch Exp As Exception
            oErr = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"), ML.Valor("TabTORVILIA_INCIDENTESSingular")), Exp)

            If bTrans = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If bTrans = False Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oErr Is Nothing Then
            Throw oErr
        End If
	End Sub

    ''' <summary>
    ''' Binds every column of the row. A missing value is sent as DBNull with an explicit SqlDbType,
    ''' and a null, empty or whitespace string is also stored as NULL, so a whitespace-only
    ''' Observacoes is saved as NULL and read back as String.Empty.
    ''' </summary>
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, obj As BOTorviliaIncidente)
        With oCmd
            If Not obj._CodTorviliaIncidente Is Nothing Then
                .Parameters.AddWithValue("@COD_TORVILIA_INCIDENTE", obj._CodTorviliaIncidente.Value)
            End If

            If Not obj._EmailEnviado Is Nothing Then
                .Parameters.AddWithValue("@EMAIL_ENVIADO", obj._EmailEnviado)
            Else
                .Parameters.Add("@EMAIL_ENVIADO", SqlDbType.DateTime)
                .Parameters("@EMAIL_ENVIADO").Value = DBNull.Value
            End If

            If Not obj._Horario Is Nothing Then
                .Parameters.AddWithValue("@HORARIO", obj._Horario)
            Else
                .Parameters.Add("@HORARIO", SqlDbType.DateTime)
                .Parameters("@HORARIO").Value = DBNull.Value
            End If

            If Not String.IsNullOrWhiteSpace(obj._Observacoes) Then
                .Parameters.AddWithValue("@OBSERVACOES", obj._Observacoes)
            Else
                .Parameters.Add("@OBSERVACOES", SqlDbType.VarChar)
                .Parameters("@OBSERVACOES").Value = DBNull.Value
            End If

            If Not obj._Ocorrencias Is Nothing Then
                .Parameters.AddWithValue("@OCORRENCIAS", obj._Ocorrencias)
            Else
                .Parameters.Add("@OCORRENCIAS", SqlDbType.Int)
                .Parameters("@OCORRENCIAS").Value = DBNull.Value
            End If

            If Not String.IsNullOrWhiteSpace(obj._Referencia) Then
                .Parameters.AddWithValue("@REFERENCIA", obj._Referencia)
            Else
                .Parameters.Add("@REFERENCIA", SqlDbType.VarChar)
                .Parameters("@REFERENCIA").Value = DBNull.Value
            End If

            If Not obj._Tipo Is Nothing Then
                .Parameters.AddWithValue("@TIPO", obj._Tipo)
            Else
                .Parameters.Add("@TIPO", SqlDbType.Int)
                .Parameters("@TIPO").Value = DBNull.Value
            End If

        End With
    End Sub

End Class
End Namespace
