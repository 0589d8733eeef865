' Reads and writes rows of the ALERTAS_CERCA_COMENTARIOS table and copies them to and from
' BOAlertaCercaComentario objects through shared methods. Every method uses the same pattern. With
' no Trans it opens its own connection from DBControl (chosen by obj.CurrentDB or UseDB) and
' releases it at the end. With a Trans it borrows that transaction's connection and leaves it
' open. Reads start from SqlSelect, add conditions through MontaFiltros or fixed keys, and map
' each row with CarregaDR. Failures are held in a local ApplicationException until cleanup has
' run, and only then thrown.
Option Strict Off
Option Explicit On
Imports SyleNia
Imports SAPHPBO

Public Class DBAlertaCercaComentario
    Friend BOAlertaCercaComentario As Object

	''' <summary>
	''' Loads the row whose COD_ACC equals CodAcc into obj and returns True, or returns False and
	''' leaves obj untouched when no row matches. With no Trans, obj must not be Nothing, because
	''' its CurrentDB picks the database.
	''' </summary>
	Public Shared Function Carrega(ByRef obj As BOAlertaCercaComentario, ByVal CodAcc As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim oException As ApplicationException = Nothing
		Dim oDr As SqlClient.SqlDataReader = Nothing
		Dim bAchou As Boolean = False
		
		' A connection failure is thrown at once, since nothing has been acquired yet that would
		' need releasing.
		If Trans Is Nothing Then 
			Try
				oCn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")), ex)
			End Try
		Else
			' Trans is late bound under Option Strict Off, so any object with a Connection works
			' here; a borrowed connection is never released by this method.
			oCn = Trans.Connection
		End If
		
		Try
			sSQL = New System.Text.StringBuilder
			' SqlSelect ends with its FROM clause and a trailing space, so the WHERE appended next
			' joins it directly.
			sSQL.Append(SqlSelect)
			sSQL.Append("WHERE  COD_ACC = @COD_ACC ")
			Using oCommand As New SqlClient.SqlCommand(sSQL.ToString, oCn)
			    With oCommand
				    .Parameters.AddWithValue("@COD_ACC", CodAcc)
				
				    ' SqlClient refuses to run a command on a connection with a pending
				    ' transaction unless the command carries that transaction.
				    If Not (Trans Is Nothing) Then .Transaction = Trans
				    oDr = .ExecuteReader
				    ' Only the first row is read; COD_ACC is the single-row key that Salva and
				    ' Remove also use.
				    If oDr.Read Then
					    bAchou = True
					    CarregaDR(oDr, obj)
				    End If
				    oDr.Close()
			    End With
			End Using
		Catch ex As Exception
			' The reader can still be open here if Read or CarregaDR failed; the error is kept so
			' the connection release below runs before it is thrown.
			DBControl.FechaDataReader(oDr)
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")), ex)
		End Try
		
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCn)
		
		If Not (oException Is Nothing) Then Throw oException
			
		Return bAchou
	End Function
	
	''' <summary>
	''' Looks up a row by COD_AC, COD_USUARIO and DATAHORA together, the same three columns Salva
	''' names when it reports a duplicate. All three arguments must have values: reading .Value of
	''' an empty one throws inside the Try and surfaces as a load error. Returns True when found.
	''' </summary>
	Public Shared Function CarregaAK1(ByRef obj As BOAlertaCercaComentario, ByVal CodAc As Integer?, ByVal CodUsuario As Integer?, ByVal Datahora As DateTime?, Optional ByVal Trans As Object = Nothing)
		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sSQL As System.Text.StringBuilder
		Dim oException As ApplicationException = Nothing
		Dim oDr As SqlClient.SqlDataReader = Nothing
		Dim bAchou As Boolean = False
		
		If Trans Is Nothing Then 
			Try
				oCn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")), ex)
			End Try
		Else
			oCn = Trans.Connection
		End If
		
		Try
			Using oCommand As New SqlClient.SqlCommand
			    With oCommand
				    sSQL = New System.Text.StringBuilder
				    sSQL.Append(SqlSelect)
				
				    '	COD_AC
				    sSQL.Append("WHERE  COD_AC = @COD_AC ")
				    .Parameters.AddWithValue("@COD_AC", CodAc.Value)
				    '	COD_USUARIO
				    sSQL.Append("AND  COD_USUARIO = @COD_USUARIO ")
				    .Parameters.AddWithValue("@COD_USUARIO", CodUsuario.Value)
				    '	DATAHORA
				    sSQL.Append("AND  DATAHORA = @DATAHORA ")
				    ' DATAHORA is matched by equality, so the time part must equal the stored
				    ' value exactly.
				    .Parameters.AddWithValue("@DATAHORA", Datahora.Value)
				
				    .CommandText = sSQL.ToString
				    .Connection = oCn
				    If Not (Trans Is Nothing) Then .Transaction = Trans
				    oDr = .ExecuteReader
				    If oDr.Read Then
					    bAchou = True
					    CarregaDR(oDr, obj)
				    End If
				    oDr.Close()
				    oDr = Nothing
			    End With
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDr)
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDa"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")), ex)
		End Try
		
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCn)
		
		If Not (oException Is Nothing) Then Throw oException
    
		Return bAchou
	End Function
	
	''' <summary>
	''' Fills oList.Items with one ListItem per row, skipping rows whose COD_ACC equals the value of
	''' any item in oExceptionList. oList and oExceptionList are late bound and need an Items
	''' collection. The list is cleared only after the query has executed, so a failure before that
	''' point leaves its old items in place.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAlertaCercaComentario, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, _
                                             Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)

		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sSql As System.Text.StringBuilder
		Dim oException As ApplicationException = Nothing
		Dim oDr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
    
		If Trans Is Nothing Then 
			Try
				oCN = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")), ex)
			End Try
		Else
			oCN = Trans.Connection
		End If
		
		Try
            Using oCommand As New SqlClient.SqlCommand
                With oCommand
                    sSql = New System.Text.StringBuilder()
                    sSql.Append("SELECT	")
                    ' A zero or negative nMaxReg means no limit; for example 50 produces "SELECT
                    ' TOP 50 COD_ACC, ...".
                    If nMaxReg > 0 Then sSql.AppendFormat("TOP {0} ", nMaxReg.ToString())
                    ' The display text joins COD_AC, COD_USUARIO and DATAHORA with spaces, with
                    ' the date in style 120 form yyyy-mm-dd hh:mi:ss. A NULL part becomes an empty
                    ' string, so the separators stay: COD_AC 12 with a NULL user gives "12  "
                    ' followed by the date. VARCHAR(11) holds any Int, including -2147483648.
                    sSql.Append("COD_ACC, ISNULL(CAST(COD_AC AS VARCHAR(11)), '') + ' ' + ISNULL(CAST(COD_USUARIO AS VARCHAR(11)), '') + ' ' + ISNULL(CONVERT(VARCHAR(19), DATAHORA, 120), '') ")
                    ' The alias P is required because MontaFiltros writes P-qualified column
                    ' names.
                    sSql.Append("FROM	ALERTAS_CERCA_COMENTARIOS AS P ")

                    ' MontaFiltros sets bWhere once it has written WHERE, which tells the
                    ' exclusion clause below whether to start with WHERE or AND.
                    MontaFiltros(Filtro, sSql, oCommand, bWhere)

                    ' A Nothing or empty exception list adds no clause, so an empty NOT IN () is
                    ' never generated.
                    If (Not oExceptionList Is Nothing) AndAlso (oExceptionList.Items.Count > 0) Then
                        If Not bWhere Then
                            sSql.Append(" WHERE ")
                            bWhere = True
                        Else
                            sSql.Append(" AND ")
                        End If

                        sSql.Append(" COD_ACC NOT IN ( ")
                        Dim sbExceptions As New System.Text.StringBuilder
                        Dim nExcecao As Integer = 0
                        ' Each excluded value gets its own parameter. For example, three items
                        ' give "COD_ACC NOT IN ( @Excecao0,@Excecao1,@Excecao2 )". These names
                        ' never collide with the parameter names MontaFiltros uses.
                        For Each oItem As ListItem In oExceptionList.Items
                            If sbExceptions.Length > 0 Then sbExceptions.Append(",")
                            sbExceptions.Append("@Excecao" & nExcecao.ToString())
                            .Parameters.AddWithValue("@Excecao" & nExcecao.ToString(), oItem.Value)
                            nExcecao += 1
                        Next
                        sSql.Append(sbExceptions.ToString())
                        sSql.Append(" ) ")
                    End If

                    ' ORDER BY 2 sorts by the composed text column as a string, so a COD_AC of 10
                    ' sorts before 9.
                    sSql.Append("ORDER BY 2 ")

                    .CommandText = sSql.ToString
                    .Connection = oCN
                    If Not (Trans Is Nothing) Then .Transaction = Trans
                    oDr = .ExecuteReader
                    oList.Items.Clear()
                    Do While oDr.Read
                        ' ListItem takes the text first and the value second: column 1 is the
                        ' composed text and column 0 is COD_ACC.
                        oList.Items.Add(New ListItem(oDr.Item(1), oDr.Item(0)))
                    Loop
                    oDr.Close()
                    oDr = Nothing
                End With
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDr)
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaF"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSPlural")), ex)
        End Try
		
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCN)
		
		If Not (oException Is Nothing) Then Throw oException
	End Sub
	
	''' <summary>
	''' Returns every row matching Filtro as new objects, in whatever order the server returns them,
	''' or an empty array when nothing matches. A Nothing Filtro adds no conditions.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroAlertaCercaComentario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAlertaCercaComentario()
		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sSql As System.Text.StringBuilder
		Dim oException As ApplicationException = Nothing
		Dim oDr As SqlClient.SqlDataReader = Nothing
		Dim bWhere As Boolean = False
		Dim al As New ArrayList
		
		Dim oObj As BOAlertaCercaComentario
		
		If Trans Is Nothing Then 
			Try
				oCN = DBControl.GetDBConnection(UseDB)
			Catch ex As Exception
				Throw New ApplicationException("Alerta Cerca Comentário: Erro durante a conexão com o banco de dados. ", ex)
			End Try
		Else
			oCn = Trans.Connection
		End If
		
		Try
			Using oCommand As New SqlClient.SqlCommand
			    With oCommand
				    sSql = New System.Text.StringBuilder
				    sSql.Append(SqlSelect)
				
				    ' Replace rewrites every occurrence of "SELECT". SqlSelect contains that word
				    ' once, at the start, so only the leading keyword gains TOP n.
				    If nMaxReg > 0 Then sSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				
				    MontaFiltros(Filtro, sSql, oCommand, bWhere)
				
				    .CommandText = sSql.ToString
				    .Connection = oCn
				    If Not (Trans Is Nothing) Then .Transaction = Trans
				    oDr = .ExecuteReader
				    Do While oDr.Read
					    oObj = New BOAlertaCercaComentario
					    CarregaDR(oDr, oObj)
					    al.Add(oObj)
				    Loop
				    oDr.Close()
				    oDr = Nothing
			    End With
			End Using
		Catch ex As Exception
			DBControl.FechaDataReader(oDr)
			oException = New ApplicationException("Erro durante a carga do array de Alertas Cerca Comentário. ", ex)
		End Try
		
		If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCN)
		
		If Not (oException Is Nothing) Then Throw oException
		
		' ToArray with the element type yields a typed BOAlertaCercaComentario array rather than
		' an Object array.
		Return CType(al.ToArray(GetType(BOAlertaCercaComentario)), BOAlertaCercaComentario())
    
	End Function
    
    ''' <summary>
    ''' Loads the rows whose COD_AC is one of Chaves. A Nothing or empty list returns an empty array
    ''' without opening a connection.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Chaves As Generic.List(Of Integer), Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAlertaCercaComentario()
        If (Chaves Is Nothing) OrElse (Chaves.Count = 0) Then Return New BOAlertaCercaComentario() {}
        
        Dim oCn As SqlClient.SqlConnection = Nothing
        Dim sSql As System.Text.StringBuilder
        Dim oException As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
        Dim al As New ArrayList

        Dim oObj As BOAlertaCercaComentario

        If Trans Is Nothing Then
            Try
                oCN = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("Alerta Cerca Comentário: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oCn = Trans.Connection
        End If

        Try
            Using oCommand As New SqlClient.SqlCommand
                With oCommand
                    sSql = New System.Text.StringBuilder
                    sSql.Append(SqlSelect)

                    If nMaxReg > 0 Then sSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                    ' SqlSelect has no WHERE, so this opens the only condition.
                    sSql.Append(" WHERE COD_AC IN ( ")
                    Dim sbChaves As New System.Text.StringBuilder
                    For Each Chave As Integer In Chaves
                        ' Keys are Integers written into the text. For example, {3, 8} builds "3,
                        ' 8, ", and trimming the last two characters leaves "3, 8". The earlier
                        ' Count check ensures there is at least one key, so the trim never goes
                        ' negative.
                        sbChaves.Append(String.Format("{0}, ", Chave))
                    Next
                    Dim sIN As String = sbChaves.ToString
                    sIN = sIN.Substring(0, sIN.Length - 2)
                    sSql.Append(sIN)
                    sSql.Append(" ) ")

                    .CommandText = sSql.ToString
                    .Connection = oCn
                    If Not (Trans Is Nothing) Then .Transaction = Trans
                    oDr = .ExecuteReader
                    Do While oDr.Read
                        oObj = New BOAlertaCercaComentario
                        CarregaDR(oDr, oObj)
                        al.Add(oObj)
                    Loop
                    oDr.Close()
                    oDr = Nothing
                End With
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDr)
            oException = New ApplicationException("Erro durante a carga do array de Alertas Cerca Comentário. ", ex)
        End Try

        If Trans Is Nothing Then DBControl.ReleaseDBConnection(oCN)

        If Not (oException Is Nothing) Then Throw oException

        Return CType(al.ToArray(GetType(BOAlertaCercaComentario)), BOAlertaCercaComentario())

    End Function
	
	Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroAlertaCercaComentario, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
		If (Not Filtro Is Nothing) Then
			'	COD_AC
			If Filtro.CodAc.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				
				sb.Append("	P.COD_AC = @CodAc ")
				
				oCmd.Parameters.AddWithValue("@CodAc", Filtro.CodAc.Value)
			End If
			If Filtro.CodAcI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				
				sb.Append("	P.COD_AC >= @CodAcI ")
				
				oCmd.Parameters.AddWithValue("@CodAcI", Filtro.CodAcI.Value)
			End If
			If Filtro.CodAcF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				
				sb.Append("	P.COD_AC <= @CodAcF ")
				
				oCmd.Parameters.AddWithValue("@CodAcF", Filtro.CodAcF.Value)
			End If

			'	COD_ACC
			If Filtro.CodAcc.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				
				sb.Append("	P.COD_ACC = @CodAcc ")
				
				oCmd.Parameters.AddWithValue("@CodAcc", Filtro.CodAcc.Value)
			End If
			If Filtro.CodAccI.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				
				sb.Append("	P.COD_ACC >= @CodAccI ")
				
				oCmd.Parameters.AddWithValue("@CodAccI", Filtro.CodAccI.Value)
			End If
			If Filtro.CodAccF.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				
				sb.Append("	P.COD_ACC <= @CodAccF ")
				
				oCmd.Parameters.AddWithValue("@CodAccF", Filtro.CodAccF.Value)
			End If

			'	COD_USUARIO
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

			'	COMENTARIO
			If Filtro.Comentario <> String.Empty Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				
				sb.Append("	P.COMENTARIO LIKE @Comentario ")
				
				oCmd.Parameters.AddWithValue("@Comentario", Filtro.Comentario)
			End If
			
			'	DATAHORA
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
			
			If Filtro.Timestamp.HasValue Then
				If Not bWhere Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
            
				' Keeps rows whose stamp, cast to INT as in SqlSelect, is greater than
				' Filtro.Timestamp. The value is written into the text rather than passed as a
				' parameter.
				sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
			End If
		
		End If
	End Sub
	
	''' <summary>
	''' Builds the shared column list and FROM clause, aliased P, with no WHERE. CarregaDR reads
	''' exactly these column names, so the two must change together.
	''' </summary>
	Protected Shared Function SqlSelect() As String
		Dim sb As New System.Text.StringBuilder
		sb.Append("SELECT	COD_AC ")
		sb.Append("	,COD_ACC ")
		sb.Append("	,COD_USUARIO ")
		sb.Append("	,COMENTARIO ")
		sb.Append("	,DATAHORA ")
		' TSTAMP is cast to INT so it fits the object's Integer field. Salva compares it as
		' INT for its concurrency check.
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		
		sb.Append("FROM	ALERTAS_CERCA_COMENTARIOS P ")
		
		Return sb.ToString()
		
	End Function
	
	''' <summary>
	''' Copies the reader's current row into obj's fields by column name, so the reader must already
	''' be positioned on a row. NULL becomes Nothing for the nullable fields and String.Empty for
	''' COMENTARIO. Salva turns an empty comment back into NULL.
	''' </summary>
	Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOAlertaCercaComentario)
		
		If oDR.Item("COD_AC") IsNot DBNull.Value Then
			obj._CodAc = CType(oDR.Item("COD_AC"), Integer?)
		Else
			obj._CodAc = Nothing
		End If
		If oDR.Item("COD_ACC") IsNot DBNull.Value Then
			obj._CodAcc = CType(oDR.Item("COD_ACC"), Integer?)
		Else
			obj._CodAcc = Nothing
		End If
		If oDR.Item("COD_USUARIO") IsNot DBNull.Value Then
			obj._CodUsuario = CType(oDR.Item("COD_USUARIO"), Integer?)
		Else
			obj._CodUsuario = Nothing
		End If
		If oDR.Item("COMENTARIO") IsNot DBNull.Value Then
			obj._Comentario = CType(oDR.Item("COMENTARIO"), String)
		Else
			obj._Comentario = String.Empty
		End If
		If oDR.Item("DATAHORA") IsNot DBNull.Value Then
			obj._Datahora = CType(oDR.Item("DATAHORA"), DateTime?)
		Else
			obj._Datahora = Nothing
		End If

		If oDR.Item("TSTAMP") IsNot DBNull.Value Then
			obj._Tstamp = CType(oDR.Item("TSTAMP"), Integer?)
		Else
			obj._Tstamp = Nothing
		End If


    End Sub
    
	''' <summary>
	''' Writes obj to the table. With no COD_ACC it inserts and receives a new COD_ACC. With SaveAs
	''' and a COD_ACC it inserts a copy under that same COD_ACC. Otherwise it updates by COD_ACC,
	''' guarded by TSTAMP. When no row is affected, it raises a data-changed error.
	''' </summary>
	Public Shared Sub Salva(ByRef obj As BOAlertaCercaComentario, Optional ByVal Trans As Object = Nothing) 
		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sSql As System.Text.StringBuilder
		Dim oException As ApplicationException = Nothing
		Dim bInclusao As Boolean
		Dim bExternalTrans As Boolean
		
		If Trans Is Nothing Then 
			bExternalTrans = False
			Try
				oCN = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")), ex)
			End Try
		Else
			bExternalTrans = True
			oCN = Trans.Connection
		End If
		
		Try
			' The method's own transaction covers both the write and the read-backs of identity
			' and stamp.
			If Not bExternalTrans Then Trans = oCN.BeginTransaction()
			
			Using oCommand As New SqlClient.SqlCommand
			    With oCommand
				    .Connection = oCn
				    .Transaction = Trans
				    sSql = New System.Text.StringBuilder
                    ' This condition is true when COD_ACC is empty, or when SaveAs is set and
                    ' COD_ACC has a value. Only an object with a COD_ACC and SaveAs off takes the
                    ' UPDATE branch.
                    If (obj._CodAcc.HasValue = False) Or (obj.SaveAs = True And obj._CodAcc.HasValue <> Nothing) Then
					    bInclusao = True
					
					    sSql.Append("INSERT INTO ALERTAS_CERCA_COMENTARIOS( ")
					    sSql.Append("	COD_AC ")
					    sSql.Append("	,COD_USUARIO ")
					    sSql.Append("	,COMENTARIO ")
					    sSql.Append("	,DATAHORA ")
					    sSql.Append(") VALUES ( ")
					    sSql.Append("	@COD_AC ")
					    sSql.Append("	,@COD_USUARIO ")
					    sSql.Append("	,@COMENTARIO ")
					    sSql.Append("	,@DATAHORA ")
					    sSql.Append(") ")
					
					    If obj.SaveAs AndAlso obj._CodAcc.HasValue Then   ' Se for para salvar como outro...
						    bInclusao = False ' Nao eh para obter novo id...
						    ' SaveAs with a COD_ACC keeps the caller's COD_ACC, so the id joins both
						    ' the column list and the VALUES list. ",DATAHORA" cannot match ",@DATAHORA",
						    ' so each Replace touches one list only. bInclusao is False here, so no
						    ' identity is read back. With no COD_ACC SaveAs stays a plain insert.
						    sSql.Replace(",DATAHORA", ",DATAHORA ,COD_ACC ")
						    sSql.Replace(",@DATAHORA", ",@DATAHORA ,@COD_ACC ")
					    End If
				    Else
					    sSql.Append("UPDATE ALERTAS_CERCA_COMENTARIOS SET ")
					
					    sSql.Append("	COD_AC = @COD_AC ")
					    sSql.Append("	,COD_USUARIO = @COD_USUARIO ")
					    sSql.Append("	,COMENTARIO = @COMENTARIO ")
					    sSql.Append("	,DATAHORA = @DATAHORA ")
					
					    sSql.Append("WHERE	COD_ACC = @COD_ACC ")
					    .Parameters.AddWithValue("@COD_ACC", obj._CodAcc.Value)
					
                        ' Optimistic concurrency: TSTAMP was read as an INT (see SqlSelect) and is
                        ' compared with the row's stamp cast to INT here. If another writer changed the row, or the
                        ' row is gone, no row matches and the zero-row check below reports the
                        ' data as changed.
                        sSql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

                    End If
				
				    ' This only adds @COD_ACC for the SaveAs insert; the UPDATE branch adds its
				    ' own copy, and the two cases never overlap.
				    If (obj.SaveAs) AndAlso (obj._CodAcc.HasValue = True) Then
					    .Parameters.AddWithValue("@COD_ACC", obj._CodAcc.Value)
				    End If
				
				    ' Every field's parameter is always added, because both statements reference
				    ' all four. An empty field is sent as DBNull with an explicit SQL type.
				    If obj._CodAc.HasValue Then
					    .Parameters.AddWithValue("@COD_AC", obj._CodAc.Value)
				    Else
					    .Parameters.Add("@COD_AC", SqlDbType.Int)
					    .Parameters.Item("@COD_AC").Value = DBNull.Value
				    End If
				
				    If obj._CodUsuario.HasValue Then
					    .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
				    Else
					    .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
					    .Parameters.Item("@COD_USUARIO").Value = DBNull.Value
				    End If
				
				    ' An empty comment is stored as NULL, matching how CarregaDR maps NULL to
				    ' String.Empty.
				    If obj._Comentario <> String.Empty Then
					    .Parameters.AddWithValue("@COMENTARIO", obj._Comentario)
				    Else
					    .Parameters.Add("@COMENTARIO", SqlDbType.VarChar)
					    .Parameters.Item("@COMENTARIO").Value = DBNull.Value
				    End If
				
				    If obj._Datahora.HasValue Then
					    .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
				    Else
					    .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
					    .Parameters.Item("@DATAHORA").Value = DBNull.Value
				    End If

				    .CommandText = sSql.ToString
				
				    ' For an UPDATE, zero rows means the key or the stamp no longer matches. The
				    ' method's own transaction is rolled back, and Exit Try skips the commit. The
				    ' error is then thrown after Finally releases the connection. With an external
				    ' Trans, the caller decides whether to roll back.
				    If .ExecuteNonQuery = 0 Then
                        oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoF"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")))
					    If Not bExternalTrans Then
						    Trans.Rollback()
						    Trans.Dispose()
						    Trans = Nothing
					    End If
					    Exit Try
				    End If
				    If bInclusao Then
					    oCommand.Parameters.Clear()
					    ' Reads back the identity value generated on this connection, which
					    ' becomes obj's new COD_ACC.
					    oCommand.CommandText = "SELECT @@IDENTITY"
					    obj._CodAcc = CType(oCommand.ExecuteScalar, Integer)
				    End If
				    ' The stored TSTAMP is read back in its INT form, so the next update of this
				    ' object compares against the current value. A SaveAs copy keeps its source's stamp.
				    If Not obj.SaveAs Then
					    oCommand.Parameters.Clear()
					    oCommand.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM ALERTAS_CERCA_COMENTARIOS WHERE COD_ACC = @COD_ACC"
					    oCommand.Parameters.AddWithValue("@COD_ACC", obj._CodAcc.Value)
					    obj._Tstamp = CInt(oCommand.ExecuteScalar())
				    End If
			    End With
            End Using
			
			If Not bExternalTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch oExc As SqlClient.SqlException
			' A duplicate-key error is reported with a message naming COD_AC, COD_USUARIO and
			' DATAHORA as the columns that cannot repeat. The numbers are compared against the
			' SQL_CHAVE_DUPLICADA and SQL_CHAVE_INDICE_DUPLICADA constants.
			If (oExc.Number = SQL_CHAVE_DUPLICADA) Or (oExc.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
                oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoF"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular"), _
                    String.Format("{0} {1},{2},{3}.",
                                      TeldeRex.ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                                      TeldeRex.ML.Valor("frmAlertasCercasComentariosColCOD_AC"), _
                                      TeldeRex.ML.Valor("frmAlertasCercasComentariosColCOD_USUARIO"), _
                                      TeldeRex.ML.Valor("frmAlertasCercasComentariosColDATAHORA"))), oExc)
			Else
                oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDa"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")), oExc)
			End If
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				' The Connection check skips Rollback when the server has already ended the
				' transaction, which leaves the transaction's Connection set to Nothing.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			' Throwing from a Catch still runs Finally first, so obj is reset and the connection
			' released before the caller sees the error.
			Throw oException
		Catch ex As Exception
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDa"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")), ex)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw oException
		Finally
			' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
			If bInclusao AndAlso oException IsNot Nothing Then obj._CodAcc = Nothing : obj._Tstamp = Nothing
			If Not bExternalTrans Then DBControl.ReleaseDBConnection(oCn)
		End Try
		
		If Not (oException Is Nothing) Then Throw oException
	End Sub

	''' <summary>
	''' Deletes the row whose COD_ACC equals obj's. An empty COD_ACC throws on .Value inside the Try
	''' and surfaces as a removal error. The affected-row count is not checked, so deleting a row
	''' that is already gone succeeds silently. obj's fields are left unchanged.
	''' </summary>
	Public Shared Sub Remove(ByRef obj As BOAlertaCercaComentario, Optional ByVal Trans As Object = Nothing) 
		Dim oCn As SqlClient.SqlConnection = Nothing
		Dim sSql As System.Text.StringBuilder
		Dim oException As ApplicationException = Nothing
		Dim bExternalTrans As Boolean
		
		If Trans Is Nothing Then 
			bExternalTrans = False
			Try
				oCN = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")), ex)
			End Try
		Else
			bExternalTrans = True
			oCN = Trans.Connection
		End If
		
		Try
			If Not bExternalTrans Then Trans = oCN.BeginTransaction()
			
			Using oCommand As New SqlClient.SqlCommand
			    With oCommand
				    .Connection = oCn
				    .Transaction = Trans
				    sSql = New System.Text.StringBuilder
				
				    sSql.Append("DELETE FROM ALERTAS_CERCA_COMENTARIOS ")
				    sSql.Append("WHERE	COD_ACC = @COD_ACC ")
				    .Parameters.AddWithValue("@COD_ACC", obj._CodAcc.Value)
				    .CommandText = sSql.ToString
				
				    ' Only the own transaction is committed; with an external Trans, the delete
				    ' stays pending until the caller commits.
				    .ExecuteNonQuery()
			    End With
            End Using
			
			If Not bExternalTrans Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch oExc As SqlClient.SqlException
			' A delete refused because other rows reference this one gets the dependency message;
			' every other SQL error gets the generic removal message.
			If oExc.Number = SQL_POSSUI_DEPENDENCIAS Then
                oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaF"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")), oExc)
			Else
                oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")), oExc)
			End If
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
            oException = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDa"), TeldeRex.ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular")), ex)
			If Not bExternalTrans AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		
		' The connection is released after any rollback and before the stored error is thrown.
		If Not bExternalTrans Then DBControl.ReleaseDBConnection(oCn)
		
		If Not (oException Is Nothing) Then Throw oException
    End Sub
    
End Class
