' Reads, writes and deletes rows of the SQL Server table SOS_LIGACOES, and maps each row to and
' from a BOSOSLigacao object by setting its underscored fields directly. SqlSelect supplies the
' shared column list under the alias P. MontaFiltros turns a FiltroSOSLigacao into AND-joined
' parameterised conditions on that alias, and CarregaDR copies one reader row into an object;
' Carrega, CarregaArray and the filter-based Remove are built from these pieces. Every public
' method takes an optional caller transaction: with one, it runs on that transaction's connection
' and leaves commit and release to the caller; without one, it takes a connection from DBControl,
' and Salva and both Remove methods open, commit or roll back their own transaction. Errors raised
' after a connection is obtained are wrapped in ApplicationException and reach the caller only
' after that connection has been released.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex

Namespace SOSDaldaren

	''' <summary>
	''' Holds only Shared methods and no fields, so it keeps no state between calls; everything a
	''' call needs comes in through its arguments, the object passed in, or the optional
	''' transaction.
	''' </summary>
	Public Class DBSOSLigacao

#Region "Load"

		''' <summary>
		''' Fills obj from the row whose COD_SOS_LIGACAO equals CodSOSLigacao and returns True; when
		''' no row matches it returns False and leaves obj untouched. When Trans is Nothing the
		''' database comes from obj.CurrentDB, so obj must not be Nothing then. Trans is used both
		''' for its Connection and as the command's transaction, so at run time it has to be a
		''' SqlTransaction.
		''' </summary>
		Public Shared Function Carrega(ByRef obj As BOSOSLigacao, ByVal CodSOSLigacao As Integer, Optional Trans As Object = Nothing) As Boolean
			Dim oConn As SqlConnection = Nothing, oCmd As SqlCommand, sSql As StringBuilder
			Dim oEx As ApplicationException = Nothing, oDR As SqlDataReader = Nothing, bRet As Boolean = False

			If Trans Is Nothing Then
				Try
					' A failure to get a connection is thrown at once; nothing has been acquired
					' yet, so there is nothing to release.
					oConn = DBControl.GetDBConnection(obj.CurrentDB)
				Catch ex As Exception
					Throw New ApplicationException("SOSLigação: Erro durante a conexão com o banco de dados. ", ex)
				End Try
			Else
				' Late-bound read of the caller's connection; this method neither opens nor
				' releases it.
				oConn = Trans.Connection
			End If
 
			Try
				sSql = New StringBuilder()
				sSql.Append(SqlSelect())
				' SqlSelect ends with the alias P and a trailing space, so this WHERE joins on
				' directly; the key is bound as a parameter, not pasted into the text.
				sSql.Append("WHERE  P.COD_SOS_LIGACAO = @COD_SOS_LIGACAO ")
				oCmd = New SqlCommand(sSql.ToString(), oConn)
				Using oCmd
					oCmd.Parameters.AddWithValue("@COD_SOS_LIGACAO", CodSOSLigacao)

					' SqlClient rejects a command on a connection with a pending local transaction
					' unless the command is enlisted in it, so the caller's transaction must be
					' attached before executing.
					If Trans IsNot Nothing Then
						oCmd.Transaction = Trans
					End If

					oDR = oCmd.ExecuteReader()

					' Only the first row is read; if several rows shared the code, the rest would
					' be ignored.
					If oDR.Read Then
						bRet = True
						CarregaDR(oDR, obj)
					End If

					' The reader is closed before the connection is released or reused by the
					' caller's transaction, since a connection without multiple active result sets
					' allows only one open reader.
					oDR.Close()
				End Using
 
			Catch ex As Exception
				' The reader, which may still be open here, goes to DBControl.FechaDataReader, and
				' the error is kept in oEx rather than thrown so the release step below still
				' runs.
				DBControl.FechaDataReader(oDR)
				oEx = New ApplicationException("Erro durante a carga do SOSLigação. ", ex)
			End Try

			' Only a connection this method obtained is released; a caller's transaction
			' connection belongs to the caller.
			If Trans Is Nothing Then
				DBControl.ReleaseDBConnection(oConn)
			End If
            ' Thrown only after the release, with the original exception kept as InnerException.
            If oEx IsNot Nothing Then
                Throw oEx
            End If
			Return bRet
		End Function
 
		''' <summary>
		''' Returns every row matching Filtro as new BOSOSLigacao objects, in the order the reader
		''' yields them, capped at nMaxReg rows when nMaxReg is above zero; zero or a negative value
		''' means no cap. No ORDER BY is added, so the server decides which rows a cap keeps. UseDB
		''' picks the database only when Trans is Nothing; with a transaction, its connection is
		''' used whatever UseDB says.
		''' </summary>
		Public Shared Function CarregaArray(ByVal Filtro As FiltroSOSLigacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional Trans As Object = Nothing) As BOSOSLigacao()
			Dim oConn As SqlConnection = Nothing, oCmd As SqlCommand, sSql As StringBuilder
			Dim oEx As ApplicationException = Nothing, oDR As SqlDataReader = Nothing, bWhere As Boolean = False
			Dim aRet As New ArrayList, oItem As BOSOSLigacao

			If Trans Is Nothing Then
				Try
					oConn = DBControl.GetDBConnection(UseDB)
              Catch ex As Exception
                  Throw New ApplicationException("SOSLigação: Erro durante a conexão com o banco de dados. ", ex)
              End Try
			Else
				oConn = Trans.Connection
			End If
 
			Try
				' The command is created before the SQL so that MontaFiltros can add its
				' parameters to it while it appends the matching conditions.
				oCmd = New SqlCommand
				Using oCmd
					sSql = New StringBuilder()
					sSql.Append(SqlSelect())

					If nMaxReg > 0 Then
						' Example: nMaxReg = 50 turns "SELECT BAIRRO ..." into "SELECT TOP 50
						' BAIRRO ...". Replace acts on every "SELECT" in the builder, and at this
						' point it holds only the base query, which contains the word once.
						sSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
					End If

					' bWhere is False here, because the base query has no
					' WHERE and the first filter must add one.
					MontaFiltros(Filtro, sSql, oCmd, bWhere)
					' CommandText is set only after MontaFiltros, because the filters extend sSql
					' in place.
					oCmd.CommandText = sSql.ToString()
					oCmd.Connection = oConn

					If Trans IsNot Nothing Then
						oCmd.Transaction = Trans
					End If

					oDR = oCmd.ExecuteReader
					' Each row gets a fresh object, so the returned items share no state with one
					' another.
					While oDR.Read()
						oItem = New BOSOSLigacao
						CarregaDR(oDR, oItem)
						aRet.Add(oItem)
					End While
					oDR.Close()
					' Cleared so that the Catch below does not try to close a reader that is
					' already closed.
					oDR = Nothing
				End Using

			Catch ex As Exception
				' Closing the reader sits in its own empty Try so that a failure there cannot
				' replace the error about to be stored in oEx.
				Try
					If oDR IsNot Nothing Then
						oDR.Close()
						oDR = Nothing
					End If
				Catch
				End Try
				oEx = New ApplicationException("Erro durante a carga do array de SOSLigação. ", ex)
			End Try

			If Trans Is Nothing Then
				DBControl.ReleaseDBConnection(oConn)
			End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
			' ToArray with the element type produces a BOSOSLigacao array; when nothing matches,
			' the result is a zero-length array, not Nothing.
			Return aRet.ToArray(GetType(BOSOSLigacao))
		End Function

		''' <summary>
		''' Appends one condition for each filter value that is set, joined with AND, and adds a
		''' matching named parameter to oCmd for each. bWhere is read and updated by reference:
		''' False means sb has no WHERE yet, so the first condition writes WHERE and sets it, and
		''' every later one writes AND. The conditions use the alias P, which both SqlSelect and the
		''' filtered DELETE declare. A Nothing Filtro appends nothing. No filter exists for
		''' ENDERECO_IP or OUTRA_PESSOA.
		''' </summary>
		Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSOSLigacao, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
			If Filtro IsNot Nothing Then

				' Text filters are skipped when empty; in Visual Basic a Nothing string also
				' compares equal to String.Empty, so unset text filters are skipped too. They
				' match with LIKE, so any % or _ wildcards the caller puts in the value act as
				' patterns.
				If Not Filtro.Bairro = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.BAIRRO LIKE @Bairro ")
                    oCmd.Parameters.AddWithValue("@Bairro", Filtro.Bairro)
                End If

				If Not Filtro.Carteira = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.CARTEIRA LIKE @Carteira ")
                    oCmd.Parameters.AddWithValue("@Carteira", Filtro.Carteira)
                End If

				If Not Filtro.Chave1 = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.CHAVE1 LIKE @Chave1 ")
                    oCmd.Parameters.AddWithValue("@Chave1", Filtro.Chave1)
                End If

				If Not Filtro.Chave2 = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.CHAVE2 LIKE @Chave2 ")
                    oCmd.Parameters.AddWithValue("@Chave2", Filtro.Chave2)
                End If

				If Not Filtro.Cidade = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.CIDADE LIKE @Cidade ")
                    oCmd.Parameters.AddWithValue("@Cidade", Filtro.Cidade)
                End If

				If Filtro.CodLigacao IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_LIGACAO = @CodLigacao ")
                    oCmd.Parameters.AddWithValue("@CodLigacao", Filtro.CodLigacao.Value)
                End If

				' Example: with only CodLigacaoI = 100 and CodLigacaoF = 200 set, the text becomes
				' WHERE P.COD_LIGACAO >= @CodLigacaoI AND P.COD_LIGACAO <= @CodLigacaoF, selecting
				' 100 through 200. Setting CodLigacao as well adds a third condition, and all
				' three must hold.
				If Filtro.CodLigacaoI IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_LIGACAO >= @CodLigacaoI ")
                    oCmd.Parameters.AddWithValue("@CodLigacaoI", Filtro.CodLigacaoI.Value)
                End If

				If Filtro.CodLigacaoF IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_LIGACAO <= @CodLigacaoF ")
                    oCmd.Parameters.AddWithValue("@CodLigacaoF", Filtro.CodLigacaoF.Value)
                End If

				' An exact CodSosLigacao selects the same row that Carrega loads for that code.
				If Filtro.CodSosLigacao IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SOS_LIGACAO = @CodSosLigacao ")
                    oCmd.Parameters.AddWithValue("@CodSosLigacao", Filtro.CodSosLigacao.Value)
                End If

				If Filtro.CodSosLigacaoI IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SOS_LIGACAO >= @CodSosLigacaoI ")
                    oCmd.Parameters.AddWithValue("@CodSosLigacaoI", Filtro.CodSosLigacaoI.Value)
                End If

				If Filtro.CodSosLigacaoF IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COD_SOS_LIGACAO <= @CodSosLigacaoF ")
                    oCmd.Parameters.AddWithValue("@CodSosLigacaoF", Filtro.CodSosLigacaoF.Value)
                End If

				If Not Filtro.Complemento = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.COMPLEMENTO LIKE @Complemento ")
                    oCmd.Parameters.AddWithValue("@Complemento", Filtro.Complemento)
                End If

				If Not Filtro.Convenio = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.CONVENIO LIKE @Convenio ")
                    oCmd.Parameters.AddWithValue("@Convenio", Filtro.Convenio)
                End If

				If Not Filtro.Cpf = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.CPF LIKE @Cpf ")
                    oCmd.Parameters.AddWithValue("@Cpf", Filtro.Cpf)
                End If

				If Filtro.DataNascimento IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.DATA_NASCIMENTO = @DataNascimento ")
                    oCmd.Parameters.AddWithValue("@DataNascimento", Filtro.DataNascimento.Value)
                End If

				If Filtro.DataNascimentoI IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.DATA_NASCIMENTO >= @DataNascimentoI ")
                    oCmd.Parameters.AddWithValue("@DataNascimentoI", Filtro.DataNascimentoI.Value)
                End If

				If Filtro.DataNascimentoF IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.DATA_NASCIMENTO <= @DataNascimentoF ")
                    oCmd.Parameters.AddWithValue("@DataNascimentoF", Filtro.DataNascimentoF.Value)
                End If

				If Filtro.Datahora IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.DATAHORA = @Datahora ")
                    oCmd.Parameters.AddWithValue("@Datahora", Filtro.Datahora.Value)
                End If

				If Filtro.DatahoraI IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.DATAHORA >= @DatahoraI ")
                    oCmd.Parameters.AddWithValue("@DatahoraI", Filtro.DatahoraI.Value)
                End If

				If Filtro.DatahoraF IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.DATAHORA <= @DatahoraF ")
                    oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
                End If

				If Not Filtro.FcmRegistration = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.FCM_REGISTRATION LIKE @FcmRegistration ")
                    oCmd.Parameters.AddWithValue("@FcmRegistration", Filtro.FcmRegistration)
                End If

				If Not Filtro.Identificador = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.IDENTIFICADOR LIKE @identificador ")
                    oCmd.Parameters.AddWithValue("@identificador", Filtro.Identificador)
                End If

				If Filtro.Latitude IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LATITUDE = @Latitude ")
                    oCmd.Parameters.AddWithValue("@Latitude", Filtro.Latitude.Value)
                End If

				If Filtro.LatitudeI IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LATITUDE >= @LatitudeI ")
                    oCmd.Parameters.AddWithValue("@LatitudeI", Filtro.LatitudeI.Value)
                End If

				If Filtro.LatitudeF IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LATITUDE <= @LatitudeF ")
                    oCmd.Parameters.AddWithValue("@LatitudeF", Filtro.LatitudeF.Value)
                End If

				If Filtro.LatitudeApp IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LATITUDE_APP = @LatitudeApp ")
                    oCmd.Parameters.AddWithValue("@LatitudeApp", Filtro.LatitudeApp.Value)
                End If

				If Filtro.LatitudeAppI IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LATITUDE_APP >= @LatitudeAppI ")
                    oCmd.Parameters.AddWithValue("@LatitudeAppI", Filtro.LatitudeAppI.Value)
                End If

				If Filtro.LatitudeAppF IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LATITUDE_APP <= @LatitudeAppF ")
                    oCmd.Parameters.AddWithValue("@LatitudeAppF", Filtro.LatitudeAppF.Value)
                End If

				If Not Filtro.Logradouro = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LOGRADOURO LIKE @Logradouro ")
                    oCmd.Parameters.AddWithValue("@Logradouro", Filtro.Logradouro)
                End If

				If Filtro.Longitude IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LONGITUDE = @Longitude ")
                    oCmd.Parameters.AddWithValue("@Longitude", Filtro.Longitude.Value)
                End If

				If Filtro.LongitudeI IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LONGITUDE >= @LongitudeI ")
                    oCmd.Parameters.AddWithValue("@LongitudeI", Filtro.LongitudeI.Value)
                End If

				If Filtro.LongitudeF IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LONGITUDE <= @LongitudeF ")
                    oCmd.Parameters.AddWithValue("@LongitudeF", Filtro.LongitudeF.Value)
                End If

				If Filtro.LongitudeApp IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LONGITUDE_APP = @LongitudeApp ")
                    oCmd.Parameters.AddWithValue("@LongitudeApp", Filtro.LongitudeApp.Value)
                End If

				If Filtro.LongitudeAppI IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LONGITUDE_APP >= @LongitudeAppI ")
                    oCmd.Parameters.AddWithValue("@LongitudeAppI", Filtro.LongitudeAppI.Value)
                End If

				If Filtro.LongitudeAppF IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.LONGITUDE_APP <= @LongitudeAppF ")
                    oCmd.Parameters.AddWithValue("@LongitudeAppF", Filtro.LongitudeAppF.Value)
                End If

				If Not Filtro.Nome = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.NOME LIKE @Nome ")
                    oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
                End If

				If Not Filtro.Numeral = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.NUMERAL LIKE @Numeral ")
                    oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
                End If

				If Not Filtro.Queixa = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.QUEIXA LIKE @Queixa ")
                    oCmd.Parameters.AddWithValue("@Queixa", Filtro.Queixa)
                End If

				If Not Filtro.Referencia = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.REFERENCIA LIKE @Referencia ")
                    oCmd.Parameters.AddWithValue("@Referencia", Filtro.Referencia)
                End If

				If Not Filtro.Sexo = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.SEXO LIKE @Sexo ")
                    oCmd.Parameters.AddWithValue("@Sexo", Filtro.Sexo)
                End If

				' SISTEMA is filtered like the other nullable members: exact value, or inclusive
				' bounds through SistemaI and SistemaF.
				If Filtro.Sistema IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.SISTEMA = @Sistema ")
                    oCmd.Parameters.AddWithValue("@Sistema", Filtro.Sistema.Value)
                End If

				If Filtro.SistemaI IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.SISTEMA >= @SistemaI ")
                    oCmd.Parameters.AddWithValue("@SistemaI", Filtro.SistemaI.Value)
                End If

				If Filtro.SistemaF IsNot Nothing Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.SISTEMA <= @SistemaF ")
                    oCmd.Parameters.AddWithValue("@SistemaF", Filtro.SistemaF.Value)
                End If

				If Not Filtro.Telefone1 = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.TELEFONE1 LIKE @Telefone1 ")
                    oCmd.Parameters.AddWithValue("@Telefone1", Filtro.Telefone1)
                End If

				If Not Filtro.Telefone2 = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.TELEFONE2 LIKE @Telefone2 ")
                    oCmd.Parameters.AddWithValue("@Telefone2", Filtro.Telefone2)
                End If

				If Not Filtro.UF = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	P.UF LIKE @UF ")
                    oCmd.Parameters.AddWithValue("@UF", Filtro.UF)
                End If

				' Chave differs from Chave1 and Chave2: it matches either key column exactly with
				' =, not LIKE, and both comparisons share one @Chave parameter. The parentheses
				' keep the OR a single term of the AND chain; without them, a row whose CHAVE2
				' equalled the value would pass regardless of every earlier condition.
				If Not Filtro.Chave = String.Empty Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If
                    sb.Append("	( P.CHAVE1 = @Chave OR P.CHAVE2 = @Chave)  ")
                    oCmd.Parameters.AddWithValue("@Chave", Filtro.Chave)
                End If

			End If
		End Sub
 
		''' <summary>
		''' Builds the shared column list for reads. The names here must match the ones CarregaDR
		''' reads by name, or the reader lookup fails on the missing column. The text ends with the
		''' alias P and a trailing space so that WHERE or filter text can be appended directly, and
		''' it contains SELECT only once, which CarregaArray's TOP substitution relies on.
		''' </summary>
		Protected Shared Function SqlSelect() As String
			Dim sSql As New StringBuilder
			sSql.Append("SELECT	BAIRRO ")
			sSql.Append("	,CARTEIRA ")
			sSql.Append("	,CHAVE1 ")
			sSql.Append("	,CHAVE2 ")
			sSql.Append("	,CIDADE ")
			sSql.Append("	,COD_LIGACAO ")
			sSql.Append("	,COD_SOS_LIGACAO ")
			sSql.Append("	,COMPLEMENTO ")
			sSql.Append("	,CONVENIO ")
			sSql.Append("	,CPF ")
			sSql.Append("	,DATA_NASCIMENTO ")
			sSql.Append("	,DATAHORA ")
			sSql.Append("	,ENDERECO_IP ")
			sSql.Append("	,FCM_REGISTRATION ")
			sSql.Append("	,IDENTIFICADOR ")
			sSql.Append("	,LATITUDE ")
			sSql.Append("	,LATITUDE_APP ")
			sSql.Append("	,LOGRADOURO ")
			sSql.Append("	,LONGITUDE ")
			sSql.Append("	,LONGITUDE_APP ")
			sSql.Append("	,NOME ")
			sSql.Append("	,NUMERAL ")
			sSql.Append("	,OUTRA_PESSOA ")
			sSql.Append("	,QUEIXA ")
			sSql.Append("	,REFERENCIA ")
			sSql.Append("	,SEXO ")
			sSql.Append("	,SISTEMA ")
			sSql.Append("	,TELEFONE1 ")
			sSql.Append("	,TELEFONE2 ")
			sSql.Append("	,UF ")
			sSql.Append("FROM	SOS_LIGACOES P ")
			Return sSql.ToString()
		End Function
 
		''' <summary>
		''' Copies the current reader row into obj's fields by column name. A NULL text column
		''' becomes String.Empty, while NULL in the numeric, date and bit columns becomes Nothing.
		''' After a load, therefore, the text fields are never Nothing, but the nullable ones can
		''' be. Each value comes from the reader as Object and relies on Visual Basic's implicit
		''' conversion to the field's type.
		''' </summary>
		Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSOSLigacao)
			If Not oDR("BAIRRO") Is DBNull.Value Then
				obj._Bairro = oDR("BAIRRO")
			Else
				obj._Bairro = String.Empty
			End If
			If Not oDR("CARTEIRA") Is DBNull.Value Then
				obj._Carteira = oDR("CARTEIRA")
			Else
				obj._Carteira = String.Empty
			End If
			If Not oDR("CHAVE1") Is DBNull.Value Then
				obj._Chave1 = oDR("CHAVE1")
			Else
				obj._Chave1 = String.Empty
			End If
			If Not oDR("CHAVE2") Is DBNull.Value Then
				obj._Chave2 = oDR("CHAVE2")
			Else
				obj._Chave2 = String.Empty
			End If
			If Not oDR("CIDADE") Is DBNull.Value Then
				obj._Cidade = oDR("CIDADE")
			Else
				obj._Cidade = String.Empty
			End If
			If Not oDR("COD_LIGACAO") Is DBNull.Value Then
				obj._CodLigacao = oDR("COD_LIGACAO")
			Else
				obj._CodLigacao = Nothing
			End If
			' _CodSosLigacao is what Salva checks to choose between UPDATE and INSERT, so an
			' object loaded here saves as an update of this row.
			If Not oDR("COD_SOS_LIGACAO") Is DBNull.Value Then
				obj._CodSosLigacao = oDR("COD_SOS_LIGACAO")
			Else
				obj._CodSosLigacao = Nothing
			End If
			If Not oDR("COMPLEMENTO") Is DBNull.Value Then
				obj._Complemento = oDR("COMPLEMENTO")
			Else
				obj._Complemento = String.Empty
			End If
			If Not oDR("CONVENIO") Is DBNull.Value Then
				obj._Convenio = oDR("CONVENIO")
			Else
				obj._Convenio = String.Empty
			End If
			If Not oDR("CPF") Is DBNull.Value Then
				obj._Cpf = oDR("CPF")
			Else
				obj._Cpf = String.Empty
			End If
			If Not oDR("DATA_NASCIMENTO") Is DBNull.Value Then
				obj._DataNascimento = oDR("DATA_NASCIMENTO")
			Else
				obj._DataNascimento = Nothing
			End If
			If Not oDR("DATAHORA") Is DBNull.Value Then
				obj._Datahora = oDR("DATAHORA")
			Else
				obj._Datahora = Nothing
			End If
			If Not oDR("ENDERECO_IP") Is DBNull.Value Then
				obj._EnderecoIP = oDR("ENDERECO_IP")
			Else
				obj._EnderecoIP = String.Empty
			End If
			If Not oDR("FCM_REGISTRATION") Is DBNull.Value Then
				obj._FcmRegistration = oDR("FCM_REGISTRATION")
			Else
				obj._FcmRegistration = String.Empty
			End If
			If Not oDR("IDENTIFICADOR") Is DBNull.Value Then
				obj._Identificador = oDR("IDENTIFICADOR")
			Else
				obj._Identificador = String.Empty
			End If
			If Not oDR("LATITUDE") Is DBNull.Value Then
				obj._Latitude = oDR("LATITUDE")
			Else
				obj._Latitude = Nothing
			End If
			If Not oDR("LATITUDE_APP") Is DBNull.Value Then
				obj._LatitudeApp = oDR("LATITUDE_APP")
			Else
				obj._LatitudeApp = Nothing
			End If
			If Not oDR("LOGRADOURO") Is DBNull.Value Then
				obj._Logradouro = oDR("LOGRADOURO")
			Else
				obj._Logradouro = String.Empty
			End If
			If Not oDR("LONGITUDE") Is DBNull.Value Then
				obj._Longitude = oDR("LONGITUDE")
			Else
				obj._Longitude = Nothing
			End If
			If Not oDR("LONGITUDE_APP") Is DBNull.Value Then
				obj._LongitudeApp = oDR("LONGITUDE_APP")
			Else
				obj._LongitudeApp = Nothing
			End If
			If Not oDR("NOME") Is DBNull.Value Then
				obj._Nome = oDR("NOME")
			Else
				obj._Nome = String.Empty
			End If
			If Not oDR("NUMERAL") Is DBNull.Value Then
				obj._Numeral = oDR("NUMERAL")
			Else
				obj._Numeral = String.Empty
			End If
			If Not oDR("OUTRA_PESSOA") Is DBNull.Value Then
				obj._OutraPessoa = oDR("OUTRA_PESSOA")
			Else
				obj._OutraPessoa = Nothing
			End If
			If Not oDR("QUEIXA") Is DBNull.Value Then
				obj._Queixa = oDR("QUEIXA")
			Else
				obj._Queixa = String.Empty
			End If
			If Not oDR("REFERENCIA") Is DBNull.Value Then
				obj._Referencia = oDR("REFERENCIA")
			Else
				obj._Referencia = String.Empty
			End If
			If Not oDR("SEXO") Is DBNull.Value Then
				obj._Sexo = oDR("SEXO")
			Else
				obj._Sexo = String.Empty
			End If
			If Not oDR("SISTEMA") Is DBNull.Value Then
				obj._Sistema = oDR("SISTEMA")
			Else
				obj._Sistema = Nothing
			End If
			If Not oDR("TELEFONE1") Is DBNull.Value Then
				obj._Telefone1 = oDR("TELEFONE1")
			Else
				obj._Telefone1 = String.Empty
			End If
			If Not oDR("TELEFONE2") Is DBNull.Value Then
				obj._Telefone2 = oDR("TELEFONE2")
			Else
				obj._Telefone2 = String.Empty
			End If
			If Not oDR("UF") Is DBNull.Value Then
				obj._UF = oDR("UF")
			Else
				obj._UF = String.Empty
			End If
		End Sub
