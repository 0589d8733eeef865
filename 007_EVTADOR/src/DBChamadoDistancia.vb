' Maps rows of the CHAMADOS_DISTANCIA table to BOChamadoDistancia objects and back, using plain
' ADO.NET commands. Reads share SqlSelect for the column list and CarregaDR for the
' column-to-field copy: Carrega fetches one row by COD_CHAMADO, and CarregaList adds the
' conditions built by MontaFiltros. Salva inserts or updates depending on whether the object holds
' a TSTAMP, and Remove deletes by COD_CHAMADO. Each method that takes a Trans either opens its own
' connection from DBControl or borrows the caller's transaction connection, and it releases,
' commits or rolls back only what it opened itself. Errors are wrapped in ApplicationException
' with text from ML.Valor.
Imports System.Data.SqlClient
Imports System.Text
Imports TeldeRex
Imports EVTADOR.DBControl
Imports EVTADOR.eDatabases

''' <summary>
''' Holds shared members only and no instance state, so each call handles its own command and
''' connection. COD_CHAMADO is the key used by Carrega, by the UPDATE and the stamp read-back in
''' Salva, and by Remove.
''' </summary>
Public Class DBChamadoDistancia

#Region "DB -> Obj"
    ''' <summary>
    ''' Loads the first row whose COD_CHAMADO equals CodChamado into the existing obj and returns
    ''' True. When no row matches, it returns False and leaves obj untouched. obj.CurrentDB chooses
    ''' the database only when no transaction is given. With Trans, the transaction's connection is
    ''' used and left open for the caller.
    ''' </summary>
    Public Overloads Shared Function Carrega(ByRef obj As BOChamadoDistancia, CodChamado As Integer, Optional Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sCmd As StringBuilder
        ' Errors raised inside the query are held here instead of thrown at once, so the
        ' connection can be released first and the wrapped exception thrown afterwards.
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bRetorno As Boolean = False

        If Trans Is Nothing Then
            Try
                ' A connection failure is thrown immediately, since nothing has been opened yet
                ' that would need releasing.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOS_DISTANCIASingular")), ex)
            End Try
        Else
            ' Trans is typed Object, so .Connection is resolved at run time, and whatever is
            ' passed must expose a SqlConnection there.
            oConn = Trans.Connection
        End If

        Try
            sCmd = New StringBuilder()
            sCmd.Append(SqlSelect)
            ' SqlSelect ends with a space after the alias P, so the WHERE can be appended
            ' directly.
            sCmd.Append("WHERE  COD_CHAMADO = @COD_CHAMADO ")

            Using oCmd As New SqlCommand(sCmd.ToString(), oConn)
                oCmd.Parameters.AddWithValue("@COD_CHAMADO", CodChamado)

                If Not Trans Is Nothing Then
                    ' A command on a connection that has an open transaction must be enlisted in
                    ' it, or SqlClient refuses to execute it.
                    oCmd.Transaction = Trans
                End If

                oDR = oCmd.ExecuteReader()
                If oDR.Read() Then
                    bRetorno = True
                    ' CarregaDR overwrites every mapped field, including _Tstamp, which Salva
                    ' later uses to choose UPDATE over INSERT.
                    DBChamadoDistancia.CarregaDR(oDR, obj)
                End If
                oDR.Close()
            End Using
        Catch ex As Exception
            ' The reader may still be open if ExecuteReader or CarregaDR failed, so it is closed
            ' before the error is wrapped.
            FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabCHAMADOS_DISTANCIASingular")), ex)
        End Try

        If (Trans Is Nothing) Then
            ' The connection is released only when this call obtained it. A borrowed transaction
            ' connection stays with its owner.
            DBControl.ReleaseDBConnection(oConn)
        End If
        If Not oEx Is Nothing Then
            Throw oEx
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' Returns the rows matching Filtro as new objects ordered by HORARIO, or an empty list when
    ''' nothing matches. A Filtro of Nothing adds no WHERE, so the whole table is read, limited only
    ''' by nMaxReg when it is above zero.
    ''' </summary>
    Public Overloads Shared Function CarregaList(Filtro As FiltroChamadoDistancia, Optional nMaxReg As Integer = 0, optional Trans As Object = Nothing, optional ByVal UseDB As eDatabases = eDatabases.Producao) As List(Of BOChamadoDistancia)
        Dim oConn As SqlConnection = Nothing
        Dim sCmd As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim oList As New List(Of BOChamadoDistancia)

        If Trans Is Nothing Then
            Try
                ' UseDB is consulted only here. With a transaction, the database is whichever one
                ' the transaction's connection points to.
                oConn = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOS_DISTANCIASingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If

        Try
            Using oCmd As New SqlCommand()
                sCmd = New StringBuilder()
                sCmd.Append(SqlSelect)
                If nMaxReg > 0 Then
                    ' Example: nMaxReg = 50 turns the start into SELECT TOP 50 followed by the tab
                    ' and COD_CHAMADO. Replace acts on every SELECT in the builder, which at this
                    ' point holds only the one from SqlSelect. A value of zero or less leaves the
                    ' row count unlimited.
                    sCmd.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' bWhere is still False here, because SqlSelect has
                ' no WHERE. MontaFiltros sets it to True once it writes " WHERE ". The value
                ' is not used after this call.
                MontaFiltros(Filtro, sCmd, oCmd, bWhere)
                ' Appended after the filters so that ORDER BY follows any WHERE. Every earlier
                ' fragment ends in a space, so no separator is needed.
                sCmd.Append("ORDER BY P.HORARIO ")
                oCmd.CommandText = sCmd.ToString()
                oCmd.Connection = oConn
                If Not Trans Is Nothing Then
                    oCmd.Transaction = Trans
                End If
                oDR = oCmd.ExecuteReader()
                While oDR.Read()
                    ' A fresh object is created for each row, since CarregaDR only fills fields
                    ' and each list entry must be a distinct instance.
                    Dim tmpObj As New BOChamadoDistancia()
                    DBChamadoDistancia.CarregaDR(oDR, tmpObj)
                    oList.Add(tmpObj)
                End While
                oDR.Close()
                ' Set to Nothing so that a later failure does not try to close this reader again.
                oDR = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(oDR)
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabCHAMADOS_DISTANCIAPlural")), ex)
        End Try

        If (Trans Is Nothing) Then
            DBControl.ReleaseDBConnection(oConn)
        End If
        If Not oEx Is Nothing Then
            Throw oEx
        End If

        Return oList
    End Function

    ''' <summary>
    ''' Appends one condition for each filter value that HasValue, in a fixed order, and adds a
    ''' parameter of the same name to oCmd, so the SQL text and the parameters always match. The
    ''' first condition writes WHERE and sets bWhere, and later ones are joined with AND. Exact and
    ''' range fields on the same column combine: Distancia = 10 with DistanciaI = 5 gives DISTANCIA
    ''' = 10 AND DISTANCIA &gt;= 5.
    ''' </summary>
    Protected Shared Sub MontaFiltros(Filtro As FiltroChamadoDistancia, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' With no filter, no conditions are added and bWhere keeps the value the caller passed.
        If Filtro Is Nothing Then Exit Sub
        If (Filtro.CodChamado.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_CHAMADO = @CodChamado ")
            oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
        End If
        If (Filtro.CodLocalOrigem.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_LOCAL_ORIGEM = @CodLocalOrigem ")
            oCmd.Parameters.AddWithValue("@CodLocalOrigem", Filtro.CodLocalOrigem.Value)
        End If
        If (Filtro.CodLocalDestino.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_LOCAL_DESTINO = @CodLocalDestino ")
            oCmd.Parameters.AddWithValue("@CodLocalDestino", Filtro.CodLocalDestino.Value)
        End If
        If (Filtro.CodHospitalOrigem.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_HOSPITAL_ORIGEM = @CodHospitalOrigem ")
            oCmd.Parameters.AddWithValue("@CodHospitalOrigem", Filtro.CodHospitalOrigem.Value)
        End If
        If (Filtro.CodHospitalDestino.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_HOSPITAL_DESTINO = @CodHospitalDestino ")
            oCmd.Parameters.AddWithValue("@CodHospitalDestino", Filtro.CodHospitalDestino.Value)
        End If
        If (Filtro.CodUsuario.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.COD_USUARIO = @CodUsuario ")
            oCmd.Parameters.AddWithValue("@CodUsuario", Filtro.CodUsuario.Value)
        End If
        If (Filtro.Distancia.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.DISTANCIA = @Distancia ")
            oCmd.Parameters.AddWithValue("@Distancia", Filtro.Distancia.Value)
        End If
        ' DistanciaI and DistanciaF are inclusive bounds. With only DistanciaI = 5 and DistanciaF
        ' = 20 set, the text becomes WHERE DISTANCIA >= 5 AND DISTANCIA <= 20.
        If (Filtro.DistanciaI.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.DISTANCIA >= @DistanciaI ")
            oCmd.Parameters.AddWithValue("@DistanciaI", Filtro.DistanciaI.Value)
        End If
        If (Filtro.DistanciaF.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.DISTANCIA <= @DistanciaF ")
            oCmd.Parameters.AddWithValue("@DistanciaF", Filtro.DistanciaF.Value)
        End If
        If (Filtro.Horario.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.HORARIO = @Horario ")
            oCmd.Parameters.AddWithValue("@Horario", Filtro.Horario.Value)
        End If
        ' HorarioI and HorarioF bound HORARIO with both ends included.
        If (Filtro.HorarioI.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.HORARIO >= @HorarioI ")
            oCmd.Parameters.AddWithValue("@HorarioI", Filtro.HorarioI.Value)
        End If
        If (Filtro.HorarioF.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.HORARIO <= @HorarioF ")
            oCmd.Parameters.AddWithValue("@HorarioF", Filtro.HorarioF.Value)
        End If
        If (Filtro.HorarioInformacao.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.HORARIO_INFORMACAO = @HorarioInformacao ")
            oCmd.Parameters.AddWithValue("@HorarioInformacao", Filtro.HorarioInformacao.Value)
        End If
        ' The same inclusive range pattern is applied to HORARIO_INFORMACAO.
        If (Filtro.HorarioInformacaoI.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.HORARIO_INFORMACAO >= @HorarioInformacaoI ")
            oCmd.Parameters.AddWithValue("@HorarioInformacaoI", Filtro.HorarioInformacaoI.Value)
        End If
        If (Filtro.HorarioInformacaoF.HasValue) Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append(vbTab & "P.HORARIO_INFORMACAO <= @HorarioInformacaoF ")
            oCmd.Parameters.AddWithValue("@HorarioInformacaoF", Filtro.HorarioInformacaoF.Value)
        End If
    End Sub

    ''' <summary>
    ''' Builds the shared column list without a WHERE or ORDER BY, and aliases the table as P so
    ''' MontaFiltros and CarregaList can qualify columns. The column names here must match the ones
    ''' CarregaDR reads by name.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        Dim sCmd As New StringBuilder()

        sCmd.Append("SELECT" & vbTab & "COD_CHAMADO ")
        sCmd.Append(vbTab & ",COD_USUARIO ")
        sCmd.Append(vbTab & ",COD_LOCAL_ORIGEM ")
        sCmd.Append(vbTab & ",COD_LOCAL_DESTINO ")
        sCmd.Append(vbTab & ",COD_HOSPITAL_ORIGEM ")
        sCmd.Append(vbTab & ",COD_HOSPITAL_DESTINO ")
        sCmd.Append(vbTab & ",HORARIO ")
        sCmd.Append(vbTab & ",HORARIO_INFORMACAO ")
        sCmd.Append(vbTab & ",DISTANCIA ")
        ' The stamp is cast to INT so it fits in _Tstamp and can go back to Salva as a plain
        ' parameter.
        sCmd.Append(vbTab & ",CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        ' The trailing space after P lets callers append WHERE, AND or ORDER BY directly.
        sCmd.Append("FROM" & vbTab & "CHAMADOS_DISTANCIA P ")

        Return sCmd.ToString()
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj's fields by column name and turns each DBNull into
    ''' Nothing. The values arrive as Object, so each column type must convert to its field type.
    ''' Every field is written, so a reused obj keeps nothing from an earlier load.
    ''' </summary>
    Protected Shared Sub CarregaDR(oDR As SqlDataReader, ByRef obj As BOChamadoDistancia)
        If (oDR("COD_CHAMADO") IsNot DBNull.Value) Then
            obj._CodChamado = oDR("COD_CHAMADO")
        Else
            obj._CodChamado = Nothing
        End If
        If (oDR("COD_LOCAL_ORIGEM") IsNot DBNull.Value) Then
            obj._CodLocalOrigem = oDR("COD_LOCAL_ORIGEM")
        Else
            obj._CodLocalOrigem = Nothing
        End If
        If (oDR("COD_LOCAL_DESTINO") IsNot DBNull.Value) Then
            obj._CodLocalDestino = oDR("COD_LOCAL_DESTINO")
        Else
            obj._CodLocalDestino = Nothing
        End If
        If (oDR("COD_HOSPITAL_ORIGEM") IsNot DBNull.Value) Then
            obj._CodHospitalOrigem = oDR("COD_HOSPITAL_ORIGEM")
        Else
            obj._CodHospitalOrigem = Nothing
        End If
        If (oDR("COD_HOSPITAL_DESTINO") IsNot DBNull.Value) Then
            obj._CodHospitalDestino = oDR("COD_HOSPITAL_DESTINO")
        Else
            obj._CodHospitalDestino = Nothing
        End If
        If (oDR("COD_USUARIO") IsNot DBNull.Value) Then
            obj._CodUsuario = oDR("COD_USUARIO")
        Else
            obj._CodUsuario = Nothing
        End If
        If (oDR("HORARIO") IsNot DBNull.Value) Then
            obj._Horario = oDR("HORARIO")
        Else
            obj._Horario = Nothing
        End If
        If (oDR("HORARIO_INFORMACAO") IsNot DBNull.Value) Then
            obj._HorarioInformacao = oDR("HORARIO_INFORMACAO")
        Else
            obj._HorarioInformacao = Nothing
        End If
        If (oDR("DISTANCIA") IsNot DBNull.Value) Then
            obj._Distancia = oDR("DISTANCIA")
        Else
            obj._Distancia = Nothing
        End If
        ' A null stamp leaves _Tstamp as Nothing, which makes the next Salva on this object
        ' attempt an INSERT.
        If (oDR("TSTAMP") IsNot DBNull.Value) Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If
    End Sub

