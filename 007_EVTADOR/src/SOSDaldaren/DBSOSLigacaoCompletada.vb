Imports SAPHPBO
Imports SAPHPBO.SAPHPBOEngine
Imports System.Data.SqlClient
Imports System.Text
Imports EVTADOR.DaldarenRedeAssistencial
Imports TeldeRex.ML

Namespace SOSDaldaren
''' <summary>
''' Shared data access for table SOS_LIGACOES_COMPLETADAS. Every public method takes an optional
''' Trans. When Trans is Nothing, the method opens its own connection and releases it before
''' returning. Insere and Remove also begin and commit their own transaction in that case. When
''' Trans is given, the connection comes from Trans.Connection. The caller then owns the commit, the
''' rollback and the connection, and none of them is touched here.
''' </summary>
Public Class DBSOSLigacaoCompletada
    
    ''' <summary>
    ''' Fills obj from the row with the given key. Returns False when no row matches, and obj is
    ''' then left unchanged. obj must not be Nothing even before the load, because obj.CurrentDB
    ''' selects the database when no transaction is given.
    ''' </summary>
    Public Shared Function Carrega(ByRef obj As BOSOSLigacaoCompletada, ByVal CodSOSLigacaoCompletada As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Conexao stays Nothing until one branch below assigns it. Whether Trans is Nothing
        ' decides both where the connection comes from and, at the end, whether this method
        ' releases it.
        Dim Conexao As SqlConnection = Nothing
        Dim sCmd As StringBuilder
        ' objErr holds the wrapped failure from the Catch, so the connection release further down
        ' still runs before the error is raised to the caller.
        Dim objErr As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        ' bRet stays False unless a row is read, so a key with no row returns False and CarregaDR
        ' is never called on obj.
        Dim bRet As Boolean = False
        ' Trans is declared as Object and reached through late binding. It must expose Connection
        ' and be accepted by SqlCommand.Transaction, which makes it a SqlTransaction in practice.
        If Trans Is Nothing Then
            Try
                ' obj.CurrentDB is read inside this Try, so a Nothing obj surfaces as the wrapped
                ' connection error. No connection exists yet on this path, so nothing has to be
                ' released before throwing.
                Conexao = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException("SOSLigação: Erro durante a conexão com o banco de dados. ", e)
            End Try
        Else
            ' The borrowed connection belongs to the caller's transaction. The Trans Is Nothing
            ' test at the end keeps this method from releasing it.
            Conexao = Trans.Connection
        End If
        Try
            sCmd = New StringBuilder
            sCmd.Append(SqlSelect())
            ' SqlSelect ends with "P " and a space, so this WHERE follows the alias directly. For
            ' key 42 the command reads "... FROM SOS_LIGACOES_COMPLETADAS P WHERE
            ' P.COD_SOS_LIGACAO_COMPLETADA = @COD_SOS_LIGACAO_COMPLETADA", with 42 bound as an Int
            ' parameter.
            sCmd.Append("WHERE  P.COD_SOS_LIGACAO_COMPLETADA = @COD_SOS_LIGACAO_COMPLETADA ")
            Using Comando As New SqlCommand(sCmd.ToString, Conexao)
                ' The key goes in as a typed parameter. AddWithValue infers Int from the Integer
                ' argument.
                Comando.Parameters.AddWithValue("@COD_SOS_LIGACAO_COMPLETADA", CodSOSLigacaoCompletada)
                ' SqlClient refuses to execute a command on a connection that has a pending local
                ' transaction unless the command's Transaction is set to it, so this assignment is
                ' required whenever Trans is given.
                If Trans IsNot Nothing Then Comando.Transaction = Trans
                oDR = Comando.ExecuteReader
                ' Only one Read is made. If several rows shared the key, only the first returned
                ' would reach obj.
                If oDR.Read Then
                    bRet = True
                    ' CarregaDR overwrites every field it maps on obj, so nothing loaded earlier
                    ' survives in those fields.
                    CarregaDR(oDR, obj)
                End If
                ' The reader is closed inside the Using block, before the command is disposed and
                ' before the connection is released below.
                oDR.Close()
            End Using
        Catch e As Exception
            ' The reader is closed before the connection goes back, since an open reader keeps the
            ' connection busy.
            DBControl.FechaDataReader(oDR)
            ' The original exception is kept as InnerException, so the SQL error details stay
            ' available to the caller.
            objErr = New ApplicationException("Erro durante a carga do SOSLigação. ", e)
        End Try
        ' This runs on success and on failure alike, because the Catch above stores the error
        ' instead of rethrowing.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conexao)
        If objErr IsNot Nothing Then Throw objErr
        ' True means obj now holds the row. False means obj is exactly as it was passed in.
        Return bRet
    End Function
    
    ''' <summary>
    ''' Returns an empty array, never Nothing, when no row matches. UseDB is ignored when Trans is
    ''' given, because the transaction's connection is used instead.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroSOSLigacaoCompletada, Optional ByVal nMaxReg As Integer = 0, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOSOSLigacaoCompletada()
        ' The connection ownership rules are the same as in Carrega: owned when Trans is Nothing,
        ' borrowed from Trans otherwise.
        Dim Conexao As SqlConnection = Nothing
        Dim sCmd As StringBuilder
        Dim objErr As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim bFirst As Boolean = False
        ' The ArrayList grows as rows arrive, because the row count is not known until the reader
        ' is exhausted.
        Dim ArrObjs As New ArrayList
        Dim obj As BOSOSLigacaoCompletada
        If Trans Is Nothing Then
            Try
                ' UseDB picks the database only on this branch, and its default is
                ' eDatabases.Producao. Unlike Carrega, no business object exists yet to supply
                ' CurrentDB.
                Conexao = DBControl.GetDBConnection(UseDB)
            Catch e As Exception
                Throw New ApplicationException("SOSLigação: Erro durante a conexão com o banco de dados. ", e)
            End Try
        Else
            Conexao = Trans.Connection
        End If
        Try
            ' The command starts with no text. MontaFiltros must add its parameters to this same
            ' command before CommandText is assigned.
            Using oCmd As New SqlCommand
                sCmd = New StringBuilder
                sCmd.Append(SqlSelect())
                ' Zero, the default, or any negative nMaxReg means no row limit, and the SELECT is
                ' left as it is.
                If nMaxReg > 0 Then
                    ' For nMaxReg = 50 the leading "SELECT" becomes "SELECT TOP 50", followed by
                    ' the tab and BAIRRO. StringBuilder.Replace matches case-sensitively and
                    ' replaces every occurrence. It runs before MontaFiltros, so the SELECT inside
                    ' the SemChamado and CodChamado subqueries is never turned into a TOP. With no
                    ' ORDER BY, SQL Server does not promise which rows TOP keeps.
                    sCmd.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                End If
                ' bFirst starts False, so the first filter opens the WHERE. It comes back True
                ' when any filter was added, but it is not read again here.
                MontaFiltros(Filtro, sCmd, oCmd, bFirst)
                ' CommandText is set only after the filters are appended, so it holds the final
                ' text with every placeholder whose parameter MontaFiltros added.
                oCmd.CommandText = sCmd.ToString
                oCmd.Connection = Conexao
                ' As in Carrega, the command has to be enlisted in the caller's transaction, or
                ' execution on that connection fails.
                If Trans IsNot Nothing Then oCmd.Transaction = Trans
                oDR = oCmd.ExecuteReader()
                Do While oDR.Read
                    ' Each row gets a new object, so the array entries never share state.
                    obj = New BOSOSLigacaoCompletada
                    CarregaDR(oDR, obj)
                    ArrObjs.Add(obj)
                Loop
                ' Setting oDR to Nothing stops the Catch block from closing the reader a second
                ' time.
                oDR.Close() : oDR = Nothing
            End Using 'oCmd será destruído aqui
        Catch e As Exception
            ' Errors from Close are swallowed so that the exception being wrapped is the original
            ' failure.
            Try
                If oDR IsNot Nothing Then oDR.Close() : oDR = Nothing
            Catch
            End Try
            ' The wrapped error is stored, not thrown, so the release below still runs on failure.
            objErr = New ApplicationException("Erro durante a carga do array de SOSLigação. ", e)
        End Try
        ' The reader is already closed on every path here, both in the Try and in the Catch, so
        ' the connection goes back free.
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(Conexao)
        If objErr IsNot Nothing Then Throw objErr
        ' The ArrayList is copied into a typed array, so callers get BOSOSLigacaoCompletada()
        ' rather than Object().
        Return CType(ArrObjs.ToArray(GetType(BOSOSLigacaoCompletada)), BOSOSLigacaoCompletada())
    End Function
    
    ''' <summary>
    ''' Appends one condition for each filled field of Filtro and joins them with AND. The first
    ''' condition opens the WHERE clause. bWhere is ByRef and says whether sb already holds a WHERE.
    ''' Callers that start from SqlSelect pass False. A Nothing filter adds no condition, so every
    ''' row matches. Text fields count as set when not empty. In Visual Basic, Nothing compares
    ''' equal to String.Empty, so Nothing strings are skipped as well. Nullable fields count as set
    ''' when HasValue is true. All values go in as parameters; none are concatenated into the SQL
    ''' text.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSOSLigacaoCompletada, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' A Nothing filter leaves sb, oCmd and bWhere unchanged, so the caller's query stays
        ' unfiltered.
        If Filtro Is Nothing Then Exit Sub
        ' Each block below follows the same toggle. The first condition added writes " WHERE " and
        ' sets bWhere, and every later one writes " AND ". For Cidade = "S%" and CodLigacaoI = 10,
        ' the text gains " WHERE  P.CIDADE LIKE @Cidade  AND  P.COD_LIGACAO >= @CodLigacaoI ".
        If Filtro.Bairro <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                ' Conditions are only ever joined with AND, so each filled field narrows the
                ' result further. No OR combination is possible.
                sb.Append(" AND ")
            End If
            ' LIKE receives the value exactly as given, and no % is added here. The caller writes
            ' any wildcards. A value without wildcards matches as an equality test would.
            sb.Append("	P.BAIRRO LIKE @Bairro ")
            ' Each parameter name appears once per command. Adding a second condition with the
            ' same @name would make SqlClient reject the command.
            oCmd.Parameters.AddWithValue("@Bairro", Filtro.Bairro)
        End If
        ' Carteira, like every text filter, uses LIKE with the caller's value as the pattern, so
        ' "123%" matches every value that starts with 123.
        If Filtro.Carteira <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.CARTEIRA LIKE @Carteira ")
            oCmd.Parameters.AddWithValue("@Carteira", Filtro.Carteira)
        End If
        If Filtro.Cidade <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.CIDADE LIKE @Cidade ")
            oCmd.Parameters.AddWithValue("@Cidade", Filtro.Cidade)
        End If
        ' The exact value and the I/F bounds are independent fields. Setting all three ANDs them,
        ' so the equality has to fall inside the range or nothing matches.
        If Filtro.CodLigacao.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_LIGACAO = @CodLigacao ")
            oCmd.Parameters.AddWithValue("@CodLigacao", Filtro.CodLigacao.Value)
        End If
        If Filtro.CodLigacaoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_LIGACAO >= @CodLigacaoI ")
            oCmd.Parameters.AddWithValue("@CodLigacaoI", Filtro.CodLigacaoI.Value)
        End If
        If Filtro.CodLigacaoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_LIGACAO <= @CodLigacaoF ")
            oCmd.Parameters.AddWithValue("@CodLigacaoF", Filtro.CodLigacaoF.Value)
        End If
        ' This filter by key gives the same row Carrega loads, but it returns it as a one-element
        ' array or an empty one.
        If Filtro.CodSosLigacaoCompletada.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_SOS_LIGACAO_COMPLETADA = @CodSosLigacaoCompletada ")
            oCmd.Parameters.AddWithValue("@CodSosLigacaoCompletada", Filtro.CodSosLigacaoCompletada.Value)
        End If
        ' The I/F pair on the key selects a contiguous block of keys. Both ends are inclusive.
        If Filtro.CodSosLigacaoCompletadaI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_SOS_LIGACAO_COMPLETADA >= @CodSosLigacaoCompletadaI ")
            oCmd.Parameters.AddWithValue("@CodSosLigacaoCompletadaI", Filtro.CodSosLigacaoCompletadaI.Value)
        End If
        If Filtro.CodSosLigacaoCompletadaF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COD_SOS_LIGACAO_COMPLETADA <= @CodSosLigacaoCompletadaF ")
            oCmd.Parameters.AddWithValue("@CodSosLigacaoCompletadaF", Filtro.CodSosLigacaoCompletadaF.Value)
        End If
        ' The remaining text filters follow the Bairro pattern. The raw value becomes the LIKE
        ' pattern, and an empty value adds no condition.
        If Filtro.Complemento <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.COMPLEMENTO LIKE @Complemento ")
            oCmd.Parameters.AddWithValue("@Complemento", Filtro.Complemento)
        End If
        If Filtro.Convenio <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.CONVENIO LIKE @Convenio ")
            oCmd.Parameters.AddWithValue("@Convenio", Filtro.Convenio)
        End If
        ' Cpf is matched with LIKE as well, so the stored text must match the caller's pattern
        ' character for character, punctuation included, unless wildcards are given.
        If Filtro.Cpf <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.CPF LIKE @Cpf ")
            oCmd.Parameters.AddWithValue("@Cpf", Filtro.Cpf)
        End If
        ' The equality test compares the full DateTime value, including its time part.
        If Filtro.DataNascimento.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATA_NASCIMENTO = @DataNascimento ")
            oCmd.Parameters.AddWithValue("@DataNascimento", Filtro.DataNascimento.Value)
        End If
        ' Both DataNascimento bounds are inclusive and compare full DateTime values.
        If Filtro.DataNascimentoI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATA_NASCIMENTO >= @DataNascimentoI ")
            oCmd.Parameters.AddWithValue("@DataNascimentoI", Filtro.DataNascimentoI.Value)
        End If
        ' An F bound at midnight leaves out later times on that same day, because the time part
        ' takes part in the comparison.
        If Filtro.DataNascimentoF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.DATA_NASCIMENTO <= @DataNascimentoF ")
            oCmd.Parameters.AddWithValue("@DataNascimentoF", Filtro.DataNascimentoF.Value)
        End If
        ' Exact equality also covers the time of day. To select a whole day, use DatahoraI at
        ' 00:00 and DatahoraF at 23:59:59 of that day.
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
        ' DatahoraI and DatahoraF can be used one at a time, for an open-ended range, or together.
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
        ' FcmRegistration is filtered with LIKE like the other text fields.
        If Filtro.FcmRegistration <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.FCM_REGISTRATION LIKE @FcmRegistration ")
            oCmd.Parameters.AddWithValue("@FcmRegistration", Filtro.FcmRegistration)
        End If
        ' The parameter is written @IDENTIFICADOR in both the text and the collection, so the two
        ' names match exactly.
        If Filtro.Identificador <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.IDENTIFICADOR LIKE @IDENTIFICADOR ")
            oCmd.Parameters.AddWithValue("@IDENTIFICADOR", Filtro.Identificador)
        End If
        ' Equality on a floating value matches only identical stored values. The I/F pair gives a
        ' window instead.
        If Filtro.Latitude.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LATITUDE = @Latitude ")
            oCmd.Parameters.AddWithValue("@Latitude", Filtro.Latitude.Value)
        End If
        ' LatitudeI and LatitudeF bound the value inclusively. Together with LongitudeI and
        ' LongitudeF they select a rectangular area.
        If Filtro.LatitudeI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LATITUDE >= @LatitudeI ")
            oCmd.Parameters.AddWithValue("@LatitudeI", Filtro.LatitudeI.Value)
        End If
        If Filtro.LatitudeF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LATITUDE <= @LatitudeF ")
            oCmd.Parameters.AddWithValue("@LatitudeF", Filtro.LatitudeF.Value)
        End If
        ' LATITUDE_APP is a column separate from LATITUDE and has its own equality and range
        ' filters. A filter on one never applies to the other.
        If Filtro.LatitudeApp.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LATITUDE_APP = @LatitudeApp ")
            oCmd.Parameters.AddWithValue("@LatitudeApp", Filtro.LatitudeApp.Value)
        End If
        If Filtro.LatitudeAppI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LATITUDE_APP >= @LatitudeAppI ")
            oCmd.Parameters.AddWithValue("@LatitudeAppI", Filtro.LatitudeAppI.Value)
        End If
        If Filtro.LatitudeAppF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LATITUDE_APP <= @LatitudeAppF ")
            oCmd.Parameters.AddWithValue("@LatitudeAppF", Filtro.LatitudeAppF.Value)
        End If
        ' Logradouro uses the same LIKE rule as the other text filters.
        If Filtro.Logradouro <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LOGRADOURO LIKE @Logradouro ")
            oCmd.Parameters.AddWithValue("@Logradouro", Filtro.Logradouro)
        End If
        ' Longitude matches by exact equality, as Latitude does. LongitudeI and LongitudeF form
        ' the usable window.
        If Filtro.Longitude.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LONGITUDE = @Longitude ")
            oCmd.Parameters.AddWithValue("@Longitude", Filtro.Longitude.Value)
        End If
        If Filtro.LongitudeI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LONGITUDE >= @LongitudeI ")
            oCmd.Parameters.AddWithValue("@LongitudeI", Filtro.LongitudeI.Value)
        End If
        If Filtro.LongitudeF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LONGITUDE <= @LongitudeF ")
            oCmd.Parameters.AddWithValue("@LongitudeF", Filtro.LongitudeF.Value)
        End If
        ' The LONGITUDE_APP filters mirror those for LATITUDE_APP, and the same equality caveat
        ' applies.
        If Filtro.LongitudeApp.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LONGITUDE_APP = @LongitudeApp ")
            oCmd.Parameters.AddWithValue("@LongitudeApp", Filtro.LongitudeApp.Value)
        End If
        If Filtro.LongitudeAppI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LONGITUDE_APP >= @LongitudeAppI ")
            oCmd.Parameters.AddWithValue("@LongitudeAppI", Filtro.LongitudeAppI.Value)
        End If
        If Filtro.LongitudeAppF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.LONGITUDE_APP <= @LongitudeAppF ")
            oCmd.Parameters.AddWithValue("@LongitudeAppF", Filtro.LongitudeAppF.Value)
        End If
        ' Nome is a LIKE pattern. "A%" keeps the names that begin with A.
        If Filtro.Nome <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.NOME LIKE @Nome ")
            oCmd.Parameters.AddWithValue("@Nome", Filtro.Nome)
        End If
        If Filtro.Numeral <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.NUMERAL LIKE @Numeral ")
            oCmd.Parameters.AddWithValue("@Numeral", Filtro.Numeral)
        End If
        If Filtro.Queixa <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.QUEIXA LIKE @Queixa ")
            oCmd.Parameters.AddWithValue("@Queixa", Filtro.Queixa)
        End If
        If Filtro.Referencia <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.REFERENCIA LIKE @Referencia ")
            oCmd.Parameters.AddWithValue("@Referencia", Filtro.Referencia)
        End If
        ' Sexo is matched with LIKE, so a one-character value without wildcards keeps only rows
        ' that hold exactly that text.
        If Filtro.Sexo <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.SEXO LIKE @Sexo ")
            oCmd.Parameters.AddWithValue("@Sexo", Filtro.Sexo)
        End If
        ' Sistema is an integer column, so these three blocks use =, >= and <=, not LIKE.
        If Filtro.Sistema.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.SISTEMA = @Sistema ")
            oCmd.Parameters.AddWithValue("@Sistema", Filtro.Sistema.Value)
        End If
        If Filtro.SistemaI.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.SISTEMA >= @SistemaI ")
            oCmd.Parameters.AddWithValue("@SistemaI", Filtro.SistemaI.Value)
        End If
        If Filtro.SistemaF.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.SISTEMA <= @SistemaF ")
            oCmd.Parameters.AddWithValue("@SistemaF", Filtro.SistemaF.Value)
        End If
        ' Telefone1 and Telefone2 are separate filters. A number given in Telefone1 is not
        ' searched in TELEFONE2.
        If Filtro.Telefone1 <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.TELEFONE1 LIKE @Telefone1 ")
            oCmd.Parameters.AddWithValue("@Telefone1", Filtro.Telefone1)
        End If
        If Filtro.Telefone2 <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.TELEFONE2 LIKE @Telefone2 ")
            oCmd.Parameters.AddWithValue("@Telefone2", Filtro.Telefone2)
        End If
        ' UF is the last plain column filter. The two below test the SOS_CHAMADOS table.
        If Filtro.UF <> String.Empty Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            sb.Append("	P.UF LIKE @UF ")
            oCmd.Parameters.AddWithValue("@UF", Filtro.UF)
        End If
        ' Keeps only the calls that have no row in SOS_CHAMADOS. This condition adds no parameter.
        If Filtro.SemChamado Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' The subquery is correlated through alias P. For each row of the outer table it looks
            ' for any SOS_CHAMADOS row with the same key and drops the call when it finds one.
            sb.Append(" NOT EXISTS (SELECT 1 FROM SOS_CHAMADOS C WHERE C.COD_SOS_LIGACAO_COMPLETADA = P.COD_SOS_LIGACAO_COMPLETADA) ")
        End If
        ' Keeps the calls linked to this ticket through SOS_CHAMADOS. If SemChamado is also set,
        ' the two conditions exclude each other and the result is empty.
        If Filtro.CodChamado.HasValue Then
            If Not bWhere Then
                sb.Append(" WHERE ")
                bWhere = True
            Else
                sb.Append(" AND ")
            End If
            ' IN keeps each call at most once even when several SOS_CHAMADOS rows share the same
            ' COD_CHAMADO and key, so the outer rows are never duplicated the way a join could
            ' duplicate them.
            sb.Append(" P.COD_SOS_LIGACAO_COMPLETADA IN (SELECT COD_SOS_LIGACAO_COMPLETADA FROM SOS_CHAMADOS WHERE COD_CHAMADO = @CodChamado ) ")
            oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado)
        End If
    End Sub
    
    ''' <summary>
    ''' CarregaDR reads every column in this list by name, so removing one makes CarregaDR throw on
    ''' each row. The text must begin with "SELECT" because CarregaArray splices TOP into it. It
    ''' must end after the alias P, with a trailing space and no WHERE. Carrega appends its own
    ''' WHERE, and MontaFiltros starts with bWhere set to False. All filters refer to the table
    ''' through alias P.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        ' CarregaDR reads columns by name, so their order in this list does not matter to it. Only
        ' their presence does.
        Dim sCmd As New StringBuilder
        ' The text begins with "SELECT" in upper case. CarregaArray's case-sensitive Replace
        ' relies on this to insert TOP.
        sCmd.Append("SELECT	BAIRRO ")
        sCmd.Append("	,CARTEIRA ")
        sCmd.Append("	,CIDADE ")
        sCmd.Append("	,COD_LIGACAO ")
        sCmd.Append("	,COD_SOS_LIGACAO_COMPLETADA ")
        sCmd.Append("	,COMPLEMENTO ")
        sCmd.Append("	,CONVENIO ")
        sCmd.Append("	,CPF ")
        sCmd.Append("	,DATA_NASCIMENTO ")
        sCmd.Append("	,DATAHORA ")
        ' ENDERECO_IP is loaded into the object here, yet MontaFiltros offers no filter on it.
        sCmd.Append("	,ENDERECO_IP ")
        sCmd.Append("	,FCM_REGISTRATION ")
        sCmd.Append("	,IDENTIFICADOR ")
        sCmd.Append("	,LATITUDE ")
        sCmd.Append("	,LATITUDE_APP ")
        sCmd.Append("	,LOGRADOURO ")
        sCmd.Append("	,LONGITUDE ")
        sCmd.Append("	,LONGITUDE_APP ")
        sCmd.Append("	,NOME ")
        sCmd.Append("	,NUMERAL ")
        ' OUTRA_PESSOA is loaded and written by Insere, but MontaFiltros has no filter for it
        ' either.
        sCmd.Append("	,OUTRA_PESSOA ")
        sCmd.Append("	,QUEIXA ")
        sCmd.Append("	,REFERENCIA ")
        sCmd.Append("	,SEXO ")
        sCmd.Append("	,SISTEMA ")
        sCmd.Append("	,TELEFONE1 ")
        sCmd.Append("	,TELEFONE2 ")
        sCmd.Append("	,UF ")
        ' The alias P is what the filters in MontaFiltros and the WHERE in Carrega refer to.
        ' Renaming it means changing all of them.
        sCmd.Append("FROM	SOS_LIGACOES_COMPLETADAS P ")
        Return sCmd.ToString
    End Function
    
    ''' <summary>
    ''' A NULL text column becomes String.Empty. NULL numbers, dates and OUTRA_PESSOA become
    ''' Nothing. A loaded object therefore cannot tell NULL text from empty text. Passing such an
    ''' object to Insere writes '' where the source row held NULL.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSOSLigacaoCompletada)
        ' Each column is checked against DBNull.Value before the cast, because a CType of DBNull
        ' to String or to a nullable type would throw.
        If oDR("BAIRRO") IsNot DBNull.Value Then
            ' The underscore fields of obj are written directly, not through any property.
            obj._Bairro = CType(oDR("BAIRRO"), String)
        Else
            obj._Bairro = String.Empty
        End If
        If oDR("CARTEIRA") IsNot DBNull.Value Then
            obj._Carteira = CType(oDR("CARTEIRA"), String)
        Else
            obj._Carteira = String.Empty
        End If
        If oDR("CIDADE") IsNot DBNull.Value Then
            obj._Cidade = CType(oDR("CIDADE"), String)
        Else
            obj._Cidade = String.Empty
        End If
        If oDR("COD_LIGACAO") IsNot DBNull.Value Then
            ' A non-NULL COD_LIGACAO arrives as a boxed Integer, and CType wraps it in Integer?
            ' with HasValue True.
            obj._CodLigacao = CType(oDR("COD_LIGACAO"), Integer?)
        Else
            obj._CodLigacao = Nothing
        End If
        If oDR("COD_SOS_LIGACAO_COMPLETADA") IsNot DBNull.Value Then
            ' The key is also loaded into obj, so an object that has been loaded can be passed
            ' straight to Remove.
            obj._CodSosLigacaoCompletada = CType(oDR("COD_SOS_LIGACAO_COMPLETADA"), Integer?)
        Else
            obj._CodSosLigacaoCompletada = Nothing
        End If
        If oDR("COMPLEMENTO") IsNot DBNull.Value Then
            obj._Complemento = CType(oDR("COMPLEMENTO"), String)
        Else
            obj._Complemento = String.Empty
        End If
        If oDR("CONVENIO") IsNot DBNull.Value Then
            obj._Convenio = CType(oDR("CONVENIO"), String)
        Else
            obj._Convenio = String.Empty
        End If
        If oDR("CPF") IsNot DBNull.Value Then
            obj._Cpf = CType(oDR("CPF"), String)
        Else
            obj._Cpf = String.Empty
        End If
        ' DATA_NASCIMENTO and DATAHORA keep their time part, which is what the equality filters in
        ' MontaFiltros compare against.
        If oDR("DATA_NASCIMENTO") IsNot DBNull.Value Then
            obj._DataNascimento = CType(oDR("DATA_NASCIMENTO"), DateTime?)
        Else
            obj._DataNascimento = Nothing
        End If
        If oDR("DATAHORA") IsNot DBNull.Value Then
            obj._Datahora = CType(oDR("DATAHORA"), DateTime?)
        Else
            obj._Datahora = Nothing
        End If
        If oDR("ENDERECO_IP") IsNot DBNull.Value Then
            obj._EnderecoIP = CType(oDR("ENDERECO_IP"), String)
        Else
            obj._EnderecoIP = String.Empty
        End If
        If oDR("FCM_REGISTRATION") IsNot DBNull.Value Then
            obj._FcmRegistration = CType(oDR("FCM_REGISTRATION"), String)
        Else
            obj._FcmRegistration = String.Empty
        End If
        If oDR("IDENTIFICADOR") IsNot DBNull.Value Then
            obj._Identificador = CType(oDR("IDENTIFICADOR"), String)
        Else
            obj._Identificador = String.Empty
        End If
        If oDR("LATITUDE") IsNot DBNull.Value Then
            ' The four coordinate columns are loaded as Double?. Insere sends them back through
            ' AddWithValue with a Double.
            obj._Latitude = CType(oDR("LATITUDE"), Double?)
        Else
            obj._Latitude = Nothing
        End If
        If oDR("LATITUDE_APP") IsNot DBNull.Value Then
            obj._LatitudeApp = CType(oDR("LATITUDE_APP"), Double?)
        Else
            obj._LatitudeApp = Nothing
        End If
        If oDR("LOGRADOURO") IsNot DBNull.Value Then
            obj._Logradouro = CType(oDR("LOGRADOURO"), String)
        Else
            obj._Logradouro = String.Empty
        End If
        If oDR("LONGITUDE") IsNot DBNull.Value Then
            obj._Longitude = CType(oDR("LONGITUDE"), Double?)
        Else
            obj._Longitude = Nothing
        End If
        If oDR("LONGITUDE_APP") IsNot DBNull.Value Then
            obj._LongitudeApp = CType(oDR("LONGITUDE_APP"), Double?)
        Else
            obj._LongitudeApp = Nothing
        End If
        If oDR("NOME") IsNot DBNull.Value Then
            obj._Nome = CType(oDR("NOME"), String)
        Else
            obj._Nome = String.Empty
        End If
        If oDR("NUMERAL") IsNot DBNull.Value Then
            obj._Numeral = CType(oDR("NUMERAL"), String)
        Else
            obj._Numeral = String.Empty
        End If
        If oDR("OUTRA_PESSOA") IsNot DBNull.Value Then
            ' A NULL OUTRA_PESSOA stays distinguishable from False, because the field is Boolean?
            ' and only a non-NULL value sets HasValue.
            obj._OutraPessoa = CType(oDR("OUTRA_PESSOA"), Boolean?)
        Else
            obj._OutraPessoa = Nothing
        End If
        If oDR("QUEIXA") IsNot DBNull.Value Then
            obj._Queixa = CType(oDR("QUEIXA"), String)
        Else
            obj._Queixa = String.Empty
        End If
        If oDR("REFERENCIA") IsNot DBNull.Value Then
            obj._Referencia = CType(oDR("REFERENCIA"), String)
        Else
            obj._Referencia = String.Empty
        End If
        If oDR("SEXO") IsNot DBNull.Value Then
            obj._Sexo = CType(oDR("SEXO"), String)
        Else
            obj._Sexo = String.Empty
        End If
        If oDR("SISTEMA") IsNot DBNull.Value Then
            obj._Sistema = CType(oDR("SISTEMA"), Integer?)
        Else
            obj._Sistema = Nothing
        End If
        If oDR("TELEFONE1") IsNot DBNull.Value Then
            obj._Telefone1 = CType(oDR("TELEFONE1"), String)
        Else
            obj._Telefone1 = String.Empty
        End If
        If oDR("TELEFONE2") IsNot DBNull.Value Then
            obj._Telefone2 = CType(oDR("TELEFONE2"), String)
        Else
            obj._Telefone2 = String.Empty
        End If
        If oDR("UF") IsNot DBNull.Value Then
            ' UF is the last mapped column. Every column from SqlSelect has a matching block here,
            ' and that is what makes the reads by name succeed.
            obj._UF = CType(oDR("UF"), String)
        Else
            obj._UF = String.Empty
        End If
    End Sub
    
    ''' <summary>
    ''' The key COD_SOS_LIGACAO_COMPLETADA is not generated here, so the caller must set it first.
    ''' If it is Nothing, reading .Value throws inside the Try. The insert is then rolled back (only
    ''' when the transaction is our own), and the error is wrapped.
    ''' </summary>
    Public Shared Sub Insere(ByRef obj As BOSOSLigacaoCompletada, Optional ByVal Trans As Object = Nothing)
        Dim Conexao As SqlConnection = Nothing
        Dim sCmd As StringBuilder
        Dim objErr As ApplicationException = Nothing
        ' bTransControl is True when the caller supplied Trans. Every commit, rollback and release
        ' below is skipped in that case.
        Dim bTransControl As Boolean
        If Trans Is Nothing Then
            bTransControl = False
            Try
                ' As in Carrega, obj.CurrentDB chooses the database. A connection failure throws
                ' before any transaction exists.
                Conexao = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                ' The message is built from localized text. The string looked up under the first
                ' key is the format, and the string under the second key fills its placeholder.
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabAPPLigacoesCompletadasSingular")), e)
            End Try
        Else
            bTransControl = True
            ' The caller's transaction and its connection are used as given and are never
            ' committed, rolled back or released here.
            Conexao = Trans.Connection
        End If
        Try
            ' Our own transaction begins only after the connection is obtained. A connection
            ' failure is thrown before any transaction exists, so no rollback is needed for it.
            If Not bTransControl Then Trans = Conexao.BeginTransaction()
            Using oCmd As New SqlCommand
                With oCmd
                    ' Connection and Transaction must refer to the same pair. Trans came either
                    ' from this Conexao or from the caller's Trans.Connection.
                    .Connection = Conexao
                    ' Trans is an Object here, so the assignment is late-bound and relies on Trans
                    ' being a SqlTransaction at run time.
                    .Transaction = Trans
                    sCmd = New StringBuilder
                    ' The column list and the VALUES list below pair up by position. Both hold 28
                    ' entries in the same order, ending with DATAHORA, and adding a column means
                    ' adding it at the same position in both lists.
                    sCmd.Append("INSERT INTO SOS_LIGACOES_COMPLETADAS( ")
                    sCmd.Append("	COD_SOS_LIGACAO_COMPLETADA ")
                    sCmd.Append("	,BAIRRO ")
                    sCmd.Append("	,CARTEIRA ")
                    sCmd.Append("	,CIDADE ")
                    sCmd.Append("	,COD_LIGACAO ")
                    sCmd.Append("	,COMPLEMENTO ")
                    sCmd.Append("	,CONVENIO ")
                    sCmd.Append("	,CPF ")
                    sCmd.Append("	,DATA_NASCIMENTO ")
                    sCmd.Append("	,ENDERECO_IP ")
                    sCmd.Append("	,FCM_REGISTRATION ")
                    sCmd.Append("	,IDENTIFICADOR ")
                    sCmd.Append("	,LATITUDE ")
                    sCmd.Append("	,LATITUDE_APP ")
                    sCmd.Append("	,LOGRADOURO ")
                    sCmd.Append("	,LONGITUDE ")
                    sCmd.Append("	,LONGITUDE_APP ")
                    sCmd.Append("	,NOME ")
                    sCmd.Append("	,NUMERAL ")
                    sCmd.Append("	,OUTRA_PESSOA ")
                    sCmd.Append("	,QUEIXA ")
                    sCmd.Append("	,REFERENCIA ")
                    sCmd.Append("	,SEXO ")
                    sCmd.Append("	,SISTEMA ")
                    sCmd.Append("	,TELEFONE1 ")
                    sCmd.Append("	,TELEFONE2 ")
                    sCmd.Append("	,UF ")
                    sCmd.Append("	,DATAHORA ")
                    ' In the VALUES list, each placeholder takes the value of the column at the
                    ' same position in the column list above.
                    sCmd.Append(") VALUES ( ")
                    ' The parameters are added in a different order from the column list, for
                    ' example @DATAHORA before @DATA_NASCIMENTO. SqlClient binds parameters by
                    ' name, so their order is free. Each @name must still match its placeholder
                    ' exactly.
                    sCmd.Append("	@COD_SOS_LIGACAO_COMPLETADA ")
                    sCmd.Append("	,@BAIRRO ")
                    sCmd.Append("	,@CARTEIRA ")
                    sCmd.Append("	,@CIDADE ")
                    sCmd.Append("	,@COD_LIGACAO ")
                    sCmd.Append("	,@COMPLEMENTO ")
                    sCmd.Append("	,@CONVENIO ")
                    sCmd.Append("	,@CPF ")
                    sCmd.Append("	,@DATA_NASCIMENTO ")
                    sCmd.Append("	,@ENDERECO_IP ")
                    sCmd.Append("	,@FCM_REGISTRATION ")
                    sCmd.Append("	,@IDENTIFICADOR ")
                    sCmd.Append("	,@LATITUDE ")
                    sCmd.Append("	,@LATITUDE_APP ")
                    sCmd.Append("	,@LOGRADOURO ")
                    sCmd.Append("	,@LONGITUDE ")
                    sCmd.Append("	,@LONGITUDE_APP ")
                    sCmd.Append("	,@NOME ")
                    sCmd.Append("	,@NUMERAL ")
                    sCmd.Append("	,@OUTRA_PESSOA ")
                    sCmd.Append("	,@QUEIXA ")
                    sCmd.Append("	,@REFERENCIA ")
                    sCmd.Append("	,@SEXO ")
                    sCmd.Append("	,@SISTEMA ")
                    sCmd.Append("	,@TELEFONE1 ")
                    sCmd.Append("	,@TELEFONE2 ")
                    sCmd.Append("	,@UF ")
                    sCmd.Append("	,@DATAHORA ")
                    ' The statement is complete at this point. Only parameter binding follows, and
                    ' it does not change the text.
                    sCmd.Append(") ")
                    .Parameters.AddWithValue("@COD_SOS_LIGACAO_COMPLETADA", obj._CodSosLigacaoCompletada.Value)
                    ' Text fields are tested with IsNot Nothing. String.Empty is therefore stored
                    ' as '', and only Nothing becomes NULL.
                    If obj._Bairro IsNot Nothing Then
                        .Parameters.AddWithValue("@BAIRRO", obj._Bairro)
                    Else
                        ' NULL parameters get an explicit SqlDbType because DBNull carries no type
                        ' for AddWithValue to infer.
                        .Parameters.Add("@BAIRRO", SqlDbType.VarChar)
                        .Parameters("@BAIRRO").Value = DBNull.Value
                    End If
                    If obj._Carteira IsNot Nothing Then
                        .Parameters.AddWithValue("@CARTEIRA", obj._Carteira)
                    Else
                        .Parameters.Add("@CARTEIRA", SqlDbType.VarChar)
                        .Parameters("@CARTEIRA").Value = DBNull.Value
                    End If
                    If obj._Cidade IsNot Nothing Then
                        .Parameters.AddWithValue("@CIDADE", obj._Cidade)
                    Else
                        .Parameters.Add("@CIDADE", SqlDbType.VarChar)
                        .Parameters("@CIDADE").Value = DBNull.Value
                    End If
                    ' Nullable fields are tested with HasValue. A missing COD_LIGACAO is sent as
                    ' NULL, typed Int.
                    If obj._CodLigacao.HasValue Then
                        .Parameters.AddWithValue("@COD_LIGACAO", obj._CodLigacao.Value)
                    Else
                        ' The NULL parameter is typed Int to match the type AddWithValue infers
                        ' for an Integer value.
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
                    ' An object loaded by CarregaDR from a row with NULL DATAHORA has _Datahora
                    ' Nothing, so it is written back as NULL here.
                    If obj._Datahora.HasValue Then
                        .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
                    Else
                        .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                        .Parameters("@DATAHORA").Value = DBNull.Value
                    End If
                    ' DATA_NASCIMENTO keeps its time part when inserted, as AddWithValue sends the
                    ' full DateTime.
                    If obj._DataNascimento.HasValue Then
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
                    ' With a value present, AddWithValue infers Float from the Double. A NULL is
                    ' declared as Real instead. The two types differ, but a NULL carries no value
                    ' to lose.
                    If obj._Latitude.HasValue Then
                        .Parameters.AddWithValue("@LATITUDE", obj._Latitude.Value)
                    Else
                        .Parameters.Add("@LATITUDE", SqlDbType.Real)
                        .Parameters("@LATITUDE").Value = DBNull.Value
                    End If
                    If obj._LatitudeApp.HasValue Then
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
                    If obj._Longitude.HasValue Then
                        .Parameters.AddWithValue("@LONGITUDE", obj._Longitude.Value)
                    Else
                        .Parameters.Add("@LONGITUDE", SqlDbType.Real)
                        .Parameters("@LONGITUDE").Value = DBNull.Value
                    End If
                    If obj._LongitudeApp.HasValue Then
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
                    ' A Boolean value is inferred as Bit, the same type given to the NULL branch.
                    If obj._OutraPessoa.HasValue Then
                        .Parameters.AddWithValue("@OUTRA_PESSOA", obj._OutraPessoa.Value)
                    Else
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
                    ' SISTEMA follows the same pattern as COD_LIGACAO: an Integer value, or an
                    ' Int-typed NULL.
                    If obj._Sistema.HasValue Then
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
                        ' UF is typed Char here, while the other text NULLs use VarChar.
                        .Parameters.Add("@UF", SqlDbType.Char)
                        .Parameters("@UF").Value = DBNull.Value
                    End If
                    ' CommandText is assigned last. That is fine, because the parameters are
                    ' matched to placeholders only when the command executes.
                    .CommandText = sCmd.ToString
                    ' When zero rows are affected, our own transaction is rolled back here and
                    ' Exit Try skips the Commit. A caller's transaction is not undone here; the
                    ' caller receives the exception and decides. objErr is thrown at the end,
                    ' after Finally has released the connection.
                    If .ExecuteNonQuery = 0 Then
                        objErr = New ApplicationException("SOSLigação:Este registro foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
                        If Not bTransControl Then
                            ' Trans is late-bound here too. Rollback and Dispose are called only
                            ' on the transaction this method began.
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' Exit Try leaves the block without committing. Finally still releases the
                        ' connection, and objErr is thrown after the End Try.
                        Exit Try
                    End If
                End With
            End Using 'oCmd será destruído aqui
            ' Commit runs only for the transaction begun here. A caller's transaction stays
            ' pending, and the insert becomes permanent only when the caller commits.
            If Not bTransControl Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch e As SqlException
            ' Both Catch blocks wrap the error the same way. The original exception is kept as
            ' InnerException.
            objErr = New ApplicationException("Erro durante a gravação em sos ligação. ", e)
            ' Trans can be Nothing here when the failure came from BeginTransaction, before any
            ' transaction object existed.
            If Not bTransControl AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection is Nothing once the transaction has completed. The
                ' test keeps Rollback from being called on a transaction that is already closed.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' The rethrow still passes through Finally, so the owned connection is released before
            ' the exception reaches the caller.
            Throw objErr
        Catch e As Exception
            ' Non-SQL failures, such as reading .Value on a missing key, take this path and get
            ' the same rollback and wrapping as SQL errors.
            objErr = New ApplicationException("Erro durante a gravação em sos ligação. ", e)
            If Not bTransControl AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw objErr
        Finally
            ' Finally runs on every exit, whether normal, through Exit Try or through an
            ' exception, so an owned connection is always released.
            If Not bTransControl Then DBControl.ReleaseDBConnection(Conexao)
        End Try
        ' Only the zero-rows path reaches this line with objErr set. Both Catch blocks have
        ' already thrown.
        If objErr IsNot Nothing Then Throw objErr
    End Sub
    
    ''' <summary>
    ''' Deletes the row with obj's key, so obj must have that key set. A key with no row deletes
    ''' nothing and raises no error, because the affected-row count is not checked. Transaction and
    ''' connection ownership follow Insere: own transaction when Trans is Nothing, caller's
    ''' otherwise.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOSOSLigacaoCompletada, Optional ByVal Trans As Object = Nothing)
        Dim Conexao As SqlConnection = Nothing
        Dim sCmd As StringBuilder
        Dim objErr As ApplicationException = Nothing
        ' As in Insere, True means the caller supplied the transaction and keeps full control of
        ' it.
        Dim bTransControl As Boolean
        If Trans Is Nothing Then
            bTransControl = False
            Try
                ' obj.CurrentDB selects the database, so obj has to be non-Nothing even though
                ' only its key is used afterwards.
                Conexao = DBControl.GetDBConnection(obj.CurrentDB)
            Catch e As Exception
                Throw New ApplicationException("SOSLigação: Erro durante a conexão com o banco de dados. ", e)
            End Try
        Else
            bTransControl = True
            ' The caller's connection is borrowed as it is, and the release at the end skips it.
            Conexao = Trans.Connection
        End If
        Try
            ' The own transaction begins inside the Try, so a failure in BeginTransaction is also
            ' wrapped and the connection is still released afterwards.
            If Not bTransControl Then Trans = Conexao.BeginTransaction()
            Using oCmd As New SqlCommand
                With oCmd
                    .Connection = Conexao
                    .Transaction = Trans
                    sCmd = New StringBuilder
                    ' The delete touches only this table. Any dependent rows elsewhere are neither
                    ' removed nor checked here.
                    sCmd.Append("DELETE FROM SOS_LIGACOES_COMPLETADAS ")
                    sCmd.Append("WHERE	COD_SOS_LIGACAO_COMPLETADA = @COD_SOS_LIGACAO_COMPLETADA ")
                    ' A Nothing key makes .Value throw inside the Try. That ends in the generic
                    ' removal message through the second Catch.
                    .Parameters.AddWithValue("@COD_SOS_LIGACAO_COMPLETADA", obj._CodSosLigacaoCompletada.Value)
                    .CommandText = sCmd.ToString
                    ' The count of affected rows is discarded, so a second delete of the same key
                    ' finishes quietly.
                    .ExecuteNonQuery()
                End With
            End Using 'oCmd será destruído aqui
            ' The commit applies only to the transaction begun here. A caller's transaction stays
            ' open for the caller to commit.
            If Not bTransControl Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch e As SqlException
            ' 547 is the SQL Server error number for a constraint conflict, raised when a foreign
            ' key or check constraint blocks the delete. It is reported as "other records depend
            ' on this one". Every other SqlException gets the generic removal message.
            If e.Number = SQL_POSSUI_DEPENDENCIAS Then
                ' The SqlException is kept as InnerException. The caller can therefore still read
                ' its number and its constraint message.
                objErr = New ApplicationException("Este registro de sos ligação não pode ser removido porque outros objetos dependem dele.", e)
            Else
                objErr = New ApplicationException("Erro durante a remoção de registro em sos ligação. ", e)
            End If
            ' Trans can be Nothing here if BeginTransaction itself failed. The Connection test
            ' skips Rollback on a transaction that has already completed.
            If Not bTransControl AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch e As Exception
            ' Non-SQL failures, such as a Nothing key, get the generic removal message and the
            ' same rollback of the own transaction.
            objErr = New ApplicationException("Erro durante a remoção de registro em sos ligação. ", e)
            If Not bTransControl AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' Unlike Insere, the errors here are only stored in objErr. The connection is released
        ' first, and the stored error is thrown afterwards.
        If Not bTransControl Then DBControl.ReleaseDBConnection(Conexao)
        ' The stored error is raised only after the release above, so an owned connection is never
        ' left open on failure.
        If objErr IsNot Nothing Then Throw objErr
    End Sub
End Class
End Namespace
