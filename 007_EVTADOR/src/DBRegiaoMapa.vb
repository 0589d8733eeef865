Imports System.Text
Imports TeldeRex

''' <summary>
''' Data access for REGIOES_MAPAS. Every method takes an optional transaction. Without one, it opens
''' its own connection and releases it. With one, it runs on Trans.Connection and leaves that
''' connection open for the caller.
''' </summary>
Public Class DBRegiaoMapa

#Region " Carrega "
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' 	[Carrega] carrega o objeto DBRegiaoMapa.
	''' </summary>
	''' <param name="obj">		Objeto a carregar.	</param>
	''' <param name="CodRM">	Código do mapa da região a carregar.	</param>
	''' <param name="Trans">	Obejto transação, caso esteja em uma.</param>
	''' <returns>Boolean</returns>
	''' -----------------------------------------------------------------------------
    Public Shared Function Carrega(ByRef obj As BORegiaoMapa, ByVal CodRM As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim sb As Text.StringBuilder
		Dim erro As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bRet As Boolean = False

		' Para efeitos de agilidade na codificação vou me deixar usar a transação sem precisar
		' declarar todos os objetos como parâmetro obrigatório.
		If Trans Is Nothing Then
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_MAPASSingular")), ex)
			End Try
		Else
			' Trans is late-bound as Object. It must expose Connection and be assignable to
			' SqlCommand.Transaction, which in practice means a SqlTransaction.
			cn = Trans.Connection
		End If
		Try
			sb = New Text.StringBuilder

            ' usando SqlSelect() para montar o select
            sb.Append(SqlSelect())
            
            ' WHERE SQL
            sb.Append("WHERE  P.COD_RM = @COD_RM ")

            Using cmd As New SqlClient.SqlCommand(sb.ToString, cn)

                cmd.Parameters.AddWithValue("@COD_RM", CodRM)

                ' A command on a connection with a pending transaction must be enlisted in it, or
                ' ExecuteReader throws.
                If Trans IsNot Nothing Then
                    cmd.Transaction = Trans
                End If
                oDR = cmd.ExecuteReader

                ' Only the first row is read. With no row, obj is left unchanged and the function
                ' returns False.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using

        Catch ex As Exception
            ' The reader is closed before the connection is released, and the error is thrown only
            ' after that release.
            DBControl.FechaDataReader(oDR)
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabREGIOES_MAPASSingular")), ex)
        End Try
		If Trans Is Nothing Then
			DBControl.ReleaseDBConnection(cn)
		End If
        If erro IsNot Nothing Then Throw erro

        Return bRet
    End Function

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' 	[MontaFiltros] Monta os filtros de carga para DBRegiaoMapa.
    ''' </summary>
    ''' <param name="Filtro">Objeto filtro com as propriedades de filtro. </param>
    ''' <param name="sb">	Referência ao SB que está sendo usado para montar o comando.	</param>
    ''' <param name="oCmd">	Referência ao comando.	</param>
    ''' <param name="bWhere">	Indica se já foi usado o WHERE.	</param>
    ''' ----------------------------------------------------------------------
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroRegiaoMapa, _
                                      ByRef sb As StringBuilder, _
                                      ByRef oCmd As SqlClient.SqlCommand, _
                                      ByRef bWhere As Boolean)

        ' A Nothing filter adds no condition. bWhere is shared by all conditions, so the first
        ' emits WHERE and the rest emit AND. Callers pass True when the text already holds a
        ' WHERE.
        If Filtro IsNot Nothing Then

            ' Filtra por código RM.
            If Filtro.CodRM.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_RM = @CodRM ")
                oCmd.Parameters.AddWithValue("@CodRM", Filtro.CodRM.Value)
            End If

            ' Filtra por código de região.
            If Filtro.CodRegiao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_REGIAO = @CodRegiao ")
                oCmd.Parameters.AddWithValue("@CodRegiao", Filtro.CodRegiao.Value)
            End If

            ' Filtra por timestamp.
            If Filtro.Timestamp.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' Timestamp is formatted into the SQL text rather than passed as a parameter. Rows
                ' match when their TSTAMP, cast to INT as in SqlSelect, is greater than the value.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)
            End If
        End If
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	[SqlSelect] Retorna o select básico para os DataReaders.
    ''' </summary>
    ''' <returns>String</returns>
    ''' -----------------------------------------------------------------------------
    Protected Shared Function SqlSelect() As String
		' No WHERE is included, so callers append one, and filters refer to the alias P. TSTAMP is
		' cast to INT so it reads as an Integer; Salva compares it in that form for its concurrency check.
		Dim sb As New Text.StringBuilder
            sb.Append("SELECT	COD_RM ")
            sb.Append("	,COD_REGIAO ")
            sb.Append("	,INFO_GPS ")
            sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
            sb.Append("FROM	REGIOES_MAPAS P ")
			Return sb.ToString
		End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' 	[CarregaDR] Carrega o objeto a partir de um datareader no formato do comando select.
	''' </summary>
	''' <param name="oDR">	Datareader a ser carregado.	</param>
	''' <param name="obj">	Objeto a receber os valores. </param>
	''' -----------------------------------------------------------------------------
    Protected Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BORegiaoMapa)
        ' Columns are read by name, so their order in SqlSelect does not matter. A NULL column
        ' sets the field to Nothing.
        If oDR("COD_RM") IsNot System.DBNull.Value Then
            obj._CodRM = oDR("COD_RM")
        Else
            obj._CodRM = Nothing
        End If
        If oDR("COD_REGIAO") IsNot System.DBNull.Value Then
            obj._CodRegiao = oDR("COD_REGIAO")
        Else
            obj._CodRegiao = Nothing
        End If
        If oDR("TSTAMP") IsNot System.DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
        If oDR("INFO_GPS") IsNot System.DBNull.Value Then
            ' The stored layout, written by ParametrosSqlCommand, is a 4-byte Int32 holding the
            ' uncompressed byte count, followed by the GZip data. For a 100-character string the
            ' prefix is 200, since UTF-16 uses two bytes per character.
            Dim Bin As Byte() = CType(oDR("INFO_GPS"), Byte())
            Using compressedStream As New IO.MemoryStream
                Dim iUncompressedLen As Int32 = BitConverter.ToInt32(Bin, 0)

                ' Only the GZip part is copied; the 4-byte prefix is skipped.
                compressedStream.Write(Bin, 4, Bin.Length - 4)

                ' The buffer is sized from the prefix, so a prefix of 0 gives an empty buffer.
                Dim bufferString As Byte() = New Byte(iUncompressedLen - 1) {}

                ' Rewind after Write, or decompression would start at the end of the stream.
                compressedStream.Position = 0
                Using zipStream As New System.IO.Compression.GZipStream(compressedStream, IO.Compression.CompressionMode.Decompress)
                    Dim iLido As Integer = 0
                    Dim iBytes As Integer
                    Do While iLido < bufferString.Length
                        iBytes = zipStream.Read(bufferString, iLido, bufferString.Length - iLido)
                        If iBytes = 0 Then Exit Do
                        iLido += iBytes
                    Loop
                End Using
                ' Decoded as UTF-16 to match the Encoding.Unicode used when saving.
                obj._InfoGPS = BOInfoGPS.Deserialize(Text.Encoding.Unicode.GetString(bufferString, 0, bufferString.Length))
            End Using
        Else
            obj._InfoGPS = Nothing
        End If
    End Sub