#End Region

#Region "Obj -> DB"
    ''' <summary>
    ''' Inserts obj when _Tstamp is Nothing. Otherwise it updates the row with the same COD_CHAMADO,
    ''' but only if the stored stamp still matches. A changed or deleted row affects zero rows and
    ''' raises the changed-data error. Without Trans, it opens a connection and its own transaction,
    ''' then commits, rolls back and releases them itself. With Trans, it works inside the caller's
    ''' transaction and leaves commit, rollback and release to the caller.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOChamadoDistancia, Optional Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sCmd As StringBuilder
        Dim oEx As ApplicationException = Nothing
        ' Captured before the save, because a successful save replaces _Tstamp and the Finally
        ' block needs the original state.
        Dim bNovo As Boolean = obj._Tstamp Is Nothing
        Dim bNestedTrans As Boolean

        If Trans Is Nothing Then
            bNestedTrans = False
            Try
                ' obj.CurrentDB chooses the target database, the same one Carrega reads from when
                ' it has no transaction.
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOS_DISTANCIASingular")), ex)
            End Try
        Else
            bNestedTrans = True
            oConn = Trans.Connection
        End If

        Try
            If Not bNestedTrans Then
                ' The write and the stamp read-back both run in this one transaction, so they
                ' commit or roll back together.
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                sCmd = New StringBuilder()

                With oCmd
                    If (obj._Tstamp Is Nothing) Then
                        sCmd.Append("INSERT INTO CHAMADOS_DISTANCIA( ")
                        sCmd.Append(vbTab & "COD_CHAMADO ")
                        sCmd.Append(vbTab & ",COD_USUARIO ")
                        sCmd.Append(vbTab & ",COD_LOCAL_ORIGEM ")
                        sCmd.Append(vbTab & ",COD_LOCAL_DESTINO ")
                        sCmd.Append(vbTab & ",COD_HOSPITAL_ORIGEM ")
                        sCmd.Append(vbTab & ",COD_HOSPITAL_DESTINO ")
                        sCmd.Append(vbTab & ",HORARIO ")
                        sCmd.Append(vbTab & ",HORARIO_INFORMACAO ")
                        sCmd.Append(vbTab & ",DISTANCIA ")
                        sCmd.Append(") VALUES ( ")
                        sCmd.Append(vbTab & "@COD_CHAMADO ")
                        sCmd.Append(vbTab & ",@COD_USUARIO ")
                        sCmd.Append(vbTab & ",@COD_LOCAL_ORIGEM ")
                        sCmd.Append(vbTab & ",@COD_LOCAL_DESTINO ")
                        sCmd.Append(vbTab & ",@COD_HOSPITAL_ORIGEM ")
                        sCmd.Append(vbTab & ",@COD_HOSPITAL_DESTINO ")
                        sCmd.Append(vbTab & ",@HORARIO ")
                        sCmd.Append(vbTab & ",@HORARIO_INFORMACAO ")
                        sCmd.Append(vbTab & ",@DISTANCIA ")
                        sCmd.Append(") ")
                    Else
                        sCmd.Append("UPDATE CHAMADOS_DISTANCIA SET ")
                        sCmd.Append(vbTab & "COD_CHAMADO = @COD_CHAMADO ")
                        sCmd.Append(vbTab & ",COD_USUARIO = @COD_USUARIO ")
                        sCmd.Append(vbTab & ",COD_LOCAL_ORIGEM = @COD_LOCAL_ORIGEM ")
                        sCmd.Append(vbTab & ",COD_LOCAL_DESTINO = @COD_LOCAL_DESTINO ")
                        sCmd.Append(vbTab & ",COD_HOSPITAL_ORIGEM = @COD_HOSPITAL_ORIGEM ")
                        sCmd.Append(vbTab & ",COD_HOSPITAL_DESTINO = @COD_HOSPITAL_DESTINO ")
                        sCmd.Append(vbTab & ",HORARIO = @HORARIO ")
                        sCmd.Append(vbTab & ",HORARIO_INFORMACAO = @HORARIO_INFORMACAO ")
                        sCmd.Append(vbTab & ",DISTANCIA = @DISTANCIA ")
                        sCmd.Append("WHERE" & vbTab & "COD_CHAMADO = @COD_CHAMADO ")
                        ' Optimistic concurrency check. SqlSelect returns TSTAMP cast to INT,
                        ' and here the held INT is compared with
                        ' the row's current value cast to INT. If the SELECT cast is changed, this cast
                        ' must change with it, or no update will match.
                        sCmd.Append("AND" & vbTab & "@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' SqlClient binds parameters by name, so the single @COD_CHAMADO added
                        ' below serves both the SET and the WHERE.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    If Not obj._CodChamado Is Nothing Then
                        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    Else
                        ' Null fields are sent as DBNull through a parameter with an explicit
                        ' SqlDbType, so the column type is stated instead of inferred.
                        .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                        .Parameters("@COD_CHAMADO").Value = DBNull.Value
                    End If
                    If Not obj._CodUsuario Is Nothing Then
                        .Parameters.AddWithValue("@COD_USUARIO", obj._CodUsuario.Value)
                    Else
                        .Parameters.Add("@COD_USUARIO", SqlDbType.Int)
                        .Parameters("@COD_USUARIO").Value = DBNull.Value
                    End If
                    If Not obj._CodLocalOrigem Is Nothing Then
                        .Parameters.AddWithValue("@COD_LOCAL_ORIGEM", obj._CodLocalOrigem.Value)
                    Else
                        .Parameters.Add("@COD_LOCAL_ORIGEM", SqlDbType.Int)
                        .Parameters("@COD_LOCAL_ORIGEM").Value = DBNull.Value
                    End If
                    If Not obj._CodLocalDestino Is Nothing Then
                        .Parameters.AddWithValue("@COD_LOCAL_DESTINO", obj._CodLocalDestino.Value)
                    Else
                        .Parameters.Add("@COD_LOCAL_DESTINO", SqlDbType.Int)
                        .Parameters("@COD_LOCAL_DESTINO").Value = DBNull.Value
                    End If
                    If Not obj._CodHospitalOrigem Is Nothing Then
                        .Parameters.AddWithValue("@COD_HOSPITAL_ORIGEM", obj._CodHospitalOrigem.Value)
                    Else
                        .Parameters.Add("@COD_HOSPITAL_ORIGEM", SqlDbType.Int)
                        .Parameters("@COD_HOSPITAL_ORIGEM").Value = DBNull.Value
                    End If
                    If Not obj._CodHospitalDestino Is Nothing Then
                        .Parameters.AddWithValue("@COD_HOSPITAL_DESTINO", obj._CodHospitalDestino.Value)
                    Else
                        .Parameters.Add("@COD_HOSPITAL_DESTINO", SqlDbType.Int)
                        .Parameters("@COD_HOSPITAL_DESTINO").Value = DBNull.Value
                    End If
                    If Not obj._Horario Is Nothing Then
                        .Parameters.AddWithValue("@HORARIO", obj._Horario.Value)
                    Else
                        .Parameters.Add("@HORARIO", SqlDbType.DateTime)
                        .Parameters("@HORARIO").Value = DBNull.Value
                    End If
                    If Not obj._HorarioInformacao Is Nothing Then
                        .Parameters.AddWithValue("@HORARIO_INFORMACAO", obj._HorarioInformacao.Value)
                    Else
                        .Parameters.Add("@HORARIO_INFORMACAO", SqlDbType.DateTime)
                        .Parameters("@HORARIO_INFORMACAO").Value = DBNull.Value
                    End If
                    If Not obj._Distancia Is Nothing Then
                        .Parameters.AddWithValue("@DISTANCIA", obj._Distancia.Value)
                    Else
                        .Parameters.Add("@DISTANCIA", SqlDbType.Int)
                        .Parameters("@DISTANCIA").Value = DBNull.Value
                    End If

                    .CommandText = sCmd.ToString()
                    ' Zero rows affected means the UPDATE found no row with this COD_CHAMADO and
                    ' stamp. The error is held, an owned transaction is rolled back, and Exit Try
                    ' jumps to Finally. The held exception is thrown after the Try block.
                    If .ExecuteNonQuery() = 0 Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabCHAMADOS_DISTANCIASingular")))
                        ' A borrowed transaction is not rolled back here. The caller still
                        ' receives the exception and decides what to do.
                        If Not bNestedTrans Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                    ' The stored TSTAMP is read back in its INT form, so the next update of this
                    ' object compares against the current value. The warehouse copy made by the
                    ' migration keeps the stamp that the migration puts back.
                    If Not oConn.Database.ToUpper.Contains("DW") Then
                        ' The command is reused for the read-back, so the write's parameters are
                        ' cleared first and only @COD_CHAMADO is bound again.
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM CHAMADOS_DISTANCIA WHERE COD_CHAMADO = @COD_CHAMADO"
                        oCmd.Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                        ' The next UPDATE from this object compares against this value.
                        obj._Tstamp = CInt(oCmd.ExecuteScalar())
                    End If
                End With
            End Using

            If Not bNestedTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' Duplicate-key errors get a message naming COD_CHAMADO as the field that cannot
            ' repeat. Any other SQL error gets the generic save message.
            If (ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabCHAMADOS_DISTANCIASingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmChamadosDistanciasColCOD_CHAMADO"))), ex)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHAMADOS_DISTANCIASingular")), ex)
            End If
            If Not bNestedTrans AndAlso Trans IsNot Nothing Then
                ' Connection is Nothing once the transaction is no longer usable, so Rollback is
                ' attempted only while it still has one. Disposal happens either way.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Rethrown here, so the Finally block runs next and the check after End Try is not
            ' reached on this path.
            Throw oEx
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabCHAMADOS_DISTANCIASingular")), ex)
            If Not bNestedTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oEx
        Finally
            ' A failed insert leaves no row behind, so the object goes back to having no stamp.
            If bNovo AndAlso oEx IsNot Nothing Then obj._Tstamp = Nothing
            ' Runs on every way out of the Try, including the rethrows, but releases the
            ' connection only when this call opened it.
            If Not bNestedTrans Then DBControl.ReleaseDBConnection(oConn)
        End Try

        ' An error reaches this point only through the zero-rows Exit Try path.
        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub
#End Region

#Region "Remove"
    ''' <summary>
    ''' Deletes the row whose COD_CHAMADO matches obj, with no stamp check. A missing row affects
    ''' zero rows and is not treated as an error. Transaction and connection ownership follow the
    ''' same rules as in Salva, and obj's fields, _Tstamp included, are left unchanged.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOChamadoDistancia, Optional Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sCmd As StringBuilder
        Dim oEx As ApplicationException = Nothing
        Dim bNestedTrans As Boolean

        If Trans Is Nothing Then
            bNestedTrans = False
            Try
                oConn = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOS_DISTANCIASingular")), ex)
            End Try
        Else
            bNestedTrans = True
            oConn = Trans.Connection
        End If

        Try
            If Not bNestedTrans Then
                Trans = oConn.BeginTransaction()
            End If

            Using oCmd As New SqlCommand()
                oCmd.Connection = oConn
                oCmd.Transaction = Trans
                With oCmd
                    sCmd = New StringBuilder()
                    sCmd.Append("DELETE FROM CHAMADOS_DISTANCIA ")
                    sCmd.Append("WHERE" & vbTab & "COD_CHAMADO = @COD_CHAMADO ")
                    ' _CodChamado must have a value, because .Value on an empty one throws and
                    ' ends in the generic removal error.
                    .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)

                    .CommandText = sCmd.ToString()
                    .ExecuteNonQuery()
                End With
            End Using

            If Not bNestedTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' Errors matching SQL_POSSUI_DEPENDENCIAS get the WErroDependenciaM message. Other SQL
            ' errors use the generic removal message.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabCHAMADOS_DISTANCIASingular")), ex)
            Else
                oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHAMADOS_DISTANCIASingular")), ex)
            End If
            If Not bNestedTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabCHAMADOS_DISTANCIASingular")), ex)
            If Not bNestedTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

        ' Unlike Salva, the catches here do not rethrow at once. The connection is released first,
        ' then the held error is thrown.
        If Not bNestedTrans Then DBControl.ReleaseDBConnection(oConn)

        If Not oEx Is Nothing Then
            Throw oEx
        End If
    End Sub

    ''' <summary>
    ''' Reports whether an object named CHAMADOS_DISTANCIA exists in the chosen database. OBJECT_ID
    ''' yields NULL for an unknown name, which ExecuteScalar returns as DBNull, so any non-null id
    ''' means True. This method always opens and releases its own connection.
    ''' </summary>
    Public Shared Function TabelaExiste(database As eDatabases) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim oEx As ApplicationException = Nothing
        Dim ret As Boolean = False

        Try
            oConn = DBControl.GetDBConnection(database)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabCHAMADOS_DISTANCIASingular")), ex)
        End Try

        Try
            Using cmd As New SqlCommand("SELECT OBJECT_ID('CHAMADOS_DISTANCIA')", oConn)
                ret = cmd.ExecuteScalar IsNot DBNull.Value
            End Using
        Catch ex As Exception
            oEx = New ApplicationException("Erro ao testar a existência da tabela CHAMADOS_DISTANCIA", ex)
        End Try

        ' Released before any held error is thrown, so a failed check does not keep the
        ' connection.
        ReleaseDBConnection(oConn)

        If oEx IsNot Nothing Then Throw oEx

        Return ret
    End Function
#End Region

End Class