#End Region

#Region "Save"
		''' <summary>
		''' Inserts obj when _CodSosLigacao has no value; otherwise it updates the row with that
		''' code. After an insert it stores the new identity back into obj. Values are read straight
		''' from obj's underscored fields. With no Trans, the connection comes from obj.CurrentDB
		''' and the work runs in a transaction of its own. With Trans, the caller's transaction is
		''' used and is left uncommitted.
		''' </summary>
		Public Shared Sub Salva(ByRef obj As BOSOSLigacao, Optional Trans As Object = Nothing)
			Dim oConn As SqlConnection = Nothing, oCmd As SqlCommand, sSql As StringBuilder
			Dim oEx As ApplicationException = Nothing, bExternalTrans As Boolean

			If Trans Is Nothing Then
				bExternalTrans = False
				Try
					oConn = DBControl.GetDBConnection(obj.CurrentDB)
				Catch ex As Exception
					' A connection failure is thrown immediately; no transaction exists yet and
					' nothing needs releasing.
					Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabAPPLigacoesCompletadasSingular")), ex)
				End Try
			Else
				bExternalTrans = True
				oConn = Trans.Connection
			End If
 
			' Captured before anything runs, because the insert path assigns _CodSosLigacao and
			' the Finally below must know whether to undo that.
			Dim bInsere As Boolean = Not obj._CodSosLigacao.HasValue
			Try
				' bExternalTrans is True when the caller passed Trans, so "Not bExternalTrans" marks the
				' case where this method opened the transaction and must commit or roll it back
				' itself.
				If Not bExternalTrans Then
					' The new transaction is bound to every command below through
					' oCmd.Transaction, which SqlClient requires while a local transaction is
					' pending on the connection.
					Trans = oConn.BeginTransaction
				End If
				oCmd = New SqlCommand
				Using oCmd
					oCmd.Connection = oConn
					oCmd.Transaction = Trans
					sSql = New StringBuilder
					With oCmd
						' UPDATE path: every listed column is overwritten from obj, including
						' DATAHORA. The WHERE on the code is what lets the affected-row count
						' below detect that no row matched.
						If Not obj._CodSosLigacao Is Nothing Then
							sSql.Append("UPDATE SOS_LIGACOES SET ")
							sSql.Append("	BAIRRO = @BAIRRO ")
							sSql.Append("	,CARTEIRA = @CARTEIRA ")
							sSql.Append("	,CHAVE1 = @CHAVE1 ")
							sSql.Append("	,CHAVE2 = @CHAVE2 ")
							sSql.Append("	,CIDADE = @CIDADE ")
							sSql.Append("	,COD_LIGACAO = @COD_LIGACAO ")
							sSql.Append("	,COMPLEMENTO = @COMPLEMENTO ")
							sSql.Append("	,CONVENIO = @CONVENIO ")
							sSql.Append("	,CPF = @CPF ")
							sSql.Append("	,DATA_NASCIMENTO = @DATA_NASCIMENTO ")
							sSql.Append("	,DATAHORA = @DATAHORA ")
							sSql.Append("	,ENDERECO_IP = @ENDERECO_IP ")
							sSql.Append("	,FCM_REGISTRATION = @FCM_REGISTRATION ")
							sSql.Append("	,IDENTIFICADOR = @IDENTIFICADOR ")
							sSql.Append("	,LATITUDE = @LATITUDE ")
							sSql.Append("	,LATITUDE_APP = @LATITUDE_APP ")
							sSql.Append("	,LOGRADOURO = @LOGRADOURO ")
							sSql.Append("	,LONGITUDE = @LONGITUDE ")
							sSql.Append("	,LONGITUDE_APP = @LONGITUDE_APP ")
							sSql.Append("	,NOME = @NOME ")
							sSql.Append("	,NUMERAL = @NUMERAL ")
							sSql.Append("	,OUTRA_PESSOA = @OUTRA_PESSOA ")
							sSql.Append("	,QUEIXA = @QUEIXA ")
							sSql.Append("	,REFERENCIA = @REFERENCIA ")
							sSql.Append("	,SEXO = @SEXO ")
							sSql.Append("	,SISTEMA = @SISTEMA ")
							sSql.Append("	,TELEFONE1 = @TELEFONE1 ")
							sSql.Append("	,TELEFONE2 = @TELEFONE2 ")
							sSql.Append("	,UF = @UF ")
							sSql.Append("WHERE	COD_SOS_LIGACAO = @COD_SOS_LIGACAO ")
							.Parameters.AddWithValue("@COD_SOS_LIGACAO", obj._CodSosLigacao.Value)
							' DATAHORA is bound only on this path, because the INSERT text uses
							' getdate() instead. An update with _Datahora Nothing writes NULL to
							' the column.
							If obj._Datahora IsNot Nothing Then
								.Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
							Else
								.Parameters.Add("@DATAHORA", SqlDbType.DateTime)
								.Parameters("@DATAHORA").Value = DBNull.Value
							End If
						Else
							' INSERT path: COD_SOS_LIGACAO is not listed, so the server assigns
							' it, and DATAHORA takes the server's current time from getdate()
							' rather than a value from obj.
							sSql.Append("INSERT INTO SOS_LIGACOES( ")
							sSql.Append("	BAIRRO ")
							sSql.Append("	,CARTEIRA ")
							sSql.Append("	,CHAVE1 ")
							sSql.Append("	,CHAVE2 ")
							sSql.Append("	,CIDADE ")
							sSql.Append("	,COD_LIGACAO ")
							sSql.Append("	,COMPLEMENTO ")
							sSql.Append("	,CONVENIO ")
							sSql.Append("	,CPF ")
							sSql.Append("	,DATA_NASCIMENTO ")
							sSql.Append("	,ENDERECO_IP ")
							sSql.Append("	,FCM_REGISTRATION ")
							sSql.Append("	,IDENTIFICADOR ")
							sSql.Append("	,LATITUDE ")
							sSql.Append("	,LATITUDE_APP ")
							sSql.Append("	,LOGRADOURO ")
							sSql.Append("	,LONGITUDE ")
							sSql.Append("	,LONGITUDE_APP ")
							sSql.Append("	,NOME ")
							sSql.Append("	,NUMERAL ")
							sSql.Append("	,OUTRA_PESSOA ")
							sSql.Append("	,QUEIXA ")
							sSql.Append("	,REFERENCIA ")
							sSql.Append("	,SEXO ")
							sSql.Append("	,SISTEMA ")
							sSql.Append("	,TELEFONE1 ")
							sSql.Append("	,TELEFONE2 ")
							sSql.Append("	,UF ")
							sSql.Append("	,DATAHORA ")
							sSql.Append(") VALUES ( ")
							sSql.Append("	@BAIRRO ")
							sSql.Append("	,@CARTEIRA ")
							sSql.Append("	,@CHAVE1 ")
							sSql.Append("	,@CHAVE2 ")
							sSql.Append("	,@CIDADE ")
							sSql.Append("	,@COD_LIGACAO ")
							sSql.Append("	,@COMPLEMENTO ")
							sSql.Append("	,@CONVENIO ")
							sSql.Append("	,@CPF ")
							sSql.Append("	,@DATA_NASCIMENTO ")
							sSql.Append("	,@ENDERECO_IP ")
							sSql.Append("	,@FCM_REGISTRATION ")
							sSql.Append("	,@IDENTIFICADOR ")
							sSql.Append("	,@LATITUDE ")
							sSql.Append("	,@LATITUDE_APP ")
							sSql.Append("	,@LOGRADOURO ")
							sSql.Append("	,@LONGITUDE ")
							sSql.Append("	,@LONGITUDE_APP ")
							sSql.Append("	,@NOME ")
							sSql.Append("	,@NUMERAL ")
							sSql.Append("	,@OUTRA_PESSOA ")
							sSql.Append("	,@QUEIXA ")
							sSql.Append("	,@REFERENCIA ")
							sSql.Append("	,@SEXO ")
							sSql.Append("	,@SISTEMA ")
							sSql.Append("	,@TELEFONE1 ")
							sSql.Append("	,@TELEFONE2 ")
							sSql.Append("	,@UF ")
							sSql.Append("	,	getdate()	")
							sSql.Append(") ")
						End If
						' The parameters from here on serve both statements. A field that is
						' Nothing is sent as a typed DBNull.Value, because SqlClient treats a
						' parameter whose Value is Nothing as not supplied, whereas DBNull.Value
						' sends SQL NULL. An empty string is sent as an empty string, not as NULL.
						If obj._Bairro IsNot Nothing Then
							.Parameters.AddWithValue("@BAIRRO", obj._Bairro)
						Else
							.Parameters.Add("@BAIRRO", SqlDbType.VarChar)
							.Parameters("@BAIRRO").Value = DBNull.Value
						End If
						If obj._Carteira IsNot Nothing Then
							.Parameters.AddWithValue("@CARTEIRA", obj._Carteira)
						Else
							.Parameters.Add("@CARTEIRA", SqlDbType.VarChar)
							.Parameters("@CARTEIRA").Value = DBNull.Value
						End If
						If obj._Chave1 IsNot Nothing Then
							.Parameters.AddWithValue("@CHAVE1", obj._Chave1)
						Else
							.Parameters.Add("@CHAVE1", SqlDbType.VarChar)
							.Parameters("@CHAVE1").Value = DBNull.Value
						End If
						If obj._Chave2 IsNot Nothing Then
							.Parameters.AddWithValue("@CHAVE2", obj._Chave2)
						Else
							.Parameters.Add("@CHAVE2", SqlDbType.VarChar)
							.Parameters("@CHAVE2").Value = DBNull.Value
						End If
						If obj._Cidade IsNot Nothing Then
							.Parameters.AddWithValue("@CIDADE", obj._Cidade)
						Else
							.Parameters.Add("@CIDADE", SqlDbType.VarChar)
							.Parameters("@CIDADE").Value = DBNull.Value
						End If
						If obj._CodLigacao IsNot Nothing Then
							.Parameters.AddWithValue("@COD_LIGACAO", obj._CodLigacao.Value)
						Else
							.Parameters.Add("@COD_LIGACAO", SqlDbType.Int)
							.Parameters("@COD_LIGACAO").Value = DBNull.Value
						End If
						If obj._Complemento IsNot Nothing Then
							.Parameters.AddWithValue("@COMPLEMENTO", obj._Complemento)
						Else
							.Parameters.Add("@COMPLEMENTO", SqlDbType.VarChar)
							.Parameters("@COMPLEMENTO").Value = DBNull.Value
						End If
						If obj._Convenio IsNot Nothing Then
							.Parameters.AddWithValue("@CONVENIO", obj._Convenio)
						Else
							.Parameters.Add("@CONVENIO", SqlDbType.VarChar)
							.Parameters("@CONVENIO").Value = DBNull.Value
						End If
						If obj._Cpf IsNot Nothing Then
							.Parameters.AddWithValue("@CPF", obj._Cpf)
						Else
							.Parameters.Add("@CPF", SqlDbType.VarChar)
							.Parameters("@CPF").Value = DBNull.Value
						End If
						If obj._DataNascimento IsNot Nothing Then
							.Parameters.AddWithValue("@DATA_NASCIMENTO", obj._DataNascimento.Value)
						Else
							.Parameters.Add("@DATA_NASCIMENTO", SqlDbType.DateTime)
							.Parameters("@DATA_NASCIMENTO").Value = DBNull.Value
						End If
						If obj._EnderecoIP IsNot Nothing Then
							.Parameters.AddWithValue("@ENDERECO_IP", obj._EnderecoIP)
						Else
							.Parameters.Add("@ENDERECO_IP", SqlDbType.VarChar)
							.Parameters("@ENDERECO_IP").Value = DBNull.Value
						End If
						If obj._FcmRegistration IsNot Nothing Then
							.Parameters.AddWithValue("@FCM_REGISTRATION", obj._FcmRegistration)
						Else
							.Parameters.Add("@FCM_REGISTRATION", SqlDbType.VarChar)
							.Parameters("@FCM_REGISTRATION").Value = DBNull.Value
						End If
						If obj._Identificador IsNot Nothing Then
							.Parameters.AddWithValue("@IDENTIFICADOR", obj._Identificador)
						Else
							.Parameters.Add("@IDENTIFICADOR", SqlDbType.VarChar)
							.Parameters("@IDENTIFICADOR").Value = DBNull.Value
						End If
						' For the coordinates, the NULL case declares Real; with a value,
						' AddWithValue infers the type from the field itself.
						If obj._Latitude IsNot Nothing Then
							.Parameters.AddWithValue("@LATITUDE", obj._Latitude.Value)
						Else
							.Parameters.Add("@LATITUDE", SqlDbType.Real)
							.Parameters("@LATITUDE").Value = DBNull.Value
						End If
						If obj._LatitudeApp IsNot Nothing Then
							.Parameters.AddWithValue("@LATITUDE_APP", obj._LatitudeApp.Value)
						Else
							.Parameters.Add("@LATITUDE_APP", SqlDbType.Real)
							.Parameters("@LATITUDE_APP").Value = DBNull.Value
						End If
						If obj._Logradouro IsNot Nothing Then
							.Parameters.AddWithValue("@LOGRADOURO", obj._Logradouro)
						Else
							.Parameters.Add("@LOGRADOURO", SqlDbType.VarChar)
							.Parameters("@LOGRADOURO").Value = DBNull.Value
						End If
						If obj._Longitude IsNot Nothing Then
							.Parameters.AddWithValue("@LONGITUDE", obj._Longitude.Value)
						Else
							.Parameters.Add("@LONGITUDE", SqlDbType.Real)
							.Parameters("@LONGITUDE").Value = DBNull.Value
						End If
						If obj._LongitudeApp IsNot Nothing Then
							.Parameters.AddWithValue("@LONGITUDE_APP", obj._LongitudeApp.Value)
						Else
							.Parameters.Add("@LONGITUDE_APP", SqlDbType.Real)
							.Parameters("@LONGITUDE_APP").Value = DBNull.Value
						End If
						If obj._Nome IsNot Nothing Then
							.Parameters.AddWithValue("@NOME", obj._Nome)
						Else
							.Parameters.Add("@NOME", SqlDbType.VarChar)
							.Parameters("@NOME").Value = DBNull.Value
						End If
						If obj._Numeral IsNot Nothing Then
							.Parameters.AddWithValue("@NUMERAL", obj._Numeral)
						Else
							.Parameters.Add("@NUMERAL", SqlDbType.VarChar)
							.Parameters("@NUMERAL").Value = DBNull.Value
						End If
						If obj._OutraPessoa IsNot Nothing Then
							.Parameters.AddWithValue("@OUTRA_PESSOA", obj._OutraPessoa.Value)
						Else
							' OUTRA_PESSOA is the one parameter declared as Bit for its NULL case.
							.Parameters.Add("@OUTRA_PESSOA", SqlDbType.Bit)
							.Parameters("@OUTRA_PESSOA").Value = DBNull.Value
						End If
						If obj._Queixa IsNot Nothing Then
							.Parameters.AddWithValue("@QUEIXA", obj._Queixa)
						Else
							.Parameters.Add("@QUEIXA", SqlDbType.VarChar)
							.Parameters("@QUEIXA").Value = DBNull.Value
						End If
						If obj._Referencia IsNot Nothing Then
							.Parameters.AddWithValue("@REFERENCIA", obj._Referencia)
						Else
							.Parameters.Add("@REFERENCIA", SqlDbType.VarChar)
							.Parameters("@REFERENCIA").Value = DBNull.Value
						End If
						If obj._Sexo IsNot Nothing Then
							.Parameters.AddWithValue("@SEXO", obj._Sexo)
						Else
							.Parameters.Add("@SEXO", SqlDbType.VarChar)
							.Parameters("@SEXO").Value = DBNull.Value
						End If
						If obj._Sistema IsNot Nothing Then
							.Parameters.AddWithValue("@SISTEMA", obj._Sistema.Value)
						Else
							.Parameters.Add("@SISTEMA", SqlDbType.Int)
							.Parameters("@SISTEMA").Value = DBNull.Value
						End If
						If obj._Telefone1 IsNot Nothing Then
							.Parameters.AddWithValue("@TELEFONE1", obj._Telefone1)
						Else
							.Parameters.Add("@TELEFONE1", SqlDbType.VarChar)
							.Parameters("@TELEFONE1").Value = DBNull.Value
						End If
						If obj._Telefone2 IsNot Nothing Then
							.Parameters.AddWithValue("@TELEFONE2", obj._Telefone2)
						Else
							.Parameters.Add("@TELEFONE2", SqlDbType.VarChar)
							.Parameters("@TELEFONE2").Value = DBNull.Value
						End If
						If obj._UF IsNot Nothing Then
							.Parameters.AddWithValue("@UF", obj._UF)
						Else
							' UF is the only text parameter declared as Char rather than VarChar
							' for its NULL case.
							.Parameters.Add("@UF", SqlDbType.Char)
							.Parameters("@UF").Value = DBNull.Value
						End If
 
						.CommandText = sSql.ToString()
                        ' For the UPDATE this is the number of rows carrying the code; for the
                        ' INSERT it is normally 1.
                        Dim nRows As Integer = .ExecuteNonQuery()
                        If nRows = 0 Then
                            ' concorrencia otimista - nenhuma linha alterada após WHERE (chave primaria)
                            ' -  outro usuario alterou o registro antes que este usuário o tivesse salvo e neste caso devemos emitir uma mensagem de erro
                            ' o aplicativo cliente precisa tratar este erro recarregando o registro e permitindo que o usuário refaça as mudanças necessárias
                            oEx = New ApplicationException("SOSLigação:" & "Este registro foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                            ' Unlike the Catch blocks, this path does not throw here. It rolls
                            ' back a transaction it owns, and Exit Try leaves through the Using,
                            ' which disposes the command, and through the Finally, which clears an
                            ' insert's code and releases the connection. The error is thrown at
                            ' the end of the method. With a caller transaction nothing is rolled
                            ' back here, so the caller decides.
                            If Not bExternalTrans Then
                                Trans.Rollback()
                                Trans.Dispose()
                                Trans = Nothing
                            End If
                            Exit Try
                        End If
					End With
					' After a successful INSERT, SELECT @@IDENTITY runs on the same command,
					' connection and transaction and returns the last identity value created in
					' this session; CInt stores it as the object's new code. The parameters are
					' cleared so the identity query runs with none attached.
					If obj._CodSosLigacao Is Nothing Then
						oCmd.Parameters.Clear()
						oCmd.CommandText = "SELECT @@IDENTITY"
						obj._CodSosLigacao = CInt(oCmd.ExecuteScalar())
					End If
				End Using
				' Only a transaction this method opened is committed. A caller's transaction stays
				' open, so a newly assigned code becomes permanent only once the caller commits.
				If Not bExternalTrans Then
					Trans.Commit()
					Trans.Dispose()
					Trans = Nothing
				End If
			Catch ex As SqlException
                oEx = New ApplicationException("Erro durante a gravação em sos ligação. ", ex)
				' Rollback is attempted only while the transaction still has a connection.
				' SqlTransaction.Connection is Nothing once the transaction is no longer usable,
				' and rolling it back then would throw and hide the original error.
				If Not bExternalTrans AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
				End If
                ' Throwing from the Catch still runs the Finally, so the connection is released
                ' and an unsaved insert's code is cleared before the error reaches the caller.
                Throw oEx
			Catch ex As Exception
                oEx = New ApplicationException("Erro durante a gravação em sos ligação. ", ex)
				If Not bExternalTrans AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
				End If
                Throw oEx
			Finally
				' Example: if a new object's INSERT, identity lookup or commit fails,
				' _CodSosLigacao returns to Nothing even if the identity had already been stored.
				' A later Salva then retries as an INSERT instead of updating a row that was never
				' kept. For updates the code is never touched.
				If bInsere AndAlso oEx IsNot Nothing Then obj._CodSosLigacao = Nothing
				If Not bExternalTrans Then
					DBControl.ReleaseDBConnection(oConn)
				End If
			End Try
			' Reached with an error only from the zero-rows path, since both Catch blocks have
			' already thrown.
			If oEx IsNot Nothing Then
				Throw oEx
			End If
		End Sub
#End Region

#Region "Remove"
		''' <summary>
		''' Deletes the row whose COD_SOS_LIGACAO equals obj._CodSosLigacao, on the caller's
		''' transaction when Trans is given and on one of its own otherwise. The affected-row count
		''' is not checked, so deleting a row that no longer exists raises no error. obj is not
		''' changed, and its code still holds the deleted value afterwards.
		''' </summary>
		Public Shared Sub Remove(ByRef obj As BOSOSLigacao, Optional Trans As Object = Nothing)
			Dim oConn As SqlConnection = Nothing, oCmd As SqlCommand, sSql As StringBuilder
			Dim oEx As ApplicationException = Nothing, bExternalTrans As Boolean

			If Trans Is Nothing Then
				bExternalTrans = False
				Try
					' The database comes from obj.CurrentDB, as in Carrega and Salva.
					oConn = DBControl.GetDBConnection(obj.CurrentDB)
				Catch ex As Exception
					Throw New ApplicationException("SOSLigação: Erro durante a conexão com o banco de dados. ", ex)
				End Try
			Else
				bExternalTrans = True
				oConn = Trans.Connection
			End If

			Try
				' Same ownership pattern as Salva: an own transaction is opened here and committed
				' or rolled back below, while a caller's transaction is only used.
				If Not bExternalTrans Then
					Trans = oConn.BeginTransaction
				End If
				oCmd = New SqlCommand
				Using oCmd
					oCmd.Connection = oConn
					oCmd.Transaction = Trans
					sSql = New StringBuilder
					sSql.Append("DELETE FROM SOS_LIGACOES ")
					sSql.Append("WHERE	COD_SOS_LIGACAO = @COD_SOS_LIGACAO ")
					' Reading .Value of an empty code throws inside the Try. An object that was
					' never saved therefore ends with the generic removal message, and any
					' transaction this method owns is rolled back.
					oCmd.Parameters.AddWithValue("@COD_SOS_LIGACAO", obj._CodSosLigacao.Value)
					oCmd.CommandText = sSql.ToString()
					oCmd.ExecuteNonQuery()
				End Using
				If Not bExternalTrans Then
					Trans.Commit()
					Trans.Dispose()
					Trans = Nothing
				End If
			Catch ex As SqlException
				' A SqlException whose Number equals SQL_POSSUI_DEPENDENCIAS gets the dependency
				' message, and any other SQL error gets the generic one; the original exception is
				' kept as InnerException in both cases.
				If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
					' erro de chave estrangeira
					oEx = New ApplicationException("Este registro de sos ligação não pode ser removido porque outros objetos dependem dele.", ex)
				Else
					oEx = New ApplicationException("Erro durante a remoção de registro em sos ligação. ", ex)
				End If
				If Not bExternalTrans AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
				End If
			Catch ex As Exception
				oEx = New ApplicationException("Erro durante a remoção de registro em sos ligação. ", ex)
				If Not bExternalTrans AndAlso Trans IsNot Nothing Then
					If Trans.Connection IsNot Nothing Then Trans.Rollback()
					Trans.Dispose()
					Trans = Nothing
				End If
			End Try
			' Unlike Salva, the Catch blocks here only store the error, so this release always
			' runs before the throw below.
			If Not bExternalTrans Then
				DBControl.ReleaseDBConnection(oConn)
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
        End Sub

        ''' <summary>
        ''' Deletes every row matching filtro, using the same conditions MontaFiltros builds for
        ''' CarregaArray; running CarregaArray with the same filter shows which rows the delete
        ''' would affect. Without Trans it always connects to eDatabases.Producao, because there is
        ''' no database argument.
        ''' </summary>
        Public Shared Sub Remove(ByVal filtro As FiltroSOSLigacao, Optional Trans As Object = Nothing)
            Dim oConn As SqlConnection = Nothing, oCmd As SqlCommand, sSql As StringBuilder
            Dim oEx As ApplicationException = Nothing, bExternalTrans As Boolean

            If Trans Is Nothing Then
                bExternalTrans = False
                Try
                    oConn = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException("SOSLigação: Erro durante a conexão com o banco de dados. ", ex)
                End Try
            Else
                bExternalTrans = True
                oConn = Trans.Connection
            End If

            Try
                If Not bExternalTrans Then
                    Trans = oConn.BeginTransaction
                End If
                oCmd = New SqlCommand
                Using oCmd
                    oCmd.Connection = oConn
                    oCmd.Transaction = Trans
                    sSql = New StringBuilder
                    ' The DELETE P FROM SOS_LIGACOES P form declares the alias that MontaFiltros'
                    ' P. conditions need; a plain DELETE FROM SOS_LIGACOES would leave P
                    ' undefined.
                    sSql.Append("DELETE P FROM SOS_LIGACOES P ")
                    ' Starts False because the DELETE text has no WHERE yet, so the first filter
                    ' adds one.
                    Dim bWhere as Boolean = false
                    MontaFiltros(filtro, sSql, oCmd, bWhere)

                    oCmd.CommandText = sSql.ToString()
                    ' The count of deleted rows is discarded, so a filter that matches nothing
                    ' completes without error.
                    oCmd.ExecuteNonQuery()
                End Using
                If Not bExternalTrans Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As SqlException
                ' Same classification as the single-row Remove: the dependency message when Number
                ' equals SQL_POSSUI_DEPENDENCIAS, and the generic message otherwise.
                If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                    ' erro de chave estrangeira
                    oEx = New ApplicationException("Este registro de sos ligação não pode ser removido porque outros objetos dependem dele.", ex)
                Else
                    oEx = New ApplicationException("Erro durante a remoção de registro em sos ligação. ", ex)
                End If
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As Exception
                oEx = New ApplicationException("Erro durante a remoção de registro em sos ligação. ", ex)
                If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try
            ' Release happens before the throw, and only for a connection this method obtained.
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(oConn)
            End If
            If oEx IsNot Nothing Then
                Throw oEx
            End If
        End Sub
#End Region
	End Class
End Namespace
