' Reads and writes rows of the ALERTAS_TERCEIRIZADAS table for BOAlertaTerceirizada objects
' through ADO.NET, using only shared members. Every public method takes an optional transaction.
' When none is given, it opens its own connection through DBControl and releases it before
' returning. Writes also open and commit their own transaction, while loads run with no
' transaction. When one is given, the method reuses that transaction's connection and leaves
' commit, rollback and release to the caller. Loads build their text from SqlSelect and fill
' objects through CarregaDR. CarregaArray adds its WHERE clause through MontaFiltros. Failures are
' wrapped in ApplicationException with a Portuguese message for the user.
Imports System.Text
Imports System.Data.SqlClient

''' <summary>
''' Holds no state of its own, so each call depends only on its arguments and on the connection or
''' transaction it is given.
''' </summary>
Public Class DBAlertaTerceirizada
    ''' <summary>
    ''' Loads one alert by its key into obj and returns True if a row was found. It returns False
    ''' and leaves obj untouched when no row matches. obj must not be Nothing, because its CurrentDB
    ''' picks the database when no transaction is passed.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOAlertaTerceirizada, ByVal CodAlertaTerceirizada As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sblSql As StringBuilder
        Dim exc As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        ' Only a connection opened here is released at the end; with a transaction, the caller's
        ' connection stays open.
        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("AlertaTerceirizada: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            ' Trans is typed Object, so Connection and the later Commit/Rollback calls are bound
            ' late at run time; any object passed must expose them.
            oConn = Trans.Connection
        End If

        Try
            sblSql = New StringBuilder
            sblSql.Append(SqlSelect)
            sblSql.Append("WHERE  COD_ALERTA_TERCEIRIZADA = @COD_ALERTA_TERCEIRIZADA ")

            Using oCmd As New SqlCommand(sblSql.ToString(), oConn)
                oCmd.Parameters.AddWithValue("@COD_ALERTA_TERCEIRIZADA", CodAlertaTerceirizada)
                If (Trans IsNot Nothing) Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()
                ' Only the first row is read. The key filter should match at most one row.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                ' The reader is closed inside the Using so the connection has no open reader left
                ' when it is released or reused by the caller's transaction.
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The error is kept rather than thrown here, so that the connection below is still
            ' released before the exception leaves the method.
            DBControl.FechaDataReader(oDR)
            exc = New ApplicationException("Erro durante a carga do AlertaTerceirizada. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If exc IsNot Nothing Then
            Throw exc
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Same flow as Carrega, but looks the alert up by call code plus alert type. If several rows
    ''' match, only the first one returned is loaded, and the query sets no order.
    ''' </summary>
    Public Shared Function CarregaAK1(ByRef obj As BOAlertaTerceirizada, ByVal CodChamado As Integer, ByVal TipoAlerta As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sblSql As StringBuilder
        Dim exc As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRet As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("AlertaTerceirizada: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            sblSql = New StringBuilder
            sblSql.Append(SqlSelect)
            sblSql.Append("WHERE  COD_CHAMADO = @COD_CHAMADO ")
            sblSql.Append("AND  TIPO_ALERTA = @TIPO_ALERTA ")

            Using oCmd As New SqlCommand(sblSql.ToString(), oConn)
                oCmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado)
                oCmd.Parameters.AddWithValue("@TIPO_ALERTA", TipoAlerta)
                If (Trans IsNot Nothing) Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()
                ' bRet is True as soon as any row matches; later matching rows are ignored.
                If oDR.Read Then
                    bRet = True
                    CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            exc = New ApplicationException("Erro durante a carga do AlertaTerceirizada. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If exc IsNot Nothing Then
            Throw exc
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Returns every alert that matches the filter as an array. It uses the database argument, not
    ''' an object's CurrentDB, to choose the connection. nMaxReg of zero or less means no row limit.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroAlertaTerceirizada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOAlertaTerceirizada()
        Dim oConn As SqlConnection = Nothing
        Dim sblSql As StringBuilder
        Dim exc As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim ocol As New ArrayList()
        Dim obj As BOAlertaTerceirizada

        If Trans Is Nothing Then
            Try
                oConn = DBControl.GetDBConnection(database)
            Catch ex As Exception
                Throw New ApplicationException("AlertaTerceirizada: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand
                sblSql = New StringBuilder
                sblSql.Append(SqlSelect)
                If (nMaxReg > 0) Then
                    sblSql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
                End If
                ' bWhere is still False here, so the first condition added opens the WHERE;
                ' SqlSelect ends without one.
                MontaFiltros(Filtro, sblSql, oCmd, bWhere)

                oCmd.CommandText = sblSql.ToString()
                oCmd.Connection = oConn
                If (Trans IsNot Nothing) Then
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()
                ' A fresh object is created for each row, so no two array elements share state.
                While oDR.Read()
                    obj = New BOAlertaTerceirizada
                    CarregaDR(oDR, obj)
                    ocol.Add(obj)
                End While
                ' The reader must be closed before the caller issues further commands on the same
                ' transaction's connection, as SalvaNaoPerturbar does right after loading.
                oDR.Close()
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            exc = New ApplicationException("Erro durante a carga do array de AlertaTerceirizada. ", ex)
        End Try

        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If exc IsNot Nothing Then
            Throw exc
        End If

        ' With no matching rows, this returns an empty array rather than Nothing.
        Return DirectCast(ocol.ToArray(GetType(BOAlertaTerceirizada)), BOAlertaTerceirizada())
    End Function

    ''' <summary>
    ''' Appends one condition per filter field that has a value, all joined with AND, and adds the
    ''' matching parameters to oCmd. bWhere is passed ByRef so the caller and each step share
    ''' whether WHERE has already been written. Conditions refer to the table alias P set in
    ''' SqlSelect.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroAlertaTerceirizada, _
                                      ByRef sb As StringBuilder, _
                                      ByRef oCmd As SqlCommand, _
                                      ByRef bWhere As Boolean)
        ' A Nothing filter adds nothing, so the query returns all rows, up to any TOP limit.
        If Filtro IsNot Nothing Then
            If Filtro.CodAlertaTerceirizada IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                    sb.Append("	P.COD_ALERTA_TERCEIRIZADA = @CodAlertaTerceirizada ")
                    oCmd.Parameters.AddWithValue("@CodAlertaTerceirizada", Filtro.CodAlertaTerceirizada.Value)
            End If
            If Filtro.CodChamado IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                    sb.Append("	P.COD_CHAMADO = @CodChamado ")
                    oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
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

                    sb.Append("	P.DATAHORA < @DatahoraF ")
                    oCmd.Parameters.AddWithValue("@DatahoraF", Filtro.DatahoraF.Value)
            End If
            If Filtro.NaoPerturbar IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                    ' This filter writes the value into the SQL text as 1 or 0 instead of adding a
                    ' parameter.
                    sb.AppendFormat("P.NAO_PERTURBAR = {0} ", IIf(Filtro.NaoPerturbar.Value, "1", "0"))
            End If
            If Filtro.TipoAlerta IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                    sb.Append("	P.TIPO_ALERTA = @TipoAlerta ")
                    oCmd.Parameters.AddWithValue("@TipoAlerta", Filtro.TipoAlerta.Value)
            End If
            If Filtro.Status IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                    sb.Append("	P.STATUS = @Status ")
                    oCmd.Parameters.AddWithValue("@Status", Filtro.Status.Value)
            End If
            If Filtro.ChamadoAberto IsNot Nothing Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The nullable value was checked just above, so this conversion to Boolean cannot
                ' meet Nothing. Both branches look the call up in CHAMADOS by a correlated
                ' sub-select and compare SITUACAO against the same two text values. The True
                ' branch keeps calls whose SITUACAO is neither value.
                If Filtro.ChamadoAberto Then
                    sb.AppendFormat("	P.COD_CHAMADO IN (SELECT C.COD_CHAMADO FROM CHAMADOS C WHERE C.COD_CHAMADO = P.COD_CHAMADO AND SITUACAO <> '{0}' AND SITUACAO <> '{1}' ) ", CStr(5), CStr(6))
                Else
                    sb.AppendFormat("	P.COD_CHAMADO IN (SELECT C.COD_CHAMADO FROM CHAMADOS C WHERE C.COD_CHAMADO = P.COD_CHAMADO AND SITUACAO = '{0}' OR SITUACAO = '{1}' ) ", CStr(5), CStr(6))
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the shared column list and FROM clause for all loads. It ends after the alias P with
    ''' a trailing space and no WHERE, so callers append their own conditions.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sbl As New StringBuilder

        sbl.Append("SELECT	COD_ALERTA_TERCEIRIZADA ")
        sbl.Append("	,COD_CHAMADO ")
        sbl.Append("	,TIPO_ALERTA ")
        sbl.Append("	,DATAHORA ")
        sbl.Append("	,DATAHORA_FIM ")
        sbl.Append("	,NAO_PERTURBAR ")
        sbl.Append("	,STATUS ")
        sbl.Append("	,TIPO_ALERTA ")
        sbl.Append("FROM	ALERTAS_TERCEIRIZADAS P ")

        Return sbl.ToString
    End Function

    ''' <summary>
    ''' Copies each column of the current reader row into the object's underscore fields, turning
    ''' DBNull into Nothing. Every column named here must be present in SqlSelect's list, or the
    ''' lookup by name fails.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOAlertaTerceirizada)
        If (oDR("COD_ALERTA_TERCEIRIZADA") IsNot DBNull.Value) Then obj._CodAlertaTerceirizada = oDR("COD_ALERTA_TERCEIRIZADA") Else obj._CodAlertaTerceirizada = Nothing
        If (oDR("COD_CHAMADO") IsNot DBNull.Value) Then obj._CodChamado = oDR("COD_CHAMADO") Else obj._CodChamado = Nothing
        If (oDR("DATAHORA") IsNot DBNull.Value) Then obj._Datahora = oDR("DATAHORA") Else obj._Datahora = Nothing
        If (oDR("DATAHORA_FIM") IsNot DBNull.Value) Then obj._DatahoraFim = oDR("DATAHORA_FIM") Else obj._DatahoraFim = Nothing
        If (oDR("NAO_PERTURBAR") IsNot DBNull.Value) Then obj._NaoPerturbar = oDR("NAO_PERTURBAR") Else obj._NaoPerturbar = Nothing
        If (oDR("STATUS") IsNot DBNull.Value) Then obj._Status = oDR("STATUS") Else obj._Status = Nothing
        If (oDR("TIPO_ALERTA") IsNot DBNull.Value) Then obj._TipoAlerta = oDR("TIPO_ALERTA") Else obj._TipoAlerta = Nothing
    End Sub

    ''' <summary>
    ''' Inserts or updates one alert depending on its key and target database. For a new row in a
    ''' non-DataWarehouse database, it then reads the generated key back into obj.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOAlertaTerceirizada, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sblSql As StringBuilder
        Dim exc As ApplicationException = Nothing
        ' Taken before anything runs, so that the Finally block can tell a new object from an
        ' existing one even after the key has been filled in.
        Dim bNovo As Boolean = obj._CodAlertaTerceirizada Is Nothing
        Dim bTransManual As Boolean

        ' bTransManual is True when the caller owns the transaction. Only when it is False does
        ' this method begin, commit or roll back, and release the connection.
        If Trans Is Nothing Then
            bTransManual = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException("AlertaTerceirizada: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bTransManual = True
            oConn = Trans.Connection
        End If

        Try
            If bTransManual = False Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                ' Cases: no key and not DataWarehouse gives an INSERT without the key column. A
                ' key set on DataWarehouse gives an INSERT with the explicit key. A key set on any
                ' other database gives an UPDATE. No key on DataWarehouse is refused just below.
                Dim bInsert As Boolean = (obj.CodAlertaTerceirizada Is Nothing) Or (obj.CurrentDB = eDatabases.DataWarehouse)
                If obj.CodAlertaTerceirizada Is Nothing AndAlso obj.CurrentDB = eDatabases.DataWarehouse Then
                    Throw New ApplicationException("Chave primária não especificada")
                End If

                sblSql = New StringBuilder
                If bInsert Then
                    sblSql.Append("INSERT INTO ALERTAS_TERCEIRIZADAS( ")
                    ' With no key, the column is left out so the database generates it.
                    If obj.CodAlertaTerceirizada Is Nothing Then
                    Else
                        sblSql.Append("	COD_ALERTA_TERCEIRIZADA, ")
                    End If

                    sblSql.Append("	COD_CHAMADO ")
                    sblSql.Append("	,DATAHORA ")
                    sblSql.Append("	,DATAHORA_FIM ")
                    sblSql.Append("	,NAO_PERTURBAR ")
                    sblSql.Append("	,STATUS ")
                    sblSql.Append("	,TIPO_ALERTA ")
                    sblSql.Append(") VALUES ( ")
                    If obj._CodAlertaTerceirizada IsNot Nothing Then
                        sblSql.Append("	@COD_ALERTA_TERCEIRIZADA, ")
                        oCmd.Parameters.AddWithValue("@COD_ALERTA_TERCEIRIZADA", obj._CodAlertaTerceirizada.Value)
                    End If

                    sblSql.Append("	@COD_CHAMADO ")
                    sblSql.Append("	,@DATAHORA ")
                    sblSql.Append("	,@DATAHORA_FIM ")
                    sblSql.Append("	,@NAO_PERTURBAR ")
                    sblSql.Append("	,@STATUS ")
                    sblSql.Append("	,@TIPO_ALERTA ")
                    sblSql.Append(") ")
                Else
                    'Atualiza o objeto no banco de dados.
                    sblSql.Append("UPDATE ALERTAS_TERCEIRIZADAS ")
                    ' Only DATAHORA_FIM, NAO_PERTURBAR and STATUS are updated. The call code,
                    ' start time and alert type are kept from when the row was inserted.
                    sblSql.Append("	SET DATAHORA_FIM = @DATAHORA_FIM ")
                    sblSql.Append("	,NAO_PERTURBAR = @NAO_PERTURBAR ")
                    sblSql.Append("	,STATUS = @STATUS ")
                    sblSql.Append("WHERE COD_ALERTA_TERCEIRIZADA = @COD_ALERTA_TERCEIRIZADA ")
                    oCmd.Parameters.AddWithValue("@COD_ALERTA_TERCEIRIZADA", obj._CodAlertaTerceirizada.Value)
                End If

                ' All six value parameters are added in both cases. The UPDATE text simply leaves
                ' three of them unused. Nothing values are sent as typed DBNull parameters so the
                ' database receives NULL.
                With oCmd
                    If obj._CodChamado IsNot Nothing Then
                        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    Else
                        .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                        .Parameters("@COD_CHAMADO").Value = DBNull.Value
                    End If
                    If obj._Datahora IsNot Nothing Then
                        .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
                    Else
                        .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                        .Parameters("@DATAHORA").Value = DBNull.Value
                    End If
                    If obj._DatahoraFim IsNot Nothing Then
                        .Parameters.AddWithValue("@DATAHORA_FIM", obj._DatahoraFim.Value)
                    Else
                        .Parameters.Add("@DATAHORA_FIM", SqlDbType.DateTime)
                        .Parameters("@DATAHORA_FIM").Value = DBNull.Value
                    End If
                    If obj._NaoPerturbar IsNot Nothing Then
                        .Parameters.AddWithValue("@NAO_PERTURBAR", obj._NaoPerturbar.Value)
                    Else
                        .Parameters.Add("@NAO_PERTURBAR", SqlDbType.Bit)
                        .Parameters("@NAO_PERTURBAR").Value = DBNull.Value
                    End If
                    If obj._Status IsNot Nothing Then
                        .Parameters.AddWithValue("@STATUS", obj._Status.Value)
                    Else
                        .Parameters.Add("@STATUS", SqlDbType.Int)
                        .Parameters("@STATUS").Value = DBNull.Value
                    End If
                    If obj._TipoAlerta IsNot Nothing Then
                        .Parameters.AddWithValue("@TIPO_ALERTA", obj._TipoAlerta.Value)
                    Else
                        .Parameters.Add("@TIPO_ALERTA", SqlDbType.Int)
                        .Parameters("@TIPO_ALERTA").Value = DBNull.Value
                    End If

                    .CommandText = sblSql.ToString()
                    ' Zero affected rows only happens for an UPDATE whose key no longer exists.
                    ' This is reported as a change by another user, and the method rolls back only
                    ' a transaction it opened itself.
                    If (.ExecuteNonQuery() = 0) Then
                        exc = New ApplicationException("Este AlertaTerceirizada foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")

                        If bTransManual = False Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try skips the identity read and the commit. The Finally block still
                        ' runs, and the stored exception is thrown at the end of the method.
                        Exit Try
                    End If
                End With

                ' After the DataWarehouse check above, a missing key here means an INSERT without
                ' the key column. @@IDENTITY is read on the same connection and transaction to get
                ' the generated value.
                If (obj._CodAlertaTerceirizada Is Nothing) Then
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = "SELECT @@IDENTITY"
                    obj._CodAlertaTerceirizada = CInt(oCmd.ExecuteScalar())
                End If

            End Using

            If bTransManual = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' Duplicate-key errors get a message saying the record already exists. Any other SQL
            ' error gets a generic save message.
            If (ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
                exc = New ApplicationException("Este chamado terceirizada já está cadastrado no sistema. ", ex)
            Else
                exc = New ApplicationException("Erro durante a gravação do chamado terceirizada. ", ex)
            End If

            If bTransManual = False AndAlso Trans IsNot Nothing Then
                ' A transaction whose Connection is already Nothing has finished, so Rollback is
                ' called only while it is still active.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Thrown from inside the Catch, but the Finally block below still resets the new key
            ' and releases the connection first.
            Throw exc
        Catch ex As Exception
            exc = New ApplicationException("Erro durante a gravação do chamado terceirizada. ", ex)

            If bTransManual = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw exc
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no code.
            If bNovo AndAlso exc IsNot Nothing Then obj._CodAlertaTerceirizada = Nothing
            If bTransManual = False Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try
        ' Reached with an exception only through the zero-rows path, since both Catch blocks throw
        ' on their own.
        If exc IsNot Nothing Then
            Throw exc
        End If
    End Sub

    ''' <summary>
    ''' Sets the do-not-disturb flag on every alert of one call and saves each in turn, all inside
    ''' one transaction. When this method opens the transaction itself, either all the alerts change
    ''' or, after any failure, none do.
    ''' </summary>
    Public Shared Sub SalvaNaoPerturbar(ByVal codChamado As Integer?, ByVal naoPerturbar As Boolean, ByVal currentDB As eDatabases, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim exc As ApplicationException = Nothing
        Dim bTransManual As Boolean

        If Trans Is Nothing Then
            bTransManual = False
            Try
                oConn = DBControl.GetDBConnection(currentDB)
            Catch ex As Exception
                Throw New ApplicationException("AlertasTerceirizada: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bTransManual = True
            oConn = Trans.Connection
        End If

        Try
            If bTransManual = False Then
                ' The transaction is opened before loading, so the read and all the saves run on
                ' the same connection.
                Trans = oConn.BeginTransaction
            End If

            ' The transaction is passed to both the load and each save so they share it. Saving is
            ' done one object at a time through the business object rather than with a single
            ' UPDATE.
            Dim alertas() As BOAlertaTerceirizada = BOAlertaTerceirizada.CarregaArray(New FiltroAlertaTerceirizada() With {.CodChamado = codChamado}, 0, currentDB, Trans)
            For Each alerta In alertas
                alerta.NaoPerturbar = naoPerturbar
                alerta.Salva(Trans)
            Next

            If bTransManual = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            If (ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
                exc = New ApplicationException("Este chamado terceirizada já está cadastrado no sistema. ", ex)
            Else
                exc = New ApplicationException("Erro durante a gravação do chamado terceirizada. ", ex)
            End If

            If bTransManual = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw exc
        Catch ex As Exception
            exc = New ApplicationException("Erro durante a gravação do chamado terceirizada. ", ex)

            If bTransManual = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw exc
        Finally
            If bTransManual = False Then
                DBControl.ReleaseDBConnection(oConn)
            End If
        End Try


        If exc IsNot Nothing Then
            Throw exc
        End If
    End Sub

    ''' <summary>
    ''' Deletes one alert by its key. Unlike Salva, the Catch blocks only record the error, and it
    ''' is thrown after the connection is released.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOAlertaTerceirizada, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sblSql As StringBuilder
        Dim exc As ApplicationException = Nothing
        Dim bTransManual As Boolean

        If Trans Is Nothing Then
            bTransManual = False
            Try
                ' Without a transaction, the delete always goes to eDatabases.Producao, whatever
                ' obj.CurrentDB holds.
                oConn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("AlertaTerceirizada: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            bTransManual = True
            oConn = Trans.Connection
        End If

        Try
            If bTransManual = False Then
                Trans = oConn.BeginTransaction
            End If

            Using oCmd As New SqlCommand
                oCmd.Connection = oConn
                oCmd.Transaction = Trans

                With oCmd
                    'Remove o objeto do banco de dados.
                    sblSql = New StringBuilder
                    sblSql.Append("DELETE FROM ALERTAS_TERCEIRIZADAS ")
                    sblSql.Append("WHERE	COD_ALERTA_TERCEIRIZADA = @COD_ALERTA_TERCEIRIZADA ")
                    ' An object with no key fails on .Value here. The general Catch below then
                    ' wraps that failure as a removal error.
                    .Parameters.AddWithValue("@COD_ALERTA_TERCEIRIZADA", obj._CodAlertaTerceirizada.Value)
                    .CommandText = sblSql.ToString()
                    ' The affected-row count is not checked, so deleting a row that no longer
                    ' exists finishes without error. The object's key is also kept after deletion.
                    .ExecuteNonQuery()
                End With

            End Using

            If bTransManual = False Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlClient.SqlException
            ' A dependency error gets its own message, saying other records still depend on this
            ' one.
            If (ex.Number = SQL_POSSUI_DEPENDENCIAS) Then
                exc = New ApplicationException("Este chamado terceirizada não pode ser removido porque outros objetos dependem dele.", ex)
            Else
                exc = New ApplicationException("Erro durante a remoção do chamado terceirizada. ", ex)
            End If

            If bTransManual = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            exc = New ApplicationException("Erro durante a remoção do chamado terceirizada. ", ex)

            If bTransManual = False AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' The connection is released before the stored exception is thrown, so a failed delete
        ' does not keep the connection.
        If bTransManual = False Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If exc IsNot Nothing Then
            Throw exc
        End If
    End Sub

End Class
