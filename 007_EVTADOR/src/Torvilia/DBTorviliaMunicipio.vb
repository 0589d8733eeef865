Imports TeldeRex
Imports System.Text
Imports System.Data.SqlClient

Namespace Torvilia
    Public Class DBTorviliaMunicipio
        ''' <summary>
        ''' Loads one row by primary key into obj and returns True; when no row matches it returns
        ''' False and leaves obj untouched. Trans is declared As Object, so Trans.Connection() and
        ''' the assignment to oCmd.Transaction are late-bound and resolved at run time.
        ''' </summary>
        Public Shared Function Carrega( _
            ByRef obj As BOTorviliaMunicipio, _
            ByVal CodTorviliaMunicipio As Integer, _
            Optional ByVal Trans As Object = Nothing) As Boolean

            Dim oCon As SqlConnection = Nothing
            Dim sSQL As StringBuilder
            Dim oErr As ApplicationException = Nothing
            Dim odr As SqlDataReader = Nothing
            Dim lRet As Boolean = False

            ' A connection failure is thrown at once instead of going through oErr, because no
            ' connection was obtained and there is nothing to release.
            If Trans Is Nothing Then
                Try
                    oCon = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                           String.Format(ML.Valor("WErroDeConexaoBD"), _
                           ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
                End Try
            Else
                ' The caller's transaction connection is borrowed, so the release at the end is
                ' skipped for it.
                oCon = Trans.Connection()
            End If

            Try
                sSQL = New StringBuilder
                sSQL.Append(SqlSelect())
                sSQL.Append("WHERE  COD_TORVILIA_MUNICIPIO = @COD_TORVILIA_MUNICIPIO ")

                ' Using disposes the command even on error; the reader is closed explicitly here
                ' and by FechaDataReader in the handler.
                Using oCmd As New SqlCommand(sSQL.ToString, oCon)
                    oCmd.Parameters.AddWithValue("@COD_TORVILIA_MUNICIPIO", CodTorviliaMunicipio)

                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If

                    odr = oCmd.ExecuteReader()
                    ' Only the first row is read, so the key is expected to match at most one row.
                    If odr.Read Then
                        lRet = True
                        CarregaDR(odr, obj)
                    End If
                    odr.Close()
                End Using
            Catch ex As Exception
                ' The error is only stored here, not thrown, so the connection release below still
                ' runs; it is thrown once the connection has been handed back.
                DBControl.FechaDataReader(odr)
                oErr = New ApplicationException( _
                            String.Format(ML.Valor("WErroDuranteCargaDo"), _
                            ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
            End Try
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(oCon)
            End If
            If Not oErr Is Nothing Then Throw oErr
            Return lRet
        End Function
        ''' <summary>
        ''' Same flow as Carrega but keyed on COD_CIDADE. With no As clause the function returns
        ''' Object, so callers receive the Boolean result boxed.
        ''' </summary>
        Public Shared Function CarregaAK1( _
            ByRef obj As BOTorviliaMunicipio, _
            ByVal CodCidade As Integer, _
            Optional ByVal Trans As Object = Nothing)
            Dim oCon As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sSQL As StringBuilder
            Dim oErr As ApplicationException = Nothing
            Dim odr As SqlDataReader = Nothing
            Dim lRet As Boolean = False
            If Trans Is Nothing Then
                Try
                    oCon = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                           String.Format(ML.Valor("WErroDeConexaoBD"), _
                           ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
                End Try
            Else
                oCon = Trans.Connection()
            End If

            Try
                oCmd = New SqlCommand
                Try
                    sSQL = New StringBuilder
                    sSQL.Append(SqlSelect())
                    sSQL.Append("WHERE  COD_CIDADE = @CodCidade ")
                    oCmd.Parameters.AddWithValue("@CodCidade", CodCidade)
                    oCmd.CommandText = sSQL.ToString
                    oCmd.Connection = oCon
                    If Not Trans Is Nothing Then oCmd.Transaction = Trans
                    odr = oCmd.ExecuteReader()
                    ' Only the first matching row is copied; the query has no ORDER BY, so if
                    ' several rows share COD_CIDADE the server decides which one is returned.
                    If odr.Read Then
                        lRet = True
                        CarregaDR(odr, obj)
                    End If
                    odr.Close()
                    ' Clearing odr after Close means a later exception hands Nothing, not a closed
                    ' reader, to FechaDataReader.
                    odr = Nothing
                Finally
                    ' This Finally disposes the command before the outer handler runs, whether or
                    ' not the query failed.
                    If (oCmd IsNot Nothing) Then CType(oCmd, IDisposable).Dispose()
                End Try
            Catch ex As Exception
                DBControl.FechaDataReader(odr)
                oErr = New ApplicationException( _
                            String.Format(ML.Valor("WErroDuranteCargaDo"), _
                            ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
            End Try
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(oCon)
            End If
            If Not oErr Is Nothing Then Throw oErr
            Return lRet
        End Function
        ''' <summary>
        ''' Same flow as CarregaAK1 but keyed on COD_LOCALIDADE, again returning the Boolean boxed
        ''' as Object and copying only the first matching row.
        ''' </summary>
        Public Shared Function CarregaAK2( _
            ByRef obj As BOTorviliaMunicipio, _
            ByVal CodLocalidade As Integer, _
            Optional ByVal Trans As Object = Nothing)
            Dim oCon As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sSQL As StringBuilder
            Dim oErr As ApplicationException = Nothing
            Dim odr As SqlDataReader = Nothing
            Dim lRet As Boolean = False
            If Trans Is Nothing Then
                Try
                    oCon = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                           String.Format(ML.Valor("WErroDeConexaoBD"), _
                           ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
                End Try
            Else
                oCon = Trans.Connection()
            End If

            Try
                oCmd = New SqlCommand
                Try
                    sSQL = New StringBuilder
                    sSQL.Append(SqlSelect())
                    sSQL.Append("WHERE  COD_LOCALIDADE = @CodLocalidade ")
                    oCmd.Parameters.AddWithValue("@CodLocalidade", CodLocalidade)
                    oCmd.CommandText = sSQL.ToString
                    oCmd.Connection = oCon
                    If Not Trans Is Nothing Then oCmd.Transaction = Trans
                    odr = oCmd.ExecuteReader()
                    If odr.Read Then
                        lRet = True
                        CarregaDR(odr, obj)
                    End If
                    odr.Close()
                    odr = Nothing
                Finally
                    If (oCmd IsNot Nothing) Then CType(oCmd, IDisposable).Dispose()
                End Try
            Catch ex As Exception
                DBControl.FechaDataReader(odr)
                oErr = New ApplicationException( _
                            String.Format(ML.Valor("WErroDuranteCargaDo"), _
                            ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
            End Try
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(oCon)
            End If
            If Not oErr Is Nothing Then Throw oErr
            Return lRet

        End Function


        ''' <summary>
        ''' Returns every row matching Filtro, at most nMaxReg of them when nMaxReg is positive. A
        ''' Nothing filter adds no WHERE and returns the whole table; no match gives an empty array,
        ''' not Nothing.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaMunicipio, _
                                            Optional ByVal nMaxReg As Integer = 0, _
                                            Optional ByVal Trans As Object = Nothing) As BOTorviliaMunicipio()
            Dim oCon As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sSQL As StringBuilder
            Dim oErr As ApplicationException = Nothing
            Dim odr As SqlDataReader = Nothing
            Dim bWhere As Boolean = False
            ' Rows are gathered untyped and converted to a typed array only once the reader has
            ' been fully consumed.
            Dim arr As New ArrayList
            Dim obj As BOTorviliaMunicipio
            If Trans Is Nothing Then
                Try
                    oCon = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                           String.Format(ML.Valor("WErroDeConexaoBD"), _
                           ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
                End Try
            Else
                oCon = Trans.Connection()
            End If

            Try
                oCmd = New SqlCommand
                Try
                    sSQL = New StringBuilder

                    sSQL.Append(SqlSelect())

                    If nMaxReg > 0 Then
                        ' TOP must be inserted before MontaFiltros runs, because Replace changes
                        ' every "SELECT". Done later, it would also change the subquery added by
                        ' the CodEstado filter. For example, nMaxReg = 50 gives "SELECT TOP 50
                        ' P.COD_TORVILIA_MUNICIPIO ...". Zero or a negative value returns every
                        ' matching row.
                        sSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                    End If

                    ' bWhere is still False here and SqlSelect has no WHERE, so the first filter
                    ' given opens the WHERE clause.
                    MontaFiltros(Filtro, sSQL, oCmd, bWhere)
                    ' CommandText is set only after MontaFiltros, because that call both extends
                    ' the SQL text and adds the matching parameters to oCmd.
                    oCmd.CommandText = sSQL.ToString

                    oCmd.Connection = oCon
                    If Not Trans Is Nothing Then
                        oCmd.Transaction = Trans
                    End If

                    odr = oCmd.ExecuteReader()
                    While odr.Read()
                        ' A fresh object per row, since CarregaDR overwrites every field of the
                        ' object it is given.
                        obj = New BOTorviliaMunicipio
                        CarregaDR(odr, obj)
                        arr.Add(obj)
                    End While
                    odr.Close()
                    odr = Nothing
                Finally
                    If (oCmd IsNot Nothing) Then CType(oCmd, IDisposable).Dispose()
                End Try
            Catch ex As Exception
                DBControl.FechaDataReader(odr)
                oErr = New ApplicationException( _
                            String.Format(ML.Valor("WErroDuranteCargaArray"), _
                            ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
            End Try
            If Trans Is Nothing Then
                DBControl.ReleaseDBConnection(oCon)
            End If
            If Not oErr Is Nothing Then Throw oErr
            ' ToArray with the element type builds a real BOTorviliaMunicipio array, which the
            ' CType then only reinterprets.
            Return CType(arr.ToArray(GetType(BOTorviliaMunicipio)), BOTorviliaMunicipio())
        End Function

        Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTorviliaMunicipio, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
            If Not Filtro Is Nothing Then
                ' Se Municipio foi informado
                If Filtro.Municipio.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' The P alias comes from SqlSelect, so these clauses only work after its FROM.
                    sb.Append("	P.MUNICIPIO = @Municipio ")
                    oCmd.Parameters.AddWithValue("@Municipio", Filtro.Municipio.Value)
                End If
                ' Se CodTorviliaMunicipio foi informado
                If Filtro.CodTorviliaMunicipio.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.COD_TORVILIA_MUNICIPIO = @CodTorviliaMunicipio ")
                    oCmd.Parameters.AddWithValue("@CodTorviliaMunicipio", Filtro.CodTorviliaMunicipio.Value)
                End If

                ' Se CodCidade foi informado
                If Filtro.CodCidade.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.COD_CIDADE = @CodCidade ")
                    oCmd.Parameters.AddWithValue("@CodCidade", Filtro.CodCidade.Value)
                End If
                ' Se CodLocalidade foi informado
                If Filtro.CodLocalidade.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    sb.Append("	P.COD_LOCALIDADE = @CodLocalidade ")
                    oCmd.Parameters.AddWithValue("@CodLocalidade", Filtro.CodLocalidade.Value)
                End If

                ' Se CodEstado foi informado
                If Filtro.CodEstado.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' Filtering by state goes through CIDADES, since TORVILIA_MUNICIPIOS holds
                    ' only the city code. The inner WHERE sits inside the parentheses and does not
                    ' touch bWhere.
                    sb.Append("	P.COD_CIDADE IN ( SELECT COD_CIDADE FROM CIDADES C WHERE C.COD_ESTADO = @CodEstado) ")

                    oCmd.Parameters.AddWithValue("@CodEstado", Filtro.CodEstado.Value)
                End If
                ' Se Sinonimo foi informado
                If Filtro.Sinonimo.HasValue Then
                    If Not bWhere Then
                        sb.Append(" WHERE ")
                        bWhere = True
                    Else
                        sb.Append(" AND ")
                    End If

                    ' Unlike the other clauses this one ends without a trailing space, so any text
                    ' appended after it must start with a space.
                    sb.Append("	P.SINONIMO = @Sinonimo")
                    oCmd.Parameters.AddWithValue("@Sinonimo", Filtro.Sinonimo.Value)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The column list must stay in step with the names CarregaDR reads. The text ends with a
        ''' space after the alias, so callers can append WHERE or filter clauses directly.
        ''' </summary>
        Protected Shared Function SqlSelect() As String
            Dim sSQL As New StringBuilder

            sSQL.Append("SELECT ")
            sSQL.Append("	P.COD_TORVILIA_MUNICIPIO ")
            sSQL.Append("	,P.COD_CIDADE ")
            sSQL.Append("	,P.COD_LOCALIDADE ")
            sSQL.Append("	,P.MUNICIPIO ")
            sSQL.Append("	,P.SINONIMO ")
            sSQL.Append("FROM	TORVILIA_MUNICIPIOS P ")

            Return sSQL.ToString
        End Function


        ''' <summary>
        ''' Copies the five columns by name into the object's fields; a DBNull column becomes
        ''' Nothing, which leaves the matching Nullable field without a value. Non-null values are
        ''' converted from Object at run time.
        ''' </summary>
        Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOTorviliaMunicipio)
            If oDR("COD_TORVILIA_MUNICIPIO") IsNot DBNull.Value Then
                obj._CodTorviliaMunicipio = oDR("COD_TORVILIA_MUNICIPIO")
            Else
                obj._CodTorviliaMunicipio = Nothing
            End If

            If oDR("COD_CIDADE") IsNot DBNull.Value Then
                obj._CodCidade = oDR("COD_CIDADE")
            Else
                obj._CodCidade = Nothing
            End If

            If oDR("COD_LOCALIDADE") IsNot DBNull.Value Then
                obj._CodLocalidade = oDR("COD_LOCALIDADE")
            Else
                obj._CodLocalidade = Nothing
            End If

            If oDR("MUNICIPIO") IsNot DBNull.Value Then
                obj._Municipio = oDR("MUNICIPIO")
            Else
                obj._Municipio = Nothing
            End If

            If oDR("SINONIMO") IsNot DBNull.Value Then
                obj._Sinonimo = oDR("SINONIMO")
            Else
                obj._Sinonimo = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Inserts obj when _CodTorviliaMunicipio has no value and updates the row with that key
        ''' otherwise; after an insert the new identity is written back into obj. If the save fails,
        ''' an insert's key is reset to empty.
        ''' </summary>
        Public Shared Sub Salva(ByRef obj As BOTorviliaMunicipio, Optional ByVal Trans As Object = Nothing)
            Dim oCon As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sSQL As StringBuilder
            Dim oErr As ApplicationException = Nothing
            ' True when the caller owns the transaction; it then decides whether this method
            ' commits, rolls back or releases anything.
            Dim bTransExterna As Boolean
            Dim bInclusao As Boolean
            If Trans Is Nothing Then
                bTransExterna = False
                Try
                    oCon = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                          String.Format(ML.Valor("WErroDeConexaoBD"), _
                          ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
                End Try
            Else
                bTransExterna = True
                oCon = Trans.Connection()
            End If

            Try

                ' With no outer transaction a local one is started, and the command must be
                ' enlisted in it because the connection now carries a pending transaction.
                If Not bTransExterna Then Trans = oCon.BeginTransaction

                oCmd = New SqlCommand
                Try
                    oCmd.Connection = oCon
                    oCmd.Transaction = Trans
                    sSQL = New StringBuilder

                    ' An empty key means a new row; the key column is left out of the INSERT
                    ' because its value comes from the server and is read back below.
                    If Not obj._CodTorviliaMunicipio.HasValue Then
                        bInclusao = True

                        sSQL.Append("INSERT INTO TORVILIA_MUNICIPIOS( ")
                        sSQL.Append("	COD_CIDADE ")
                        sSQL.Append("	,COD_LOCALIDADE ")
                        sSQL.Append("	,MUNICIPIO ")
                        sSQL.Append("	,SINONIMO ")
                        sSQL.Append(") VALUES ( ")
                        sSQL.Append("	@COD_CIDADE ")
                        sSQL.Append("	,@COD_LOCALIDADE ")
                        sSQL.Append("	,@MUNICIPIO ")
                        sSQL.Append("	,@SINONIMO ")
                        sSQL.Append(") ")
                    Else
                        sSQL.Append("UPDATE TORVILIA_MUNICIPIOS SET ")
                        sSQL.Append("	COD_CIDADE = @COD_CIDADE ")
                        sSQL.Append("	,COD_LOCALIDADE = @COD_LOCALIDADE ")
                        sSQL.Append("	,MUNICIPIO = @MUNICIPIO ")
                        sSQL.Append("	,SINONIMO = @SINONIMO ")
                        sSQL.Append("WHERE	COD_TORVILIA_MUNICIPIO = @COD_TORVILIA_MUNICIPIO ")
                    End If
                    ' ParametrosSqlCommand adds @COD_TORVILIA_MUNICIPIO only when the key has a
                    ' value, which matches only the UPDATE using it.
                    ParametrosSqlCommand(oCmd, obj)
                    oCmd.CommandText = sSQL.ToString

                    ' Zero affected rows can only come from an UPDATE whose key no longer matches
                    ' a row. The local transaction is rolled back here; an outer one is left for
                    ' the caller to handle.
                    If oCmd.ExecuteNonQuery = 0 Then
                        oErr = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), _
                                                                    ML.Valor("TabTORVILIA_MUNICIPIOSSingular")))
                        If Not bTransExterna Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try leaves only the inner Try: the command is disposed, the commit
                        ' below is skipped because oErr is set, the outer Finally clears an
                        ' insert's key and releases the connection, and the error is finally
                        ' thrown at the end of the method.
                        Exit Try
                    End If

                    If bInclusao Then
                        ' The INSERT parameters are dropped and the identity is read on the same
                        ' connection and transaction; CInt converts the returned value for the key
                        ' field.
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = "SELECT @@IDENTITY"
                        obj._CodTorviliaMunicipio = CInt(oCmd.ExecuteScalar())
                    End If


                Finally
                    If (oCmd IsNot Nothing) Then CType(oCmd, IDisposable).Dispose()
                End Try
                ' Commit only a transaction opened here and only when the statements raised no
                ' error.
                If Not bTransExterna AndAlso oErr Is Nothing Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As SqlException
                ' Either duplicate-key error number gets a message naming the COD_CIDADE column
                ' label as the value that may not repeat; every other SQL error gets the generic
                ' save message.
                If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                    oErr = New ApplicationException( _
                                String.Format(ML.Valor("WErroJaCadastradoM"), _
                                ML.Valor("TabTORVILIA_MUNICIPIOSSingular"), _
                                String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), _
                                ML.Valor("frmTorviliaMunicipiosColCOD_CIDADE"))), ex)
                Else
                    oErr = New ApplicationException( _
                                 String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                                 ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
                End If
                ' Only a local transaction is rolled back. A transaction whose Connection is
                ' Nothing has already been committed or rolled back, so Rollback is skipped for it
                ' but it is still disposed.
                If Not bTransExterna AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                ' Throwing from the handler still runs the outer Finally first, so the connection
                ' is released and an insert's key is cleared before the exception leaves.
                Throw oErr
            Catch ex As Exception
                oErr = New ApplicationException( _
                             String.Format(ML.Valor("WErroDuranteGravacaoDo"), _
                             ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
                If Not bTransExterna AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
                Throw oErr
            Finally
                ' Clearing the key after a failed insert keeps obj marked as new, so a retry
                ' inserts again instead of issuing an UPDATE for a row that was never kept.
                If bInclusao AndAlso oErr IsNot Nothing Then obj._CodTorviliaMunicipio = Nothing
                If Not bTransExterna Then
                    DBControl.ReleaseDBConnection(oCon)
                End If
            End Try
            ' Only the zero-rows path reaches this line with oErr set, since both handlers throw
            ' on their own.
            If Not oErr Is Nothing Then Throw oErr
        End Sub

        ''' <summary>
        ''' Deletes the TORVILIA_BAIRROS rows of every bairro in obj's city, then the municipality
        ''' row, both in one transaction, so with a local transaction either both deletes persist or
        ''' neither does.
        ''' </summary>
        Public Shared Sub Remove(ByRef obj As BOTorviliaMunicipio, Optional ByVal Trans As Object = Nothing)
            Dim oCon As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            Dim sSQL As StringBuilder
            Dim oErr As ApplicationException = Nothing
            Dim bTransExterna As Boolean
            If Trans Is Nothing Then
                bTransExterna = False
                Try
                    oCon = DBControl.GetDBConnection(eDatabases.Producao)
                Catch ex As Exception
                    Throw New ApplicationException( _
                          String.Format(ML.Valor("WErroDeConexaoBD"), _
                          ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
                End Try
            Else
                bTransExterna = True
                oCon = Trans.Connection()
            End If

            Try

                ' The local transaction covers both DELETE statements, which is why the bairro
                ' rows are not left removed if the second delete fails.
                If Not bTransExterna Then Trans = oCon.BeginTransaction

                oCmd = New SqlCommand
                Try
                    oCmd.Connection = oCon
                    oCmd.Transaction = Trans
                    With oCmd
                        sSQL = New StringBuilder
                        sSQL.Append("DELETE FROM TORVILIA_BAIRROS ")
                        sSQL.Append("WHERE	COD_BAIRRO IN (SELECT COD_BAIRRO FROM BAIRROS WHERE COD_CIDADE = @COD_CIDADE) ")
                        ' _CodCidade and _CodTorviliaMunicipio must both have values. Reading
                        ' Value on an empty Nullable throws InvalidOperationException, which the
                        ' general handler reports as WErroDuranteRemocaoDa.
                        .Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade.Value)
                        .CommandText = sSQL.ToString
                        .ExecuteNonQuery()

                        sSQL = New StringBuilder
                        sSQL.Append("DELETE FROM TORVILIA_MUNICIPIOS ")
                        sSQL.Append("WHERE	COD_TORVILIA_MUNICIPIO = @COD_TORVILIA_MUNICIPIO ")
                        ' The command is reused, so the city parameter is cleared before the key
                        ' parameter for the second statement is added.
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@COD_TORVILIA_MUNICIPIO", obj._CodTorviliaMunicipio.Value)
                        .CommandText = sSQL.ToString
                        ' The affected-row count is not checked, so removing a key that matches no
                        ' row completes without an error.
                        .ExecuteNonQuery()
                    End With
                Finally
                    If (oCmd IsNot Nothing) Then CType(oCmd, IDisposable).Dispose()
                End Try

                If Not bTransExterna Then
                    Trans.Commit()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            Catch ex As SqlException
                ' A dependency error number gets its own message; any other SQL error gets the
                ' generic removal message.
                If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                    oErr = New ApplicationException( _
                                String.Format(ML.Valor("WErroDependenciaM"), _
                                ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)

                Else
                    oErr = New ApplicationException( _
                                String.Format(ML.Valor("WErroDuranteRemocaoDo"), _
                                ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
                End If
                ' Same rollback rule as in Salva: only a local transaction, and Rollback only
                ' while it is still attached to a connection.
                If Not bTransExterna AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If

            Catch ex As Exception
                oErr = New ApplicationException( _
                            String.Format(ML.Valor("WErroDuranteRemocaoDa"), _
                            ML.Valor("TabTORVILIA_MUNICIPIOSSingular")), ex)
                If Not bTransExterna AndAlso Trans IsNot Nothing Then
                    If Trans.Connection IsNot Nothing Then Trans.Rollback()
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try
            ' Unlike Salva, the handlers here only store the error, so the connection is released
            ' before oErr is thrown below.
            If Not bTransExterna Then
                DBControl.ReleaseDBConnection(oCon)
            End If
            If Not oErr Is Nothing Then Throw oErr
        End Sub
        ''' <summary>
        ''' Adds one parameter per column for Salva's INSERT or UPDATE. A field with a value is
        ''' passed as its Nullable, which boxes to the underlying value; an empty field becomes a
        ''' parameter with an explicit SqlDbType and DBNull.Value, so the column is written as NULL.
        ''' </summary>
        Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOTorviliaMunicipio)
            With oCmd
                If obj._CodTorviliaMunicipio.HasValue Then .Parameters.AddWithValue("@COD_TORVILIA_MUNICIPIO", obj._CodTorviliaMunicipio.Value)
                If obj._CodCidade.HasValue Then
                    .Parameters.AddWithValue("@COD_CIDADE", obj._CodCidade)
                Else
                    .Parameters.Add("@COD_CIDADE", SqlDbType.Int)
                    .Parameters("@COD_CIDADE").Value = DBNull.Value
                End If
                If obj._CodLocalidade.HasValue Then
                    .Parameters.AddWithValue("@COD_LOCALIDADE", obj._CodLocalidade)
                Else
                    .Parameters.Add("@COD_LOCALIDADE", SqlDbType.Int)
                    .Parameters("@COD_LOCALIDADE").Value = DBNull.Value
                End If
                If obj._Municipio.HasValue Then
                    .Parameters.AddWithValue("@MUNICIPIO", obj._Municipio)
                Else
                    .Parameters.Add("@MUNICIPIO", SqlDbType.Int)
                    .Parameters("@MUNICIPIO").Value = DBNull.Value
                End If
                If obj._Sinonimo.HasValue Then
                    .Parameters.AddWithValue("@SINONIMO", obj._Sinonimo)
                Else
                    .Parameters.Add("@SINONIMO", SqlDbType.Bit)
                    .Parameters("@SINONIMO").Value = DBNull.Value
                End If
            End With
        End Sub
    End Class
End Namespace
