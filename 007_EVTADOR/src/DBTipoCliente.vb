' Reads and writes rows of the TIPOS_CLIENTES table for BOTipoCliente objects, and mirrors each
' save and delete into a same-named table in a history database. The loaders start from SqlSelect
' or their own column list, let MontaFiltros append WHERE/AND conditions and parameters from a
' FiltroTipoCliente, and map rows into objects through CarregaDR or into list items. Each public
' method takes an optional late-bound Trans. When Trans is given, the caller's connection and
' transaction are used and are never released or committed here. When it is absent, the method
' gets a connection from DBControl and releases it before returning, and Salva and Remove also
' open and commit their own transaction. Failures are wrapped in ApplicationException with
' localized text from ML.Valor.
Imports System.Web
Imports System.Text
Imports SyleNia
Imports TeldeRex

''' <summary>
''' All methods are Shared. Row state lives in the BOTipoCliente passed in, whose underscore fields
''' are read and written directly.
''' </summary>
Public Class DBTipoCliente

#Region " Implementação "

	Friend BOTipoCliente As Object

#Region " Carrega "

	''' <summary>
	''' Fills obj from the row whose COD_TIPO_CL equals CodTipoCl and returns True; if no row
	''' matches, obj is left untouched and the result is False. Without Trans, the connection comes
	''' from obj.CurrentDB, so obj must be non-null. With Trans, Trans.Connection is used and the
	''' command is enlisted in Trans, which is expected to be a SqlTransaction.
	''' </summary>
	Public Shared Function Carrega( _
          ByRef obj As BOTipoCliente, _
          ByVal CodTipoCl As Integer, _
					Optional ByVal Trans As Object = Nothing) As Boolean

		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
		Dim bFound As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection( _
					obj.CurrentDB)
			Catch ex As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If

		' Query errors are only recorded in oAppEx, so the connection release below still runs
		' before the error is thrown.
		Try
			sSQL = New StringBuilder()
			sSQL.Append(SqlSelect)
			sSQL.Append("WHERE  COD_TIPO_CL = @COD_TIPO_CL ")

			Using oCmd As New SqlClient.SqlCommand(sSQL.ToString, oConn)

				oCmd.Parameters.AddWithValue("@COD_TIPO_CL", CodTipoCl)
				If (Trans IsNot Nothing) Then oCmd.Transaction = Trans
				oDr = oCmd.ExecuteReader

				' Only the first returned row is mapped; any further rows would be ignored.
				If oDr.Read Then
					bFound = True
					CarregaDR(oDr, _
						obj)
				End If

				oDr.Close()

			End Using

		Catch ex As Exception
			' The reader may still be open when ExecuteReader or CarregaDR fails, so it is passed
			' to DBControl.FechaDataReader first. oDr is still Nothing if the failure came before
			' ExecuteReader.
			DBControl.FechaDataReader(oDr)
            oAppEx = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
		End Try

		' Only a connection obtained here is released; a caller's transaction connection stays
		' open for its later commands.
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oAppEx Is Nothing Then Throw oAppEx

		Return bFound


	End Function


	''' <summary>
	''' Loads by NOME and returns whether a row was found. Without Trans it reads
	''' obj.CurrentDB.
	''' </summary>
	Public Shared Function CarregaAK1( _
          ByRef obj As BOTipoCliente, _
          ByVal Nome As String, _
          Optional ByVal Trans As Object = Nothing)

		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
		Dim bFound As Boolean = False

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
			End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlClient.SqlCommand

				sSQL = New StringBuilder()
				sSQL.Append(SqlSelect)
				' NOME is matched by equality, unlike the LIKE used in MontaFiltros; if several
				' rows share the name, only the first one read fills obj.
				sSQL.Append("WHERE  NOME = @NOME ")

				oCmd.Parameters.AddWithValue("@NOME", Nome)
				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If (Trans IsNot Nothing) Then oCmd.Transaction = Trans

				oDr = oCmd.ExecuteReader
				If oDr.Read Then
					bFound = True
					CarregaDR(oDr, _
						obj)
				End If

				oDr.Close()
				oDr = Nothing
			End Using

		Catch ex As Exception
			DBControl.FechaDataReader(oDr)
            oAppEx = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oAppEx Is Nothing Then Throw oAppEx

		Return bFound

	End Function

    ''' <summary>
    ''' Replaces the contents of oList.Items with one item per type, sorted by name. With restricao
    ''' False, only types linked to CodSolicitante through SOLICITANTES_TIPOS_CLIENTES are listed;
    ''' with restricao True, every type qualifies and CodSolicitante is not used. Filtro narrows
    ''' either set, and without Trans the method always reads eDatabases.Producao.
    ''' </summary>
    Public Shared Sub CarregalistaComOuSemSolicitantes(
          ByVal oList As Object,
          ByVal CodSolicitante As Int32?,
          ByVal Filtro As FiltroTipoCliente,
          ByVal restricao As Boolean,
          Optional ByVal nMaxReg As Integer = 0,
          Optional ByVal Trans As Object = Nothing)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
        Dim bFound As Boolean = False

        If (Trans Is Nothing) Then
            Try
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand

                sSQL = New StringBuilder()
                sSQL.Append("select	")
                ' Example: nMaxReg 20 gives "select top 20 P.cod_tipo_cl ,P.nome ..."; zero or a
                ' negative value leaves the count unlimited.
                If (nMaxReg > 0) Then
                    sSQL.AppendFormat("top {0} ", nMaxReg.ToString)
                End If
                sSQL.Append("P.cod_tipo_cl ")
                sSQL.Append(",P.nome ")
                sSQL.Append("from	tipos_clientes P ")
                If (restricao = False) Then
                    sSQL.Append(" join solicitantes_tipos_clientes stc ")
                    sSQL.Append(" on P.cod_tipo_cl = stc.cod_tipo_cl ")
                    sSQL.Append(" WHERE stc.COD_SOLICITANTE = @COD_SOLICITANTE ")
                    ' The join has already written WHERE, so bFound tells MontaFiltros to continue
                    ' with AND rather than open a second WHERE.
                    bFound = True
                End If
                If (Filtro IsNot Nothing) Then
                    MontaFiltros(Filtro, _
                      sSQL, oCmd, bFound)
                End If
                If (restricao = False) Then oCmd.Parameters.AddWithValue("@COD_SOLICITANTE ", CodSolicitante)
                ' Sorts by the second selected column, the name. TOP applies after this ordering,
                ' so a capped list holds the first names alphabetically.
                sSQL.Append("ORDER BY 2 ")

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If (Trans IsNot Nothing) Then oCmd.Transaction = Trans

                oDr = oCmd.ExecuteReader
                ' The list is cleared only after the query has run, so a failed query leaves its
                ' previous items in place.
                oList.Items.Clear()
                Do While (oDr.Read)
                    ' Each item is built from column 1 (NOME) first and column 0 (COD_TIPO_CL,
                    ' converted to String) second.
                    oList.Items.Add( _
                        New ListItem( _
                            CType(oDr.Item(1), String), _
                            CType(oDr.Item(0), String)))

                Loop

                oDr.Close()
                oDr = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDr)
            oAppEx = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
        End Try

        If (Trans Is Nothing) Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oAppEx Is Nothing Then Throw oAppEx

    End Sub

    ''' <summary>
    ''' Fills oList with the types matching Filtro, sorted by name, and leaves out every code held
    ''' in oExceptionList. Each exception item's Value is sent as a parameter, so the list is
    ''' expected to hold SyleNia.ListItem entries whose values are type codes. A Nothing or empty
    ''' exception list adds no exclusion. Without Trans, the method reads UseDB.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao( _
              ByVal oList As Object, _
              ByVal Filtro As FiltroTipoCliente, _
              ByVal oExceptionList As Object, _
              Optional ByVal nMaxReg As Integer = 0, _
              Optional ByVal Trans As Object = Nothing, _
            Optional ByVal UseDB As eDatabases = eDatabases.Producao)

        Dim oConn As SqlClient.SqlConnection = Nothing
        Dim sSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException( _
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlClient.SqlCommand
                sSQL = New StringBuilder()
                sSQL.Append("SELECT	")
                If (0 < nMaxReg) Then
                    sSQL.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                sSQL.Append("COD_TIPO_CL, NOME ")
                sSQL.Append("FROM	TIPOS_CLIENTES AS P ")

                'Adicionar os filtros.
                MontaFiltros(Filtro, sSQL, oCmd, bWhere)

                If Not (oExceptionList Is Nothing) AndAlso (oExceptionList.Items.Count > 0) Then
                    If Not (bWhere) Then
                        sSQL.Append(" WHERE ")
                        bWhere = True
                    Else
                        sSQL.Append(" AND ")
                    End If
                    ' Example: three exception items produce "COD_TIPO_CL NOT IN (
                    ' @Excecao0,@Excecao1,@Excecao2 )", with each parameter bound to the matching
                    ' item's Value.
                    sSQL.Append(" COD_TIPO_CL NOT IN ( ")

                    Dim sIDs As New StringBuilder
                    Dim nIdx As Integer = 0
                    For Each li As SyleNia.ListItem In oExceptionList.Items
                        If sIDs.Length > 0 Then sIDs.Append(",")

                        sIDs.Append("@Excecao" & nIdx.ToString)
                        oCmd.Parameters.AddWithValue("@Excecao" & nIdx.ToString, li.Value)
                        nIdx += 1
                    Next

                    sSQL.Append(sIDs.ToString)
                    sSQL.Append(" ) ")
                End If

                sSQL.Append("ORDER BY 2 ")

                oCmd.CommandText = sSQL.ToString
                oCmd.Connection = oConn
                If (Trans IsNot Nothing) Then oCmd.Transaction = Trans

                oDr = oCmd.ExecuteReader
                oList.Items.Clear()
                Do While (oDr.Read)
                    ' Column 1 goes through ToString, so a NULL name becomes an empty string
                    ' instead of failing a String cast.
                    oList.Items.Add( _
                        New ListItem( _
                            oDr.Item(1).ToString, _
                            CType(oDr.Item(0), String)))

                Loop

                oDr.Close()
                oDr = Nothing
            End Using

        Catch ex As Exception
            DBControl.FechaDataReader(oDr)
            oAppEx = New ApplicationException( _
                String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabTIPOS_CLIENTESPlural")), ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oAppEx Is Nothing Then Throw oAppEx

    End Sub

	''' <summary>
	''' Returns one fully mapped BOTipoCliente per row matching Filtro; no rows gives a zero-length
	''' array, not Nothing. No ORDER BY is added, so the result order, and which rows a TOP cap
	''' keeps, is whatever the server returns.
	''' </summary>
	Public Shared Function CarregaArray( _
          ByVal Filtro As FiltroTipoCliente, _
          Optional ByVal nMaxReg As Integer = 0, _
          Optional ByVal Trans As Object = Nothing, _
          Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTipoCliente()

		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim oDr As SqlClient.SqlDataReader = Nothing
		Dim bFound As Boolean = False
		Dim oArr As New ArrayList
		Dim obj As BOTipoCliente

		If Trans Is Nothing Then
			Try
				oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException("Tipo Cliente: Erro durante a conexão com o banco de dados. ", ex)
            End Try
		Else
			oConn = Trans.Connection
		End If

		Try
			Using oCmd As New SqlClient.SqlCommand

				sSQL = New StringBuilder()
				sSQL.Append(SqlSelect)

				If (0 < nMaxReg) Then
					' This must run before MontaFiltros. Replace rewrites every "SELECT" in the
					' builder, and the CodSolicitante filter appends an EXISTS ( SELECT 1 ... )
					' subquery that would otherwise also get TOP. Example: nMaxReg 10 turns
					' "SELECT COD_TIPO_CL ..." into "SELECT TOP 10 COD_TIPO_CL ...".
					sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
				End If

				MontaFiltros(Filtro, _
				  sSQL, oCmd, bFound)

				oCmd.CommandText = sSQL.ToString
				oCmd.Connection = oConn
				If (Trans IsNot Nothing) Then oCmd.Transaction = Trans

				oDr = oCmd.ExecuteReader
				Do While (oDr.Read)
					' A new object per row, because CarregaDR overwrites the fields of whatever
					' object it receives.
					obj = New BOTipoCliente()
					CarregaDR(oDr, _
						obj)
					oArr.Add(obj)

				Loop

				oDr.Close()
				oDr = Nothing
			End Using

		Catch ex As Exception
            DBControl.FechaDataReader(oDr)
            oAppEx = New ApplicationException( _
                "Erro durante a carga do array de Tipo de Cliente. ", ex)
		End Try

		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(oConn)
		End If

		If Not oAppEx Is Nothing Then Throw oAppEx

		Return CType(oArr.ToArray(GetType(BOTipoCliente)), BOTipoCliente())

	End Function


	''' <summary>
	''' Appends one condition per set criterion of Filtro to sb and binds its value as a parameter
	''' on oCmd. bWhere is carried in and out: the first condition written while it is False opens
	''' with WHERE and sets it, and later conditions open with AND. Callers that have already
	''' written a WHERE therefore pass True. Columns are qualified with the alias P, which every
	''' calling query defines. A Nothing Filtro, or one with nothing set, adds no text.
	''' </summary>
	Protected Shared Sub MontaFiltros( _
	  ByVal Filtro As FiltroTipoCliente, _
	  ByRef sb As StringBuilder, _
	  ByRef oCmd As SqlClient.SqlCommand, _
	  ByRef bWhere As Boolean)


		If Not (Filtro Is Nothing) Then
			' Example: with bWhere False, CodTipoClI 5 and CodTipoClF 9 produce " WHERE
			' P.COD_TIPO_CL >= @CodTipoClI AND P.COD_TIPO_CL <= @CodTipoClF", an inclusive range
			' from 5 to 9.
			If (Filtro.CodTipoCl.HasValue) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_TIPO_CL = @CodTipoCl ")
				oCmd.Parameters.AddWithValue("@CodTipoCl", Filtro.CodTipoCl.Value)
			End If
			If (Filtro.CodTipoClI.HasValue) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_TIPO_CL >= @CodTipoClI ")
				oCmd.Parameters.AddWithValue("@CodTipoClI", Filtro.CodTipoClI.Value)
			End If
			If (Filtro.CodTipoClF.HasValue) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.COD_TIPO_CL <= @CodTipoClF ")
				oCmd.Parameters.AddWithValue("@CodTipoClF", Filtro.CodTipoClF.Value)
			End If
			If (Filtro.HabilitaAbaFaturamento.HasValue) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.HABILITA_ABA_FATURAMENTO = @HabilitaAbaFaturamento ")
                oCmd.Parameters.AddWithValue("@HabilitaAbaFaturamento", Filtro.HabilitaAbaFaturamento.Value)
            End If
			' VB string comparison treats Nothing as equal to String.Empty, so an unset Nome adds
			' no condition. The value reaches LIKE unchanged, so the caller supplies any
			' wildcards; for example, "Cons%" matches names starting with Cons.
			If (Filtro.Nome <> String.Empty) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.NOME LIKE @Nome ")
				oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
			End If
			' Obs follows the same LIKE rule as Nome.
			If (Filtro.Obs <> String.Empty) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.OBS LIKE @Obs ")
				oCmd.Parameters.AddWithValue("@Obs", Filtro.Obs)
			End If
			If (Filtro.Pf.HasValue) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.PF = @Pf ")
				oCmd.Parameters.AddWithValue("@Pf", Filtro.Pf.Value)
			End If
			If (Filtro.Pj.HasValue) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.PJ = @Pj ")
				oCmd.Parameters.AddWithValue("@Pj", Filtro.Pj.Value)
			End If
			If (Filtro.DireitoEscrita.HasValue) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.DIREITO_ESCRITA = @DireitoEscrita ")
				oCmd.Parameters.AddWithValue("@DireitoEscrita", Filtro.DireitoEscrita.Value)
			End If
			If (Filtro.Ativo.HasValue) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				sb.Append("	P.ATIVO = @Ativo ")
				oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
			End If
			If (Filtro.CodSolicitante.HasValue) Then
				If Not (bWhere) Then
					sb.Append(" WHERE ")
					bWhere = True
				Else
					sb.Append(" AND ")
				End If
				' EXISTS yields each type at most once, even when the link table holds several
				' matching rows.
				sb.Append("	EXISTS ( SELECT 1 FROM SOLICITANTES_TIPOS_CLIENTES S WHERE S.COD_TIPO_CL = P.COD_TIPO_CL AND S.COD_SOLICITANTE = @CodSolicitante) ")
				oCmd.Parameters.AddWithValue("@CodSolicitante", Filtro.CodSolicitante.Value)
			End If

		End If

	End Sub


	''' <summary>
	''' Returns the full column list ending in "FROM TIPOS_CLIENTES P", with no WHERE. CarregaDR
	''' reads every one of these columns by name, so the two lists must change together. TSTAMP is
	''' cast to INT so it fits obj._Tstamp and matches the same cast in Salva's concurrency check.
	''' </summary>
	Protected Shared Function SqlSelect() As String

		Dim sb As New StringBuilder()

		sb.Append("SELECT	COD_TIPO_CL ")
		sb.Append("	,NOME ")
		sb.Append("	,OBS ")
		sb.Append("	,PF ")
		sb.Append("	,PJ ")
		sb.Append("	,DIREITO_ESCRITA ")
		sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
		sb.Append("	,ATIVO ")
		sb.Append("	,HABILITA_ABA_FATURAMENTO ")
		sb.Append("	,ENVIAR_TERMO ")
		sb.Append("FROM	TIPOS_CLIENTES P ")

		Return sb.ToString

	End Function

	''' <summary>
	''' Copies the current row of oDR into obj without advancing the reader. A DBNull becomes
	''' Nothing for the nullable fields and String.Empty for NOME and OBS, so a stored NULL and an
	''' empty string look the same once loaded. ParametrosSqlCommand writes an empty string back as
	''' NULL.
	''' </summary>
	Protected Shared Sub CarregaDR( _
		  ByVal oDR As SqlClient.SqlDataReader, _
		  ByRef obj As BOTipoCliente)

		If Not (oDR.Item("COD_TIPO_CL") Is DBNull.Value) Then
			obj._CodTipoCl = CType(oDR.Item("COD_TIPO_CL"), Integer?)
		Else
			obj._CodTipoCl = Nothing
		End If
		If Not (oDR.Item("NOME") Is DBNull.Value) Then
			obj._Nome = CType(oDR.Item("NOME"), String)
		Else
			obj._Nome = String.Empty
		End If
		If Not (oDR.Item("OBS") Is DBNull.Value) Then
			obj._Obs = CType(oDR.Item("OBS"), String)
		Else
			obj._Obs = String.Empty
		End If
		If Not (oDR.Item("PF") Is DBNull.Value) Then
			obj._Pf = CType(oDR.Item("PF"), Boolean?)
		Else
			obj._Pf = Nothing
		End If
		If Not (oDR.Item("PJ") Is DBNull.Value) Then
			obj._Pj = CType(oDR.Item("PJ"), Boolean?)
		Else
			obj._Pj = Nothing
		End If
		If Not (oDR.Item("DIREITO_ESCRITA") Is DBNull.Value) Then
			obj._DireitoEscrita = CType(oDR.Item("DIREITO_ESCRITA"), Boolean?)
		Else
			obj._DireitoEscrita = Nothing
		End If
		If Not (oDR.Item("TSTAMP") Is DBNull.Value) Then
			obj._Tstamp = CType(oDR.Item("TSTAMP"), Int32?)
		Else
			obj._Tstamp = Nothing
		End If
		If Not (oDR.Item("ATIVO") Is DBNull.Value) Then
			obj._Ativo = CType(oDR.Item("ATIVO"), Boolean?)
		Else
			obj._Ativo = Nothing
		End If
		If Not (oDR.Item("HABILITA_ABA_FATURAMENTO") Is DBNull.Value) Then
			obj._HabilitaAbaFaturamento = CType(oDR.Item("HABILITA_ABA_FATURAMENTO"), Boolean?)
		Else
			obj._HabilitaAbaFaturamento = Nothing
        End If
        If Not (oDR.Item("ENVIAR_TERMO") Is DBNull.Value) Then
            obj._EnviarTermo = CType(oDR.Item("ENVIAR_TERMO"), Int32?)
        Else
            obj._EnviarTermo = Nothing
        End If

	End Sub


#End Region

#Region " Salva "

	''' <summary>
	''' Inserts obj when _CodTipoCl has no value and updates it otherwise, then writes the same
	''' values to the history table within the same transaction. On success, obj._Tstamp holds the
	''' row's new timestamp, and after an insert _CodTipoCl holds the generated key. NOME is written
	''' only on insert. A row changed or deleted since loading, or a history update that matches no
	''' row, raises the localized "data altered" error.
	''' </summary>
	Public Shared Sub Salva( _
		  ByRef obj As BOTipoCliente, _
		  Optional ByVal Trans As Object = Nothing)

		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim bTransacaoPropria As Boolean
        Dim bIsInsert As Boolean

        If (Trans Is Nothing) Then
            bTransacaoPropria = True
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
            End Try
        Else
            bTransacaoPropria = False
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

		Try
			' The method opens its own transaction only when no Trans was passed; Trans then holds
			' it, and bTransacaoPropria guards every commit and rollback below.
			If (bTransacaoPropria) Then Trans = oConn.BeginTransaction

			Using oCmd As New SqlClient.SqlCommand

				oCmd.Connection = oConn
				oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
				' The history table is reached through a linked server. XACT_ABORT ON makes any
				' runtime error roll back the whole transaction, which SQL Server requires for
				' most data changes through a linked server inside a transaction.
				If DBControl.UtilizarLinkServer Then
					oCmd.CommandText = "SET XACT_ABORT ON"
					oCmd.ExecuteNonQuery()
				End If

				sSQL = New StringBuilder()


				With oCmd
                    If Not obj._CodTipoCl.HasValue Then
                        'É um INSERT: não veio chave primária.

                        bIsInsert = True
                        sSQL.Append("INSERT INTO TIPOS_CLIENTES( ")
                        sSQL.Append("	NOME ")
                        sSQL.Append("	,OBS ")
                        sSQL.Append("	,PF ")
                        sSQL.Append("	,PJ ")
                        sSQL.Append("	,DIREITO_ESCRITA ")
                        sSQL.Append("	,ATIVO ")
                        sSQL.Append("	,HABILITA_ABA_FATURAMENTO ")
                        sSQL.Append("	,ENVIAR_TERMO ")
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append("	@NOME ")
                        sSQL.Append("	,@OBS ")
                        sSQL.Append("	,@PF ")
                        sSQL.Append("	,@PJ ")
                        sSQL.Append("	,@DIREITO_ESCRITA ")
                        sSQL.Append("	,@ATIVO ")
                        sSQL.Append("	,@HABILITA_ABA_FATURAMENTO ")
                        sSQL.Append("	,@ENVIAR_TERMO ")
                        sSQL.Append(") ")
                    Else
                        'É um UPDATE: dado existente.

                        sSQL.Append("UPDATE TIPOS_CLIENTES SET ")
                        sSQL.Append("	OBS = @OBS ")
                        sSQL.Append("	,PF = @PF ")
                        sSQL.Append("	,PJ = @PJ ")
                        sSQL.Append("	,DIREITO_ESCRITA = @DIREITO_ESCRITA ")
                        sSQL.Append("	,ATIVO = @ATIVO ")
                        sSQL.Append("	,HABILITA_ABA_FATURAMENTO = @HABILITA_ABA_FATURAMENTO ")
                        sSQL.Append("	,ENVIAR_TERMO = @ENVIAR_TERMO ")
                        sSQL.Append("WHERE	COD_TIPO_CL = @COD_TIPO_CL ")
                        ' Optimistic concurrency: TSTAMP was read as INT by SqlSelect and the column
                        ' is cast to INT here too, so the row matches only if nobody changed it
                        ' since it was loaded. A concurrent change or delete makes the update hit
                        ' zero rows.
                        sSQL.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")

                        ' Bound here because only the UPDATE text uses @TSTAMP;
                        ' ParametrosSqlCommand supplies every other value.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

					Call ParametrosSqlCommand( _
					  bIsInsert, _
					  oCmd, _
					  obj)

					.CommandText = sSQL.ToString

					' Zero affected rows means the key or timestamp no longer matches. The error
					' is only recorded, and Exit Try leaves both the Using and the Try, so Finally
					' still runs and the error is thrown at the end.
					If (.ExecuteNonQuery = 0) Then
                        oAppEx = New ApplicationException(
                            String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTIPOS_CLIENTESSingular")))

						If (bTransacaoPropria) Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If

						Exit Try
					End If
					' Reads back the timestamp just produced. After an insert, the new row is
					' located through @@IDENTITY, the last identity value generated on this
					' connection.
					.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM TIPOS_CLIENTES WHERE COD_TIPO_CL = " & If(bIsInsert, "@@IDENTITY", "@COD_TIPO_CL")
					obj._Tstamp = CInt(.ExecuteScalar)

				End With

				' The history table sits in the database named by DBControl.UserDW. When
				' UtilizarLinkServer is set, it is prefixed with the linked server SAPH_Historico,
				' giving a four-part name instead of three.
				Dim sNomeTabelaHistorico As String

				If DBControl.UtilizarLinkServer Then
					sNomeTabelaHistorico = String.Format("SAPH_Historico.{0}.dbo.TIPOS_CLIENTES", DBControl.UserDW)
				Else
					sNomeTabelaHistorico = String.Format("{0}.dbo.TIPOS_CLIENTES", DBControl.UserDW)
				End If


				sSQL = New StringBuilder()
                If (bIsInsert) Then
                    ' After _CodTipoCl is set, ParametrosSqlCommand also binds @COD_TIPO_CL, so
                    ' the history row stores the same key as the main row.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodTipoCl = CInt(oCmd.ExecuteScalar)

                    sSQL.Append(String.Format("INSERT INTO {0}( ", sNomeTabelaHistorico))
                    sSQL.Append(" COD_TIPO_CL ")
                    sSQL.Append("	,NOME ")
                    sSQL.Append("	,OBS ")
                    sSQL.Append("	,PF ")
                    sSQL.Append("	,PJ ")
                    sSQL.Append("	,DIREITO_ESCRITA ")
                    sSQL.Append("	,ATIVO ")
                    sSQL.Append("	,HABILITA_ABA_FATURAMENTO ")
                    sSQL.Append("	,ENVIAR_TERMO ")
                    sSQL.Append(") VALUES ( ")
                    sSQL.Append("	@COD_TIPO_CL ")
                    sSQL.Append("	,@NOME ")
                    sSQL.Append("	,@OBS ")
                    sSQL.Append("	,@PF ")
                    sSQL.Append("	,@PJ ")
                    sSQL.Append("	,@DIREITO_ESCRITA ")
                    sSQL.Append("	,@ATIVO ")
                    sSQL.Append("	,@HABILITA_ABA_FATURAMENTO ")
                    sSQL.Append("	,@ENVIAR_TERMO ")
                    sSQL.Append(") ")
                Else
                    ' Clearing drops @TSTAMP, which the history update does not use, before the
                    ' values are bound again.
                    oCmd.Parameters.Clear()

                    sSQL.Append(String.Format("UPDATE {0} SET ", sNomeTabelaHistorico))
                    sSQL.Append("	OBS = @OBS ")
                    sSQL.Append("	,PF = @PF ")
                    sSQL.Append("	,PJ = @PJ ")
                    sSQL.Append("	,DIREITO_ESCRITA = @DIREITO_ESCRITA ")
                    sSQL.Append("	,ATIVO = @ATIVO ")
                    sSQL.Append("	,HABILITA_ABA_FATURAMENTO = @HABILITA_ABA_FATURAMENTO ")
                    sSQL.Append("	,ENVIAR_TERMO = @ENVIAR_TERMO ")
                    sSQL.Append("WHERE	COD_TIPO_CL = @COD_TIPO_CL ")
                End If

				Call ParametrosSqlCommand( _
				  bIsInsert, _
				  oCmd, _
				  obj)

				oCmd.CommandText = sSQL.ToString
				' A history update matching no row is handled like a concurrency failure, so an
				' owned transaction also rolls back the main write.
				If (oCmd.ExecuteNonQuery = 0) Then
                    oAppEx = New ApplicationException(
                        String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabTIPOS_CLIENTESSingular")))

					If (bTransacaoPropria) Then
						Trans.Rollback()
						Trans.Dispose()
						Trans = Nothing
					End If

					Exit Try
				End If

			End Using

			' With a caller's Trans, the writes stay pending until the caller commits or rolls
			' back.
			If (bTransacaoPropria) Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlClient.SqlException
			' A duplicate-key error is reported as "already registered", with a message naming
			' NOME as the column that must not repeat.
			If (ex.Number = SQL_CHAVE_DUPLICADA) Or (ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then

                oAppEx = New ApplicationException(
                                        String.Format(ML.Valor("WErroJaCadastradoM"),
                                        ML.Valor("TabTIPOS_CLIENTESSingular"),
                                        String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmTiposClientesColNOME"))),
                                        ex) ' Chave duplicada.

			Else

                oAppEx = New ApplicationException(
                                    String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTIPOS_CLIENTESSingular")),
                                    ex)
			End If

			If (bTransacaoPropria) AndAlso Trans IsNot Nothing Then
				' Rollback is called only while the transaction still has a connection; Dispose
				' runs in every case.
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			Throw oAppEx

		Catch ex As Exception

            oAppEx = New ApplicationException(
                                    String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabTIPOS_CLIENTESSingular")),
                                    ex)

			If (bTransacaoPropria) AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If

			Throw oAppEx

		Finally
			' Runs on every exit path. After a failed insert the key is reset, so obj still reads
			' as new and a retry inserts again instead of updating.
			If bIsInsert AndAlso oAppEx IsNot Nothing Then obj._CodTipoCl = Nothing
			If (bTransacaoPropria) Then
				DBControl.ReleaseDBConnection(oConn)
			End If
		End Try

        If Not oAppEx Is Nothing Then
            Throw oAppEx
        End If


	End Sub


#End Region

#Region " Remove "

	''' <summary>
	''' Deletes obj's row from TIPOS_CLIENTES and the matching history row within one transaction.
	''' obj must have a key; .Value on an empty _CodTipoCl throws and surfaces as the generic
	''' removal error. Row counts are not checked, so a key that no longer exists is removed without
	''' error. Both catch blocks only record the error, which is thrown after the connection is
	''' released.
	''' </summary>
	Public Shared Sub Remove( _
	  ByRef obj As BOTipoCliente, _
	  Optional ByVal Trans As Object = Nothing)

		Dim oConn As SqlClient.SqlConnection = Nothing
		Dim sSQL As StringBuilder
        Dim oAppEx As ApplicationException = Nothing
        Dim bTransacaoPropria As Boolean

        If Trans Is Nothing Then
            bTransacaoPropria = True
            Try
                oConn = DBControl.GetDBConnection( _
                  obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(
                    String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
            End Try
        Else
            bTransacaoPropria = False
            oConn = CType(Trans.Connection, SqlClient.SqlConnection)
        End If

        Try
              If (bTransacaoPropria) Then Trans = oConn.BeginTransaction

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = CType(Trans, SqlClient.SqlTransaction)
                With oCmd
					If DBControl.UtilizarLinkServer Then
						oCmd.CommandText = "SET XACT_ABORT ON"
						oCmd.ExecuteNonQuery()
					End If

					sSQL = New StringBuilder()
					sSQL.Append("DELETE FROM TIPOS_CLIENTES ")
                    sSQL.Append("WHERE	COD_TIPO_CL = @COD_TIPO_CL ")

					.Parameters.AddWithValue("@COD_TIPO_CL", obj._CodTipoCl.Value)

					.CommandText = sSQL.ToString
					.ExecuteNonQuery()

					sSQL = New StringBuilder()
					If DBControl.UtilizarLinkServer Then
						' The Integer key is formatted straight into the text, and {1} is the
						' history table name built as in Salva.
						sSQL.Append(String.Format("DELETE FROM {1} WHERE COD_TIPO_CL = {0} ",
						obj._CodTipoCl.Value, String.Format("SAPH_Historico.{0}.dbo.TIPOS_CLIENTES", DBControl.UserDW)))
					Else
						sSQL.Append(String.Format("DELETE FROM {1} WHERE COD_TIPO_CL = {0} ",
						obj._CodTipoCl.Value, String.Format("{0}.dbo.TIPOS_CLIENTES", DBControl.UserDW)))
					End If

					.CommandText = sSQL.ToString
					.ExecuteNonQuery()
				End With

            End Using

			If (bTransacaoPropria) Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If

		Catch ex As SqlClient.SqlException
            ' A dependency error gets its own message; an owned transaction is rolled back in
            ' either case.
            If (ex.Number = SQL_POSSUI_DEPENDENCIAS) Then
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
            Else
                oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)
            End If

            If (bTransacaoPropria) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            oAppEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabTIPOS_CLIENTESSingular")), ex)

            If (bTransacaoPropria) AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        End Try

        If (bTransacaoPropria) Then
            DBControl.ReleaseDBConnection(oConn)
        End If

        If Not oAppEx Is Nothing Then Throw oAppEx

	End Sub

	Private Shared Sub ParametrosSqlCommand( _
	  ByVal bInsert As Boolean, _
	  ByRef oCmd As SqlClient.SqlCommand, _
	  ByVal obj As BOTipoCliente)

		With oCmd

            If (obj._CodTipoCl.HasValue) Then
                .Parameters.AddWithValue("@COD_TIPO_CL", obj._CodTipoCl.Value)
            End If
            If (bInsert) Then
				If (obj._Nome <> String.Empty) Then
					.Parameters.AddWithValue("@NOME", obj._Nome)
				Else
					.Parameters.Add("@NOME", SqlDbType.VarChar)
					.Parameters("@NOME").Value = DBNull.Value
				End If
			End If
			If (obj._Obs <> String.Empty) Then
				.Parameters.AddWithValue("@OBS", obj._Obs)
			Else
				.Parameters.Add("@OBS", SqlDbType.Text)
				.Parameters("@OBS").Value = DBNull.Value
			End If
            If obj._Pf.HasValue Then
                .Parameters.AddWithValue("@PF", obj._Pf.Value)
            Else
                .Parameters.Add("@PF", SqlDbType.Bit)
                .Parameters("@PF").Value = DBNull.Value
            End If
            If obj._Pj.HasValue Then
                .Parameters.AddWithValue("@PJ", obj._Pj.Value)
            Else
                .Parameters.Add("@PJ", SqlDbType.Bit)
                .Parameters("@PJ").Value = DBNull.Value
            End If
            If obj._DireitoEscrita.HasValue Then
                .Parameters.AddWithValue("@DIREITO_ESCRITA", obj._DireitoEscrita.Value)
            Else
                .Parameters.Add("@DIREITO_ESCRITA", SqlDbType.Bit)
                .Parameters("@DIREITO_ESCRITA").Value = DBNull.Value
            End If
            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If
            If obj._HabilitaAbaFaturamento.HasValue Then
                .Parameters.AddWithValue("@HABILITA_ABA_FATURAMENTO", obj._HabilitaAbaFaturamento.Value)
            Else
                .Parameters.Add("@HABILITA_ABA_FATURAMENTO", SqlDbType.Bit)
                .Parameters("@HABILITA_ABA_FATURAMENTO").Value = DBNull.Value
            End If
            If obj._EnviarTermo.HasValue Then
                .Parameters.AddWithValue("@ENVIAR_TERMO", obj._EnviarTermo.Value)
            Else
                .Parameters.Add("@ENVIAR_TERMO", SqlDbType.Int)
                .Parameters("@ENVIAR_TERMO").Value = DBNull.Value
            End If

        End With

	End Sub


#End Region

#End Region

End Class