#End Region

#Region " Salva "
	''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	[Salva] Salva as alterações do objeto Região Mapa.
    ''' </summary>
    ''' <param name="obj">		Objeto </param>
    ''' <param name="Trans">	Objeto Transação </param>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub Salva(ByRef obj As BORegiaoMapa, Optional ByVal Trans As Object = Nothing)
		' A record with no _CodRM is inserted, and one with a value is updated. The update matches
		' only when TSTAMP is unchanged since the load.
		Dim erro As ApplicationException = Nothing
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim trn As Boolean
		Dim sb As Text.StringBuilder

		If Trans Is Nothing Then
			trn = False
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_MAPASSingular")), ex)
			End Try
		Else
			trn = True
			cn = Trans.Connection
		End If
		Try
			' Without a caller transaction, the save runs in its own transaction, committed here
			' or rolled back on any failure.
			If Not trn Then
				Trans = cn.BeginTransaction
			End If

			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = cn
				oCmd.Transaction = Trans

				sb = New Text.StringBuilder

				With oCmd
					If Not obj._CodRM.HasValue Then
						' INSERT
                        sb.Append("INSERT INTO REGIOES_MAPAS( ")
                        sb.Append("	COD_REGIAO ")
                        sb.Append("	,INFO_GPS ")
                        sb.Append(") VALUES ( ")
                        sb.Append("	@COD_REGIAO ")
                        sb.Append("	,@INFO_GPS ")
                        sb.Append(") ")
					Else
						' UPDATE
                        sb.Append("UPDATE REGIOES_MAPAS SET ")
                        sb.Append("	COD_REGIAO = @COD_REGIAO ")
                        sb.Append("	,INFO_GPS = @INFO_GPS ")
                        sb.Append("WHERE	COD_RM = @COD_RM ")
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
						' _Tstamp holds the INT read by SqlSelect and is compared in that form
						' here. If another save changed the row, or the row was deleted, no row
						' matches.
						.Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
					End If

					' @COD_RM is added only when _CodRM has a value, which means only for the
					' update. After an insert, obj still has no _CodRM, so only an update reads
					' its _Tstamp back below.
					ParametrosSqlCommand(oCmd, obj)

					.CommandText = sb.ToString
					' Zero rows affected means the row changed or vanished since loading. Exit Try
					' skips the commit, Finally still releases the connection, and the error is
					' thrown after the Try.
					If .ExecuteNonQuery = 0 Then
                        erro = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabREGIOES_MAPASSingular")))
						If Not trn Then
							Trans.Rollback()
							Trans.Dispose()
							Trans = Nothing
						End If
						Exit Try
					End If
					If obj._CodRM.HasValue Then
						.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM REGIOES_MAPAS WHERE COD_RM = @COD_RM"
						obj._Tstamp = CInt(.ExecuteScalar)
					End If
				End With
			End Using
			If Not trn Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch expSql As SqlClient.SqlException
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabREGIOES_MAPASSingular")), expSql)
			If Not trn AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw erro
		Catch ex As Exception
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabREGIOES_MAPASSingular")), ex)
            If Not trn AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
			Throw erro
        Finally
            ' Only a connection opened by this method is released.
            If Not trn Then
                DBControl.ReleaseDBConnection(cn)
            End If
        End Try
		If erro IsNot Nothing Then
			Throw erro
		End If
	End Sub
#End Region

#Region " Remove "
	''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	[Remove] Remove o objeto do banco de dados.
    ''' </summary>
    ''' <param name="obj">		Objeto </param>
    ''' <param name="Trans">	Objeto Transação </param>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub Remove(ByRef obj As BORegiaoMapa, Optional ByVal Trans As Object = Nothing)
		' Deletes by _CodRM, which must have a value. Reading .Value on an empty one fails and
		' surfaces as a removal error.
		Dim erro As ApplicationException = Nothing
		Dim cn As SqlClient.SqlConnection = Nothing
		Dim trn As Boolean
		Dim sb As Text.StringBuilder

		If Trans Is Nothing Then
			trn = False
			Try
				cn = DBControl.GetDBConnection(obj.CurrentDB)
			Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_MAPASSingular")), ex)
			End Try
		Else
			trn = True
			cn = Trans.Connection
		End If
		Try
			If Not trn Then
				Trans = cn.BeginTransaction
			End If

			Using oCmd As New SqlClient.SqlCommand
				oCmd.Connection = cn
				oCmd.Transaction = Trans
				With oCmd
                    sb = New Text.StringBuilder
                    sb.Append("DELETE FROM REGIOES_MAPAS ")
                    sb.Append("WHERE	COD_RM = @COD_RM ")
                    .Parameters.AddWithValue("@COD_RM", obj._CodRM.Value)
					.CommandText = sb.ToString

					' The affected row count is ignored, so removing an absent row is not an
					' error.
					.ExecuteNonQuery()
				End With
			End Using
			If Not trn Then
				Trans.Commit()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch expSql As SqlClient.SqlException
			' SQL Server error 547 is a constraint violation, such as another row referencing this
			' one. It is reported as a dependency error.
			If expSql.Number = SQL_POSSUI_DEPENDENCIAS Then
                erro = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabREGIOES_MAPASSingular")), expSql)
            Else
                erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabREGIOES_MAPASSingular")), expSql)
            End If
			If Not trn AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		Catch ex As Exception
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabREGIOES_MAPASSingular")), ex)
            If Not trn AndAlso Trans IsNot Nothing Then
				If Trans.Connection IsNot Nothing Then Trans.Rollback()
				Trans.Dispose()
				Trans = Nothing
			End If
		End Try
		' The connection is released before the throw, so one opened here is never left open.
		If Not trn Then
			DBControl.ReleaseDBConnection(cn)
		End If
		If erro IsNot Nothing Then
			Throw erro
		End If
	End Sub

