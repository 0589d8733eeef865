' Reads and writes rows of the CHAMADOS_GTLOC table as BOChamadoGtLoc objects. It can load one row
' by key, load a filtered list, insert or update a row, and delete a row. SqlSelect supplies the
' column list to both loaders, and CarregaDR reads those same columns by name, so a column change
' must be made in the SELECT, CarregaDR and Salva together. Each public method either borrows the
' connection of a transaction the caller passes in or opens its own connection, and releases only
' a connection it opened itself. Updates use optimistic concurrency: the TSTAMP is read as INT
' when a row is loaded and compared again when the row is written.
Imports SAPHPBO
Imports System.Data.SqlClient
Imports SAPHCloud
Imports TeldeRex

Public Class DBChamadoGtLoc

    Friend BOChamadoGtLoc As Object

    ''' <summary>
    ''' Carrega objeto utilizando as chaves primárias
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="CodChamadoGtLoc"></param>
    ''' <param name="Trans"></param>
    ''' <param name="oDatabase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Carrega(ByRef obj As BOChamadoGtLoc, CodChamadoGtLoc As Integer, Optional ByVal Trans As Object = Nothing, Optional oDatabase As Nullable(Of eDatabases) = Nothing) As Boolean
        ' Returns True and fills obj when a row with the key exists. Returns False and leaves obj
        ' untouched when it does not. oDatabase overrides obj.CurrentDB for the connection, but
        ' both are ignored when Trans is given, because the caller's connection is used instead.
        Dim Bd As SqlConnection = Nothing
        Dim Sql As Text.StringBuilder
        Dim Err As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim Achou As Boolean = False

        ' With an outside transaction the caller owns the connection, so it is neither opened nor
        ' released here.
        If Trans Is Nothing Then
            Try
                Dim iDataBase As eDatabases = obj.CurrentDB
                If oDatabase.HasValue Then iDataBase = oDatabase.Value
                Bd = DBControl.GetDBConnection(iDataBase)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSSingular")), ex)
            End Try
        Else
            Bd = Trans.Connection
        End If
        Try
            Sql = New Text.StringBuilder
            ' The SqlSelect text ends with a space after the table alias, so the WHERE clause can
            ' be appended directly.
            Sql.Append(SqlSelect)
            Sql.Append("WHERE  COD_CHAMADO_GTLOC = @COD_CHAMADO_GTLOC ")

            Using Cmd As SqlCommand = New SqlCommand(Sql.ToString, Bd)
                Cmd.Parameters.AddWithValue("@COD_CHAMADO_GTLOC", CodChamadoGtLoc)
                ' SqlClient refuses to run a command on a connection with an open local
                ' transaction unless the command is enlisted in it.
                If Trans IsNot Nothing Then Cmd.Transaction = Trans
                DR = Cmd.ExecuteReader()
                ' Only the first row is read, since the key identifies at most one row.
                If DR.Read Then
                    Achou = True
                    CarregaDR(DR, obj)
                End If
                DR.Close()
            End Using
        Catch ex As Exception
            ' The error is stored rather than thrown so that the connection release below still
            ' runs. It is thrown only after cleanup.
            Call DBControl.FechaDataReader(DR)
            Err = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOSGtLocSingular")), ex)
        End Try
        If Trans Is Nothing Then Call DBControl.ReleaseDBConnection(Bd)

        If Err IsNot Nothing Then Throw Err
        Return Achou
    End Function

    ''' <summary>
    ''' Cria os filtros a serem utilizados pelos métodos
    ''' </summary>
    ''' <param name="Filtro"></param>
    ''' <param name="sb"></param>
    ''' <param name="oCmd"></param>
    ''' <param name="bWhere"></param>
    ''' <remarks></remarks>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroChamadoGtLoc, ByRef sb As Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' A Nothing filter adds no criteria. bWhere is ByRef so the caller knows whether a WHERE
        ' clause exists. The first criterion that is set writes " WHERE " and every later one
        ' writes " AND ". Each placeholder appended to sb gets a matching parameter on oCmd, so
        ' the text and the parameters must be changed in pairs.
        If Filtro Is Nothing Then Exit Sub

        If Filtro.CodChamadoGtLoc.HasValue Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CHAMADO_GTLOC = @CodChamado_GTLOC ")
            oCmd.Parameters.AddWithValue("@CodChamado_GTLOC", Filtro.CodChamadoGtLoc.Value)
        End If

        If Filtro.CodChamadoGtLocI.HasValue Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CHAMADO_GTLOC >= @CodChamadoGTLOCI ")
            oCmd.Parameters.AddWithValue("@CodChamadoGTLOCI", Filtro.CodChamadoGtLocI.Value)
        End If

        If Filtro.CodChamadoGtLocF.HasValue Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CHAMADO_GTLOC <= @CodChamadoGTLOCF ")
            oCmd.Parameters.AddWithValue("@CodChamadoGTLOCF", Filtro.CodChamadoGtLocF.Value)
        End If

        If Filtro.CodChamado.HasValue Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CHAMADO = @CodChamado ")
            oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
        End If


        If Filtro.CodChamadoI.HasValue Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")
            oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
        End If

        If Filtro.CodChamadoF.HasValue Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")
            oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
        End If

        ' Latitude, Longitude and Raio filter by exact equality with the stored value, not by
        ' distance.
        If Filtro.Latitude.HasValue Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LATITUDE = @Latitude ")
            oCmd.Parameters.AddWithValue("@Latitude", Filtro.Latitude)
        End If

        If Filtro.Longitude.HasValue Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LONGITUDE = @Longitude ")
            oCmd.Parameters.AddWithValue("@Longitude", Filtro.Longitude)
        End If
        If Filtro.Raio.HasValue Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.RAIO = @Raio ")
            oCmd.Parameters.AddWithValue("@Raio", Filtro.Raio)
        End If

        ' An empty string is treated like Nothing, so these text filters cannot select rows whose
        ' column holds an empty string.
        If Not String.IsNullOrEmpty(Filtro.Cidade) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.CIDADE = @Cidade ")
            oCmd.Parameters.AddWithValue("@Cidade", Filtro.Cidade)
        End If

        If Not String.IsNullOrEmpty(Filtro.Bairro) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.BAIRRO = @Bairro ")
            oCmd.Parameters.AddWithValue("@Bairro", Filtro.Bairro)
        End If

        If Not String.IsNullOrEmpty(Filtro.Logradouro) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LOGRADOURO = @Logradouro ")
            oCmd.Parameters.AddWithValue("@Logradouro", Filtro.Logradouro)
        End If

        If Not String.IsNullOrEmpty(Filtro.Numeral) Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.NUMERAL = @Numeral ")
            oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
        End If

        If Filtro.Timestamp.HasValue Then
            If bWhere = False Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The value is formatted straight into the SQL text rather than bound as a parameter.
            ' For example, a Timestamp of 5000 appends " CAST(P.[TSTAMP] AS INT) > 5000 ", which
            ' returns rows whose INT stamp is greater than 5000.
            sb.AppendFormat(" CAST(P.[TSTAMP] AS INT) > {0} ", Filtro.Timestamp.Value)
        End If
    End Sub

    Protected Shared Function SqlSelect() As String
        ' The text starts with the word SELECT, which CarregaList rewrites to add TOP. It has no
        ' WHERE, so callers append their own. The NOLOCK hint lets reads see uncommitted changes
        ' from other transactions.
        Dim sb As New Text.StringBuilder

        sb.Append("SELECT	COD_CHAMADO_GTLOC ")
        sb.Append("	,COD_CHAMADO ")
        sb.Append("	,LATITUDE ")
        sb.Append("	,LONGITUDE ")
        sb.Append("	,RAIO ")
        sb.Append("	,CIDADE ")
        sb.Append("	,BAIRRO ")
        sb.Append("	,LOGRADOURO ")
        sb.Append("	,NUMERAL ")
        ' TSTAMP is returned as INT so it fits the Integer? field and can be compared as INT for the
        ' concurrency check in Salva.
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	CHAMADOS_GTLOC P with (NOLOCK) ")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Carrega as propriedades do objeto com os valores do DataReader
    ''' </summary>
    ''' <param name="oDR"></param>
    ''' <param name="obj"></param>
    ''' <remarks></remarks>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOChamadoGtLoc)

        ' Columns are read by name, so their order in SqlSelect does not matter. A DBNull value
        ' becomes Nothing. DirectCast to Integer? only unboxes an Int32, so a column of any other
        ' SQL type would raise InvalidCastException here.
        If oDR("COD_CHAMADO_GTLOC") IsNot DBNull.Value Then
            obj._CodChamadoGtLoc = DirectCast(oDR("COD_CHAMADO_GTLOC"), Integer?)
        Else
            obj._CodChamadoGtLoc = Nothing
        End If


        If oDR("COD_CHAMADO") IsNot DBNull.Value Then
            obj._CodChamado = DirectCast(oDR("COD_CHAMADO"), Integer?)
        Else
            obj._CodChamado = Nothing
        End If


        ' LATITUDE and LONGITUDE must arrive as Double, which is a SQL float, and RAIO as Decimal,
        ' for these casts to succeed.
        If oDR("LATITUDE") IsNot DBNull.Value Then
            obj._Latitude = DirectCast(oDR("LATITUDE"), Double?)
        Else
            obj._Latitude = Nothing
        End If


        If oDR("LONGITUDE") IsNot DBNull.Value Then
            obj._Longitude = DirectCast(oDR("LONGITUDE"), Double?)
        Else
            obj._Longitude = Nothing
        End If

        If oDR("RAIO") IsNot DBNull.Value Then
            obj._Raio = DirectCast(oDR("RAIO"), Decimal?)
        Else
            obj._Raio = Nothing
        End If

        If oDR("CIDADE") IsNot DBNull.Value Then
            obj._Cidade = CStr(oDR("CIDADE"))
        Else
            obj._Cidade = Nothing
        End If

        If oDR("BAIRRO") IsNot DBNull.Value Then
            obj._Bairro = CStr(oDR("BAIRRO"))
        Else
            obj._Bairro = Nothing
        End If

        If oDR("LOGRADOURO") IsNot DBNull.Value Then
            obj._Logradouro = CStr(oDR("LOGRADOURO"))
        Else
            obj._Logradouro = Nothing
        End If

        ' A NULL NUMERAL becomes String.Empty, unlike the other text columns, which become
        ' Nothing. Salva writes an empty string back as NULL, so a NULL value survives a load and
        ' save unchanged.
        If oDR("NUMERAL") IsNot DBNull.Value Then
            obj._Numeral = CStr(oDR("NUMERAL"))
        Else
            obj._Numeral = String.Empty
        End If

        If oDR("TSTAMP") IsNot DBNull.Value Then
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Grava o registro no banco de dados.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="Trans">Uma transação externa pode ser utilizada</param>
    ''' <remarks></remarks>
    Public Shared Sub Salva(ByRef obj As BOChamadoGtLoc, Optional ByVal Trans As Object = Nothing)

        ' VemDeFora is True when the caller supplied Trans. In that case this method neither
        ' begins, commits nor rolls back a transaction, and it does not release the connection.
        Dim Bd As SqlConnection = Nothing
        Dim Sql As Text.StringBuilder
        Dim Err As ApplicationException = Nothing
        Dim Incluindo As Boolean
        Dim VemDeFora As Boolean

        If Trans Is Nothing Then
            VemDeFora = False
            Try
                Bd = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSGtLocSingular")), ex)
            End Try
        Else
            VemDeFora = True
            Bd = Trans.Connection
        End If


        Try
            If VemDeFora = False Then
                ' The method's own transaction lets the write and the stamp read-back commit or
                ' roll back together.
                Trans = Bd.BeginTransaction
            End If

            Using Cmd As SqlCommand = New SqlCommand
                Cmd.Connection = Bd
                Cmd.Transaction = Trans

                Sql = New Text.StringBuilder
                With Cmd
                    ' There are three cases. With no key, a plain insert runs and the generated
                    ' key is read back. If SaveAs is set and COD_CHAMADO is present, the row is
                    ' inserted as a copy. Otherwise the row is updated. A SaveAs object with a key
                    ' but no COD_CHAMADO therefore takes the update path.
                    If obj._CodChamadoGtLoc Is Nothing OrElse (obj.SaveAs And obj._CodChamado IsNot Nothing) Then
                        Incluindo = True
                        Sql.Append("INSERT INTO CHAMADOS_GTLOC( ")
                        Sql.Append("	COD_CHAMADO ")
                        Sql.Append("	,LATITUDE ")
                        Sql.Append("	,LONGITUDE ")
                        Sql.Append("	,RAIO ")
                        Sql.Append("	,CIDADE ")
                        Sql.Append("	,BAIRRO ")
                        Sql.Append("	,LOGRADOURO ")
                        Sql.Append("	,NUMERAL ")
                        Sql.Append(") VALUES ( ")
                        Sql.Append("	@COD_CHAMADO ")
                        Sql.Append("	,@LATITUDE ")
                        Sql.Append("	,@LONGITUDE ")
                        Sql.Append("	,@RAIO ")
                        Sql.Append("	,@CIDADE ")
                        Sql.Append("	,@BAIRRO ")
                        Sql.Append("	,@LOGRADOURO ")
                        Sql.Append("	,@NUMERAL ")
                        Sql.Append(") ")
                        ' A SaveAs copy that already has a key, such as key 7 with COD_CHAMADO 3,
                        ' is inserted with COD_CHAMADO_GTLOC = 7 given explicitly. Incluindo is
                        ' False, so no generated key is fetched afterwards.
                        If obj.SaveAs AndAlso obj._CodChamadoGtLoc IsNot Nothing Then
                            Incluindo = False
                            ' The key column is added right after LATITUDE in both the column list
                            ' and the value list, which keeps the two lists aligned. The text
                            ' ",LATITUDE" does not occur inside ",@LATITUDE", so each Replace
                            ' touches only its own list.
                            Sql.Replace(",LATITUDE", ",LATITUDE ,COD_CHAMADO_GTLOC ")
                            Sql.Replace(",@LATITUDE", ",@LATITUDE ,@COD_CHAMADO_GTLOC ")
                        End If
                    Else
                        Sql.Append("UPDATE CHAMADOS_GTLOC SET ")
                        Sql.Append("	LATITUDE = @LATITUDE ")
                        Sql.Append("	,LONGITUDE = @LONGITUDE ")
                        Sql.Append("	,RAIO = @RAIO ")
                        Sql.Append("	,CIDADE = @CIDADE ")
                        Sql.Append("	,BAIRRO = @BAIRRO ")
                        Sql.Append("	,LOGRADOURO = @LOGRADOURO ")
                        Sql.Append("	,NUMERAL = @NUMERAL ")
                        ' COD_CHAMADO is not in the SET list but is part of the match. If the
                        ' object's COD_CHAMADO differs from the stored one, zero rows are updated
                        ' and this is reported like a concurrency conflict.
                        Sql.Append("WHERE	COD_CHAMADO_GTLOC = @COD_CHAMADO_GTLOC ")
                        .Parameters.AddWithValue("@COD_CHAMADO_GTLOC", obj._CodChamadoGtLoc.Value)
                        Sql.Append("AND	COD_CHAMADO = @COD_CHAMADO ")
                        ' The update matches only while the row's rowversion still equals the
                        ' stamp read at load time. SqlSelect casts TSTAMP to INT, so the row's
                        ' stamp is cast to INT here too. Any write in between makes this
                        ' match zero rows.
                        Sql.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' A SaveAs insert with a key refers to @COD_CHAMADO_GTLOC. The update path
                    ' already added it.
                    If obj.SaveAs AndAlso obj._CodChamadoGtLoc IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_CHAMADO_GTLOC", obj._CodChamadoGtLoc.Value)
                    End If

                    ' Boxing a Nothing nullable yields Nothing, so If falls through to
                    ' DBNull.Value and the column is written as SQL NULL.
                    .Parameters.AddWithValue("@COD_CHAMADO", If(CObj(obj._CodChamado), DBNull.Value))
                    .Parameters.AddWithValue("@LATITUDE", If(CObj(obj._Latitude), DBNull.Value))

                    .Parameters.AddWithValue("@LONGITUDE", If(CObj(obj._Longitude), DBNull.Value))

                    .Parameters.AddWithValue("@RAIO", If(CObj(obj._Raio), DBNull.Value))

                    ' Nothing and empty strings are both stored as NULL. The parameter is declared
                    ' as VarChar explicitly, because DBNull.Value alone carries no type.
                    If Not String.IsNullOrEmpty(obj._Cidade) Then
                        .Parameters.AddWithValue("@CIDADE", obj._Cidade)
                    Else
                        .Parameters.Add("@CIDADE", SqlDbType.VarChar)
                        .Parameters("@CIDADE").Value = DBNull.Value
                    End If

                    If Not String.IsNullOrEmpty(obj._Bairro) Then
                        .Parameters.AddWithValue("@BAIRRO", obj._Bairro)
                    Else
                        .Parameters.Add("@BAIRRO", SqlDbType.VarChar)
                        .Parameters("@BAIRRO").Value = DBNull.Value
                    End If

                    If Not String.IsNullOrEmpty(obj._Logradouro) Then
                        .Parameters.AddWithValue("@LOGRADOURO", obj._Logradouro)
                    Else
                        .Parameters.Add("@LOGRADOURO", SqlDbType.VarChar)
                        .Parameters("@LOGRADOURO").Value = DBNull.Value
                    End If

                    If Not String.IsNullOrEmpty(obj._Numeral) Then
                        .Parameters.AddWithValue("@NUMERAL", obj._Numeral)
                    Else
                        .Parameters.Add("@NUMERAL", SqlDbType.VarChar)
                        .Parameters("@NUMERAL").Value = DBNull.Value
                    End If

                    .CommandText = Sql.ToString
                    ' Zero affected rows on an update means the key is gone, the COD_CHAMADO
                    ' differs or the stamp changed. Exit Try skips the key and stamp read-back and
                    ' the commit. The Finally block still runs, and Err is then thrown at the end
                    ' of the method. With an outside transaction nothing is rolled back here, and
                    ' the caller decides what to do.
                    If .ExecuteNonQuery = 0 Then
                        ' Algum problema de concorrencia, dado já foi alterado
                        Err = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHAMADOSGtLocSingular")))
                        If VemDeFora = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

                ' Se for uma gravação nova e a chave primária é auto increment,
                ' busca o valor gerado
                If Incluindo Then
                    ' The same command, connection and transaction are reused, so the identity
                    ' value comes from the insert just executed.
                    Cmd.Parameters.Clear()
                    Cmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodChamadoGtLoc = CInt(Cmd.ExecuteScalar())
                End If
                ' The stored TSTAMP is read back in its INT form, so the next update of this
                ' object compares against the current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    ' By this point _CodChamadoGtLoc always holds a value: it comes from the
                    ' update's existing key or from the identity just read.
                    Cmd.Parameters.Clear()
                    Cmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHAMADOS_GTLOC WHERE COD_CHAMADO_GTLOC = @COD_CHAMADO_GTLOC"
                    Cmd.Parameters.AddWithValue("@COD_CHAMADO_GTLOC", obj._CodChamadoGtLoc.Value)
                    obj._Tstamp = CInt(Cmd.ExecuteScalar())
                End If
            End Using

            If VemDeFora = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' Both duplicate-key error numbers produce the "already registered" message. Every
            ' other SQL error produces the generic save message.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                Err = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHAMADOSGtLocSingular"), String.Empty), ex)
            Else
                Err = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHAMADOSGtLocSingular")), ex)
            End If
            If VemDeFora = False AndAlso Trans IsNot Nothing Then
                ' A transaction whose Connection is Nothing has already been committed or rolled
                ' back, so calling Rollback on it again is skipped.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from inside Catch still runs the Finally block, which resets the key and
            ' releases the connection.
            Throw Err
        Catch ex As Exception
            Err = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHAMADOSGtLocSingular")), ex)

            If VemDeFora = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw Err
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code and stamp.
            If Incluindo AndAlso Err IsNot Nothing Then obj._CodChamadoGtLoc = Nothing : obj._Tstamp = Nothing
            ' Only a connection this method opened is released. An outside transaction's
            ' connection stays open for the caller.
            If VemDeFora = False Then
                Call DBControl.ReleaseDBConnection(Bd)
            End If
        End Try

        If Err IsNot Nothing Then Throw Err
    End Sub

    ''' <summary>
    ''' Remove o registro do banco de dados
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="Trans">Uma transação externa pode ser utilizada</param>
    ''' <remarks></remarks>
    Public Shared Sub Remove(ByRef obj As BOChamadoGtLoc, Optional ByVal Trans As Object = Nothing)

        ' Deletes by key only, with no stamp check. A delete that matches zero rows is not treated
        ' as an error. If the key is Nothing, reading .Value raises InvalidOperationException,
        ' which is wrapped by the general Catch. Unlike Salva, the Catch blocks here only record
        ' Err, and it is thrown after the connection is released.
        Dim Bd As SqlConnection = Nothing
        Dim Sql As Text.StringBuilder
        Dim Err As ApplicationException = Nothing
        Dim VemDeFora As Boolean

        If Trans Is Nothing Then
            VemDeFora = False
            Try
                Bd = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSGtLocSingular")), ex)
            End Try
        Else
            VemDeFora = True
            Bd = Trans.Connection
        End If

        Try
            If VemDeFora = False Then
                Trans = Bd.BeginTransaction
            End If
            Using Cmd As New SqlCommand
                Cmd.Connection = Bd
                Cmd.Transaction = Trans

                With Cmd
                    Sql = New Text.StringBuilder
                    Sql.Append("DELETE FROM CHAMADOS_GTLOC ")
                    Sql.Append("WHERE	COD_CHAMADO_GTLOC = @COD_CHAMADO_GTLOC ")
                    .Parameters.AddWithValue("@COD_CHAMADO_GTLOC", obj._CodChamadoGtLoc.Value)

                    .CommandText = Sql.ToString
                    .ExecuteNonQuery()
                End With
            End Using

            If VemDeFora = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' A dependency error number, meaning other rows still reference this one, produces its
            ' own message instead of the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                Err = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHAMADOSGtLocSingular")), ex)
            Else
                Err = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHAMADOSGtLocSingular")), ex)
            End If
            If VemDeFora = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If

        Catch ex As Exception
            Err = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHAMADOSGtLocSingular")), ex)

            If VemDeFora = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        If VemDeFora = False Then
            Call DBControl.ReleaseDBConnection(Bd)
        End If

        If Err IsNot Nothing Then Throw Err
    End Sub

    ''' <summary>
    ''' Retorna lista de objetos
    ''' </summary>
    ''' <param name="Filtro"></param>
    ''' <param name="nMaxReg"></param>
    ''' <param name="Trans">Uma transação externa pode ser utilizada</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CarregaList(Filtro As FiltroChamadoGtLoc, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As List(Of BOChamadoGtLoc)
        ' The connection comes from UseDB, which defaults to Producao, and not from any object's
        ' CurrentDB. UseDB is ignored when Trans is given. Rows are returned ordered by key. On
        ' any error, the partly filled list is discarded and the wrapped exception is thrown.
        Dim Bd As SqlConnection = Nothing
        Dim Sql As Text.StringBuilder
        Dim Err As ApplicationException = Nothing
        Dim DR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim ListaObjs As New List(Of BOChamadoGtLoc)
        If Trans Is Nothing Then
            Try
                Bd = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOSGtLocSingular")), ex)
            End Try
        Else
            Bd = Trans.Connection
        End If
        Try
            Using Cmd As SqlCommand = New SqlCommand
                Dim obj As BOChamadoGtLoc
                Sql = New Text.StringBuilder
                Sql.Append(SqlSelect)

                If nMaxReg > 0 Then Sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))

                ' bWhere starts as False because SqlSelect has no WHERE. The filters must be
                ' appended before the ORDER BY that follows.
                MontaFiltros(Filtro, Sql, Cmd, bWhere)

                Sql.Append("ORDER BY P.COD_CHAMADO_GTLOC ")
                Cmd.CommandText = Sql.ToString
                Cmd.Connection = Bd
                If Trans IsNot Nothing Then Cmd.Transaction = Trans
                DR = Cmd.ExecuteReader()
                While DR.Read
                    ' A new object is created for each row, so the list entries never share state.
                    obj = New BOChamadoGtLoc
                    CarregaDR(DR, obj)
                    ListaObjs.Add(obj)
                End While
                DR.Close()
                DR = Nothing
            End Using
        Catch ex As Exception
            Call DBControl.FechaDataReader(DR)
            Err = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHAMADOSGtLocSingular")), ex)
        End Try
        If Trans Is Nothing Then Call DBControl.ReleaseDBConnection(Bd)

        If Err IsNot Nothing Then Throw Err
        Return ListaObjs
    End Function

End Class