#End Region

#Region " Remove por Região "
	''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	[RemoveRegiao] Remove os mapas da região do banco de dados.
    ''' </summary>
    ''' <param name="CodRegiao">	Código da região </param>
    ''' <param name="Trans">	Objeto Transação </param>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub RemoveRegiao(ByVal CodRegiao As Integer, Optional ByVal Trans As Object = Nothing)
        ' Deletes every map of the region, and finding no rows is not an error. Without a caller
        ' transaction it always uses the production database, not an object's CurrentDB.
        Dim erro As ApplicationException = Nothing
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim trn As Boolean
        Dim sb As Text.StringBuilder

        If Trans Is Nothing Then
            trn = False
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_MAPASSingular")), ex)
            End Try
        Else
            trn = True
            cn = Trans.Connection
        End If
        Try
            If Not trn Then
                Trans = cn.BeginTransaction
            End If

            Using oCmd As New SqlClient.SqlCommand
                oCmd.Connection = cn
                oCmd.Transaction = Trans
                With oCmd
                    sb = New Text.StringBuilder
                    sb.Append("DELETE FROM REGIOES_MAPAS ")
                    sb.Append("WHERE	COD_REGIAO = @COD_REGIAO ")
                    .Parameters.AddWithValue("@COD_REGIAO", CodRegiao)
                    .CommandText = sb.ToString

                    .ExecuteNonQuery()
                End With
            End Using
            If Not trn Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch expSql As SqlClient.SqlException
            If expSql.Number = SQL_POSSUI_DEPENDENCIAS Then
                erro = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabREGIOES_MAPASSingular")), expSql)
            Else
                erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabREGIOES_MAPASSingular")), expSql)
            End If
            If Not trn AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            erro = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabREGIOES_MAPASSingular")), ex)
            If Not trn AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        If Not trn Then
            DBControl.ReleaseDBConnection(cn)
        End If
        If erro IsNot Nothing Then
            Throw erro
        End If
    End Sub
#End Region

#Region " ParametrosSqlCommand "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	[ParametrosSqlCommand] Adiciona paramentros ao comando de SQLCommand.
    ''' </summary>
    ''' <param name="oCmd">		Objeto command no qual serão adicionados os parametros </param>
    ''' <param name="obj">		Objeto populado utilizado para montar os paramentros </param>
    ''' -----------------------------------------------------------------------------
    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlClient.SqlCommand, ByVal obj As BORegiaoMapa)
		' @COD_REGIAO and @INFO_GPS are always added; @COD_RM is added only when _CodRM has a
		' value.
		With oCmd
			If obj._CodRM.HasValue Then
                .Parameters.AddWithValue("@COD_RM", obj._CodRM.Value)
            End If
            If obj._CodRegiao.HasValue Then
                .Parameters.AddWithValue("@COD_REGIAO", obj._CodRegiao.Value)
            Else
                ' The type is set explicitly because a DBNull value gives nothing to infer it
                ' from.
                .Parameters.Add("@COD_REGIAO", SqlDbType.Int)
                .Parameters("@COD_REGIAO").Value = System.DBNull.Value
            End If

            ' The blob layout must match CarregaDR: an Int32 length of the UTF-16 bytes, followed
            ' by their GZip compression.
            If obj._InfoGPS IsNot Nothing Then

                ' Serializar a classe e gravar a string na base

                Dim sStr As String = BOInfoGPS.Serialize(obj._InfoGPS)

                ' Converter string de bytes
                Dim DataInBytes As Byte() = Text.Encoding.Unicode.GetBytes(sStr)

                ' Carrega em um MemoryStream
                Dim compressedStream As New IO.MemoryStream
                ' Comprime usando GZipStream
                Using zipStream As New IO.Compression.GZipStream(compressedStream, IO.Compression.CompressionMode.Compress, True)
                    ' zipStream was opened with leaveOpen True, so compressedStream outlives it.
                    ' Disposing zipStream at End Using flushes the GZip footer, so the data is
                    ' complete only after that.
                    zipStream.Write(DataInBytes, 0, DataInBytes.Length)
                End Using
                ' Rewind so the read below starts at the first compressed byte.
                compressedStream.Position = 0 ' Retorna o ponteiro para o inicio do array
                ' Converte o MemoryStream para um Array de bytes
                Dim bufferBin As Byte() = New Byte(compressedStream.Length - 1) {}

                compressedStream.Read(bufferBin, 0, bufferBin.Length)
                ' This buffer holds the compressed bytes plus a 4-byte prefix.
                ' For example, 120 compressed bytes give a 124-byte array.
                Dim Bin As Byte() = New Byte(bufferBin.Length + 3) {}

                Buffer.BlockCopy(bufferBin, 0, Bin, 4, bufferBin.Length)

                ' The prefix is the uncompressed length, which sizes the read buffer on load.
                ' BitConverter uses the machine byte order, the same order BitConverter.ToInt32
                ' reads back in CarregaDR.
                Buffer.BlockCopy(BitConverter.GetBytes(DataInBytes.Length), 0, Bin, 0, 4)

                .Parameters.AddWithValue("@INFO_GPS", Bin)
            Else
                ' Missing GPS data is sent as a DBNull typed as Image.
                .Parameters.Add("@INFO_GPS", SqlDbType.Image)
                .Parameters("@INFO_GPS").Value = System.DBNull.Value
            End If
        End With
    End Sub
#End Region

#Region " Carrega Array "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	[Carrega Array] Carrega uma coleção de objetos BORegiaoMapa
    ''' </summary>
    ''' <param name="Filtro">	Objeto filtro com as propriedades de filtro. </param>
    ''' <returns>Array de BORegiaoMapa</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function CarregaArray(ByVal Filtro As FiltroRegiaoMapa, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BORegiaoMapa()
        ' A Nothing filter returns all rows, and nMaxReg of 0 or less means no limit. Without a
        ' caller transaction, the production database is used.
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim sb As Text.StringBuilder
        Dim erro As ApplicationException = Nothing
        Dim oDR As SqlClient.SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim arr As New ArrayList
        Dim obj As BORegiaoMapa

        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabREGIOES_MAPASSingular")), ex)
            End Try
        Else
            cn = Trans.Connection
        End If
        Try
            Using oCmd As New SqlClient.SqlCommand
                sb = New StringBuilder(SqlSelect)

                If nMaxReg > 0 Then
                    ' SqlSelect holds SELECT only once, so only the leading keyword changes. For
                    ' example, nMaxReg 50 gives "SELECT TOP 50 COD_RM".
                    sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If

                ' bWhere starts False because SqlSelect has no WHERE.
                MontaFiltros(Filtro, sb, oCmd, bWhere)

                oCmd.CommandText = sb.ToString
                oCmd.Connection = cn

                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader

                ' No ORDER BY is used, so neither the row order nor which rows TOP keeps is
                ' guaranteed.
                Do While oDR.Read
                    obj = New BORegiaoMapa
                    CarregaDR(oDR, obj)
                    arr.Add(obj)
                Loop
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            erro = New ApplicationException("Erro durante a carga do array de mapas das regiões. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(cn)
        End If

        If erro IsNot Nothing Then
            Throw erro
        End If

        ' With no matching rows, this returns an empty array, not Nothing.
        Return arr.ToArray(GetType(BORegiaoMapa))
    End Function
#End Region
End Class
