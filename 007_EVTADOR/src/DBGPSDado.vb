' Loads, lists, saves and deletes GPS rows keyed by the integer COD, mapping them to and from
' BOGPSDado objects. Queries start from the column list of SqlSelect and get their WHERE clause
' from MontaFiltros, driven by a FiltroGPSDado. The methods that build BOGPSDado objects pass each
' row through CarregaDR, so the selected columns and CarregaDR must stay in step. Reads go to
' GPS_DADOS, except in CarregaArrayCache, while Salva and Remove write GPS_DADOS_PRINCIPAL. Each
' method either borrows the connection of a caller's transaction or takes its own from DBControl
' and releases it, and most failures are wrapped in ApplicationException and raised only after
' that release.
Imports System.Data.SqlClient
Imports System.Text


''' <summary>
''' All members are Shared. Trans is typed Object, so Trans.Connection, Rollback and Commit are
''' late-bound calls, which only compile with Option Strict Off.
''' </summary>
Public Class DBGPSDado

  Friend BOGPSDado As Object

  ''' <summary>
  ''' Loads the row whose COD equals Cod into the existing obj and returns True; it returns False
  ''' and leaves obj untouched when nothing matches. Only the first row read is used. obj must
  ''' already be an instance because CarregaDR writes its fields; a Nothing obj fails inside the Try
  ''' and comes back as the wrapped load error.
  ''' </summary>
  Public Shared Function Carrega(ByRef obj As BOGPSDado _
                               , ByVal Cod As Integer _
                               , Optional ByVal Trans As Object = Nothing) As Boolean

    'inicializa a conexão
    Dim cn As SqlConnection = Nothing
    ' With no transaction the method owns the connection and must release it. With a transaction
    ' it borrows Trans.Connection and leaves that connection open for the caller.
    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(eDatabases.GPS)
      Catch ex As Exception
        ' No connection exists yet at this point, so the error is thrown straight away instead of
        ' going through ex1 and the release step.
        Throw New ApplicationException("GPSDado: Erro durante a conexão com o banco de dados. ", ex)
      End Try
    Else
      cn = Trans.Connection
    End If

    Dim sbSQL As StringBuilder
    Dim ex1 As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim bCarregou As Boolean = False

    Try
      'define o comando SQL de busca
      sbSQL = New StringBuilder()
      sbSQL.Append(SqlSelect())
      ' SqlSelect ends in 'FROM GPS_DADOS P ' with a trailing space, so the WHERE clause can be
      ' appended directly.
      sbSQL.Append("WHERE  COD = @COD ")

      ' cria o comando
      Using cmd As New SqlCommand(sbSQL.ToString, cn)
        cmd.Parameters.AddWithValue("@COD", Cod)

        If Not Trans Is Nothing Then
          ' SqlClient refuses to run a command on a connection with a pending transaction unless
          ' the command is enlisted in that transaction.
          cmd.Transaction = Trans
        End If

        'executa o comando e atribui os valores ao objeto de negócio e retorna
        dr = cmd.ExecuteReader
        If dr.Read Then
          bCarregou = True
          CarregaDR(dr, obj)
        End If
        dr.Close()
      End Using

    Catch ex As Exception
      ' The reader may still be open after a failure; it is closed before the error is recorded so
      ' the connection can be released, or reused by the caller's transaction.
      DBControl.FechaDataReader(dr)
      ex1 = New ApplicationException("Erro durante a carga do GPSDado. ", ex)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If

    ' The error waits in ex1 until now, after the owned connection has been returned, so a failed
    ' query does not hold a connection.
    If Not ex1 Is Nothing Then
      Throw ex1
    End If

    'retorna se foi encontrado um registro
    Return bCarregou

  End Function

  ''' <summary>
  ''' Loads by the pair GPS_DH and GPS_ID, with the same True/False result as Carrega. With no As
  ''' clause the function returns Object holding that Boolean. GpsDh must have a value: .Value on an
  ''' empty Nullable throws inside the Try and becomes the wrapped load error.
  ''' </summary>
  Public Shared Function CarregaAK1(ByRef obj As BOGPSDado, _
                                         ByVal GpsDh As Nullable(Of DateTime), _
                                         ByVal GpsId As String, _
                                         Optional ByVal Trans As Object = Nothing)
    'inicializa a conexão
    Dim cn As SqlConnection = Nothing
    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(eDatabases.GPS)
      Catch ex As Exception
        Throw New ApplicationException("GPSDado: Erro durante a conexão com o banco de dados. ", ex)
      End Try
    Else
      cn = Trans.Connection
    End If

    Dim sbSQL As StringBuilder
    Dim ex1 As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim bCarregou As Boolean = False

    Try
      ' cria o comando
      Using cmd As New SqlCommand

        'define o comando SQL de busca
        sbSQL = New StringBuilder()
        sbSQL.Append(SqlSelect())
        sbSQL.Append("WHERE  GPS_DH = @GPS_DH ")
        cmd.Parameters.AddWithValue("@GPS_DH", GpsDh.Value)
        sbSQL.Append("AND  GPS_ID = @GPS_ID ")
        ' GPS_ID is compared with '=' here rather than LIKE as in MontaFiltros, so % or _ in GpsId
        ' are matched literally.
        cmd.Parameters.AddWithValue("@GPS_ID", GpsId)

        cmd.CommandText = sbSQL.ToString
        cmd.Connection = cn

        If Not Trans Is Nothing Then
          cmd.Transaction = Trans
        End If

        'executa o comando e atribui os valores ao objeto de negócio e retorna
        dr = cmd.ExecuteReader
        If dr.Read Then
          bCarregou = True
          CarregaDR(dr, obj)
        End If
        dr.Close()
        ' Clearing dr keeps the Catch from closing an already closed reader if disposing the
        ' command fails.
        dr = Nothing
      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      ex1 = New ApplicationException("Erro durante a carga do GPSDado. ", ex)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If

    If Not ex1 Is Nothing Then
      Throw ex1
    End If

    'retorna se foi encontrado um registro
    Return bCarregou
  End Function


  ''' <summary>
  ''' Fills oList with one item per row, built from COD and the GPS_DH + GPS_ID expression, and
  ''' leaves out every COD listed among the values of oExceptionList. Both lists are typed Object
  ''' and their Items are reached by late binding. nMaxReg defaults to 0, which means no TOP limit.
  ''' </summary>
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object _
                            , ByVal Filtro As FiltroGPSDado _
                            , ByVal oExceptionList As Object _
                            , Optional ByVal nMaxReg As Integer = Nothing _
                            , Optional ByVal Trans As Object = Nothing)

    'inicializa a conexão
    Dim cn As SqlConnection = Nothing
    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(eDatabases.GPS)
      Catch ex As Exception
        Throw New ApplicationException("GPSDado: Erro durante a conexão com o banco de dados. ", ex)
      End Try
    Else
      cn = Trans.Connection
    End If

    Dim sbSQL As StringBuilder
    Dim ex1 As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim bWhere As Boolean = False

    Try
      'define o comando SQL de busca
      ' cria o comando
      Using cmd As New SqlCommand

        sbSQL = New StringBuilder()
        sbSQL.Append("SELECT	")
        ' Example: nMaxReg 20 gives 'SELECT TOP 20 COD, ...'. A value of 0 or below leaves the row
        ' count unlimited.
        If nMaxReg > 0 Then
          sbSQL.AppendFormat("TOP {0} ", nMaxReg.ToString())
        End If
        sbSQL.Append("COD, GPS_DH + GPS_ID ")
        ' The alias P is required because MontaFiltros writes every condition against P.
        sbSQL.Append("FROM	GPS_DADOS AS P ")

        'filtros
        MontaFiltros(Filtro, sbSQL, cmd, bWhere)

        'lista de exceção
        If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
          ' MontaFiltros sets bWhere when it writes any condition, so the exclusion either joins
          ' with AND or opens the WHERE clause itself.
          If Not bWhere Then
            sbSQL.Append(" WHERE ")
            bWhere = True
          Else
            sbSQL.Append(" AND ")
          End If

          sbSQL.Append(" COD NOT IN ( ")

          Dim sbConfVei As New StringBuilder()
          Dim idxExc As Integer = 0

          ' Each excluded value gets its own parameter @Exc0, @Exc1 and so on. Three items give
          ' 'COD NOT IN ( @Exc0,@Exc1,@Exc2 )', and the Exc prefix keeps these names apart from
          ' the filter parameters.
          For Each oItem As SyleNia.ListItem In oExceptionList.Items
            If sbConfVei.Length > 0 Then
              sbConfVei.Append(",")
            End If

            sbConfVei.AppendFormat("@Exc{0}", idxExc.ToString())
            cmd.Parameters.AddWithValue(String.Format("@Exc{0}", idxExc.ToString()), oItem.Value)
            idxExc += 1

          Next

          sbSQL.Append(sbConfVei.ToString())
          sbSQL.Append(" ) ")
        End If

        ' Sorts by the second selected column, the GPS_DH + GPS_ID expression.
        sbSQL.Append("ORDER BY 2 ")

        cmd.CommandText = sbSQL.ToString
        cmd.Connection = cn

        If Not Trans Is Nothing Then
          cmd.Transaction = Trans
        End If

        'executa o comando e atribui os valores ao objeto de negócio e retorna
        dr = cmd.ExecuteReader
        ' The list is cleared only after ExecuteReader has succeeded, so a query error leaves the
        ' previous items in place.
        oList.Items.Clear()
        Do While dr.Read()
          ' dr(1), the concatenated expression, is passed first and dr(0), COD, second to the
          ' ListItem constructor.
          oList.Items.Add(New SyleNia.ListItem(dr(1), dr(0)))
        Loop
        dr.Close()
        dr = Nothing
      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      ex1 = New ApplicationException("Erro durante a carga do GPSDado. ", ex)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If

    If Not ex1 Is Nothing Then
      Throw ex1
    End If

  End Sub


  ''' <summary>
  ''' Returns the rows matching Filtro as a BOGPSDado array, highest COD first; an empty result
  ''' gives a zero-length array. With nMaxReg &gt; 0, TOP applies after ORDER BY COD DESC, so the
  ''' result holds the nMaxReg highest COD values.
  ''' </summary>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroGPSDado _
                                    , Optional ByVal nMaxReg As Integer = Nothing _
                                    , Optional ByVal Trans As Object = Nothing) As BOGPSDado()
    'inicializa a conexão
    Dim cn As SqlConnection = Nothing
    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(eDatabases.GPS)
      Catch ex As Exception
        Throw New ApplicationException("GPSDado: Erro durante a conexão com o banco de dados. ", ex)
      End Try
    Else
      cn = Trans.Connection
    End If

    Dim sbSQL As StringBuilder
    Dim ex1 As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    ' ArrayList collects the objects because the row count is known only when the reader ends; it
    ' becomes a typed array on return.
    Dim array As New ArrayList()
    Dim obj As BOGPSDado

    'inicializa o comando
    Try
      'define o comando SQL de busca
      ' cria o comando
      Using cmd As New SqlCommand
        sbSQL = New StringBuilder()
        sbSQL.Append(SqlSelect())
        If nMaxReg > 0 Then
          ' Replace acts on the whole buffer, which at this point holds only SqlSelect's text with
          ' its single SELECT; 50 turns 'SELECT P.COD' into 'SELECT TOP 50 P.COD'. Doing this
          ' before MontaFiltros keeps the filter text out of the replacement.
          sbSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
        End If

        'filtros
        MontaFiltros(Filtro, sbSQL, cmd, bWhere)

        sbSQL.Append(" ORDER BY COD DESC ")

        cmd.CommandText = sbSQL.ToString
        ' 300 seconds, instead of SqlCommand's default of 30.
        cmd.CommandTimeout = 300
        cmd.Connection = cn
        If Not Trans Is Nothing Then
          cmd.Transaction = Trans
        End If

        'executa o comando e atribui os valores ao objeto de negócio e retorna
        dr = cmd.ExecuteReader
        Do While dr.Read()
          obj = New BOGPSDado
          ' Each row gets a new BOGPSDado, because CarregaDR overwrites all seven fields of the
          ' object it is given.
          CarregaDR(dr, obj)
          array.Add(obj)
        Loop
        dr.Close()
        dr = Nothing
      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      ex1 = New ApplicationException("Erro durante a carga do array de GPSDado. ", ex)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If

    If Not ex1 Is Nothing Then
      Throw ex1
    End If

    'converte o array para o tipo
    Return CType(array.ToArray(GetType(BOGPSDado)), BOGPSDado())

  End Function


  ''' <summary>
  ''' For each GPS_ID, returns its nMaxReg rows with the highest COD from GPS_DADOS_PRINCIPAL, with
  ''' the whole result ordered by COD descending. Example: with nMaxReg 3, GPS_ID A at COD 1 to 5
  ''' and B at COD 7 and 8, the subquery keeps 5, 4, 3 for A and 8, 7 for B, and the method returns
  ''' 8, 7, 5, 4, 3.
  ''' </summary>
  Public Shared Function CarregaArrayCache(ByVal Filtro As FiltroGPSDado, ByVal nMaxReg As Integer, Optional ByVal Trans As Object = Nothing) As BOGPSDado()
    'inicializa a conexão
    Dim cn As SqlConnection = Nothing
    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(eDatabases.GPS)
      Catch ex As Exception
        Throw New ApplicationException("GPSDado: Erro durante a conexão com o banco de dados. ", ex)
      End Try
    Else
      cn = Trans.Connection
    End If

    Dim sbSQL As StringBuilder
    Dim ex1 As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim array As New ArrayList()
    Dim obj As BOGPSDado

    'inicializa o comando
    Try
      'define o comando SQL de busca
      ' cria o comando
      Using cmd As New SqlCommand
        sbSQL = New StringBuilder()
        sbSQL.Append(" SELECT T.COD, T.GPS_CURSO, T.GPS_DH, T.GPS_ID, T.GPS_LAT, T.GPS_LONG, T.GPS_VEL ")
        sbSQL.Append(" FROM GPS_DADOS_PRINCIPAL T ")
        sbSQL.Append(" WHERE T.COD IN ( ")
        ' nMaxReg is an Integer concatenated into the text; 0 gives TOP 0 and therefore an empty
        ' result.
        sbSQL.Append(" SELECT TOP " & nMaxReg & " COD ")
        sbSQL.Append(" FROM GPS_DADOS_PRINCIPAL TT ")
        ' The subquery is correlated on GPS_ID, so its TOP is evaluated separately for the GPS_ID
        ' of each outer row.
        sbSQL.Append(" WHERE TT.GPS_ID = T.GPS_ID ")
        sbSQL.Append(" ORDER BY TT.COD DESC ) ")
        sbSQL.Append(" ORDER BY COD DESC ")

        cmd.CommandText = sbSQL.ToString
        cmd.Connection = cn
        If Not Trans Is Nothing Then
          cmd.Transaction = Trans
        End If

        'executa o comando e atribui os valores ao objeto de negócio e retorna
        dr = cmd.ExecuteReader
        Do While dr.Read()
          obj = New BOGPSDado
          CarregaDR(dr, obj)
          array.Add(obj)
        Loop
        dr.Close()
        dr = Nothing
      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      ex1 = New ApplicationException("Erro durante a carga do array de GPSDado. ", ex)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If

    If Not ex1 Is Nothing Then
      Throw ex1
    End If

    'converte o array para o tipo
    Return CType(array.ToArray(GetType(BOGPSDado)), BOGPSDado())

  End Function

  ''' <summary>
  ''' Returns the matching rows as a DataTable with SqlSelect's columns. Unlike CarregaArray there
  ''' is no ORDER BY, so row order is whatever the server returns, and TOP n picks n rows in no
  ''' defined order.
  ''' </summary>
  Public Shared Function CarregaDT(ByVal Filtro As FiltroGPSDado _
                                      , Optional ByVal nMaxReg As Integer = Nothing _
                                      , Optional ByVal Trans As Object = Nothing) As DataTable
    'inicializa a conexão
    Dim cn As SqlConnection = Nothing
    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(eDatabases.GPS)
      Catch ex As Exception
        Throw New ApplicationException("GPSDado: Erro durante a conexão com o banco de dados. ", ex)
      End Try
    Else
      cn = Trans.Connection
    End If

    Dim sbSQL As StringBuilder
    Dim ex1 As ApplicationException = Nothing
    Dim dt As New DataTable()
    Dim bWhere As Boolean = False

    'inicializa o comando
    Try
      'define o comando SQL de busca
      ' cria o comando
      Using cmd As New SqlCommand
        sbSQL = New StringBuilder()
        sbSQL.Append(SqlSelect())
        If nMaxReg > 0 Then
          sbSQL.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString()))
        End If

        'filtros
        MontaFiltros(Filtro, sbSQL, cmd, bWhere)

        cmd.CommandText = sbSQL.ToString
        cmd.Connection = cn
        If Not Trans Is Nothing Then
          cmd.Transaction = Trans
        End If

        'cria e preenche o data table
        Dim da As New SqlDataAdapter(cmd)
        ' Fill leaves an already open connection open, so a borrowed transaction connection stays
        ' usable. There is no reader here, so the Catch only records the error.
        da.Fill(dt)
        da.Dispose()
      End Using
    Catch ex As Exception
      ex1 = New ApplicationException("Erro durante a carga do data table de GPSDado. ", ex)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If

    If Not ex1 Is Nothing Then
      Throw ex1
    End If

    Return dt

  End Function

  ''' <summary>
  ''' Appends one condition to sb for each populated field of Filtro, in a fixed order, and adds the
  ''' matching parameter to oCmd. bWhere is shared with the caller: False means no WHERE has been
  ''' written yet, so the first condition writes WHERE and later ones write AND, and the caller
  ''' reads the flag afterwards. Every condition uses alias P. A Nothing Filtro adds nothing.
  ''' </summary>
  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroGPSDado, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
    If Not Filtro Is Nothing Then

      If Filtro.Cod.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD = @Cod ")
        oCmd.Parameters.AddWithValue("@Cod", Filtro.Cod.Value)
      End If

      ' The I/F fields form inclusive bounds joined by AND with any exact value. CodI 100 with
      ' CodF 200 gives 'P.COD >= @CodI AND P.COD <= @CodF'.
      If Filtro.CodI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD >= @CodI ")
        oCmd.Parameters.AddWithValue("@CodI", Filtro.CodI.Value)
      End If

      If Filtro.CodF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD <= @CodF ")
        oCmd.Parameters.AddWithValue("@CodF", Filtro.CodF.Value)
      End If

      If Filtro.GpsCurso.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_CURSO = @GpsCurso ")
        oCmd.Parameters.AddWithValue("@GpsCurso", Filtro.GpsCurso.Value)
      End If

      If Filtro.GpsCursoI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_CURSO >= @GpsCursoI ")
        oCmd.Parameters.AddWithValue("@GpsCursoI", Filtro.GpsCursoI.Value)
      End If

      If Filtro.GpsCursoF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_CURSO <= @GpsCursoF ")
        oCmd.Parameters.AddWithValue("@GpsCursoF", Filtro.GpsCursoF.Value)
      End If

      If Filtro.GpsDh.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_DH = @GpsDh ")
        oCmd.Parameters.AddWithValue("@GpsDh", Filtro.GpsDh.Value)
      End If

      If Filtro.GpsDhI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_DH >= @GpsDhI ")
        oCmd.Parameters.AddWithValue("@GpsDhI", Filtro.GpsDhI.Value)
      End If

      If Filtro.GpsDhF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        ' This upper date bound is exclusive, unlike the other F bounds and unlike GpsFim further
        ' down. A whole day is therefore selected by setting GpsDhI to its midnight and GpsDhF to
        ' the next midnight.
        sb.Append("	P.GPS_DH < @GpsDhF ")
        oCmd.Parameters.AddWithValue("@GpsDhF", Filtro.GpsDhF.Value)
      End If

      ' VB's <> treats Nothing like an empty string, so a Nothing GpsId adds no condition. The
      ' value goes to LIKE, so % and _ act as wildcards; without them the match is exact.
      If Filtro.GpsId <> String.Empty Then
        Dim oPar As SqlParameter
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_ID LIKE @GpsId ")
        ' The parameter is typed VarChar explicitly, because AddWithValue would send a .NET string
        ' as NVarChar.
        oPar = New SqlParameter("@GpsId", SqlDbType.VarChar)
        oPar.Value = Filtro.GpsId
        oCmd.Parameters.Add(oPar)
      End If

      If Filtro.GpsLat.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_LAT = @GpsLat ")
        oCmd.Parameters.AddWithValue("@GpsLat", Filtro.GpsLat.Value)
      End If

      If Filtro.GpsLatI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_LAT >= @GpsLatI ")
        oCmd.Parameters.AddWithValue("@GpsLatI", Filtro.GpsLatI.Value)
      End If

      If Filtro.GpsLatF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_LAT <= @GpsLatF ")
        oCmd.Parameters.AddWithValue("@GpsLatF", Filtro.GpsLatF.Value)
      End If

      If Filtro.GpsLong.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_LONG = @GpsLong ")
        oCmd.Parameters.AddWithValue("@GpsLong", Filtro.GpsLong.Value)
      End If

      If Filtro.GpsLongI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_LONG >= @GpsLongI ")
        oCmd.Parameters.AddWithValue("@GpsLongI", Filtro.GpsLongI.Value)
      End If

      If Filtro.GpsLongF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_LONG <= @GpsLongF ")
        oCmd.Parameters.AddWithValue("@GpsLongF", Filtro.GpsLongF.Value)
      End If

      If Filtro.GpsVel.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_VEL = @GpsVel ")
        oCmd.Parameters.AddWithValue("@GpsVel", Filtro.GpsVel.Value)
      End If

      If Filtro.GpsVelI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_VEL >= @GpsVelI ")
        oCmd.Parameters.AddWithValue("@GpsVelI", Filtro.GpsVelI.Value)
      End If

      If Filtro.GpsVelF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.GPS_VEL <= @GpsVelF ")
        oCmd.Parameters.AddWithValue("@GpsVelF", Filtro.GpsVelF.Value)
      End If

      ' ListaGPSID is comma-separated text split by SeparaListaGPSID. Each piece becomes its own
      ' VarChar parameter, so 'A, B' gives 'P.GPS_ID IN ( @ListaGpsId0,@ListaGpsId1 )'.
      If Not String.IsNullOrEmpty(Filtro.ListaGPSID) Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        Dim sbLista As New StringBuilder()
        Dim lIds As List(Of String) = SeparaListaGPSID(Filtro.ListaGPSID)
        For idxLista As Integer = 0 To lIds.Count - 1
          If sbLista.Length > 0 Then
            sbLista.Append(",")
          End If
          Dim sParamLista As String = String.Format("@ListaGpsId{0}", idxLista.ToString())
          sbLista.Append(sParamLista)
          Dim oParLista As New SqlParameter(sParamLista, SqlDbType.VarChar)
          oParLista.Value = lIds(idxLista)
          oCmd.Parameters.Add(oParLista)
        Next

        sb.AppendFormat("	P.GPS_ID IN ( {0} ) ", sbLista.ToString())
      End If

      ' Each entry adds one parenthesised group; the groups are joined with OR to each other and
      ' enclosed together, so they form one extra restriction on the conditions added before them.
      If Not Filtro.ListaclsGPSID Is Nothing AndAlso Filtro.ListaclsGPSID.Count > 0 Then
        ' idx starts at 1 and numbers each group's parameters: @GpsId1, @GpsDhI1, @GpsDhF1, then
        ' @GpsId2 and so on. The suffix keeps them apart from @GpsId, @GpsDhI and @GpsDhF written
        ' above.
        Dim idx As Integer = 1
        Dim strParam As String = String.Empty
        For Each cls As FiltroGPSDado.clsFiltroGPS In Filtro.ListaclsGPSID
          If Not bWhere Then
            sb.Append(" WHERE ( ")
            bWhere = True
          ElseIf idx = 1 Then
            sb.Append(" AND ( ")
          Else
            sb.Append(" OR ")
          End If
          sb.Append(" ( ")

          If cls.GpsId <> String.Empty Then
            strParam = String.Format("@GpsId{0}", idx.ToString())

            sb.Append(String.Format(" P.GPS_ID LIKE {0} ", strParam))

            oCmd.Parameters.AddWithValue(strParam, cls.GpsId)
          End If


          If cls.GpsInicio.HasValue Then
            ' AND is written only when an earlier part of the same group was written, so each
            ' group reads as a plain conjunction.
            If cls.GpsId <> String.Empty Then
              sb.Append(" AND ")
            End If

            strParam = String.Format("@GpsDhI{0}", idx.ToString())
            sb.Append(String.Format("	P.GPS_DH >= {0} ", strParam))
            oCmd.Parameters.AddWithValue(strParam, cls.GpsInicio.Value)
          End If

          If cls.GpsFim.HasValue Then
            If cls.GpsId <> String.Empty OrElse cls.GpsInicio.HasValue Then
              sb.Append(" AND ")
            End If

            strParam = String.Format("@GpsDhF{0}", idx.ToString())
            ' GpsFim is an inclusive bound (<=), unlike Filtro.GpsDhF.
            sb.Append(String.Format("	P.GPS_DH <= {0} ", strParam))
            oCmd.Parameters.AddWithValue(strParam, cls.GpsFim.Value)
          End If

          sb.Append(" ) ")
          idx += 1
        Next
        sb.Append(" ) ")
      End If

      ' This is written after the group, so it is ANDed onto everything before it. CodMaiorQue 500
      ' keeps only COD 501 and up.
      If Filtro.CodMaiorQue.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD > @CodMaiorQue ")
        oCmd.Parameters.AddWithValue("@CodMaiorQue", Filtro.CodMaiorQue.Value)
      End If

    End If
  End Sub

  ''' <summary>
  ''' Splits a comma-separated list into items. Outside single quotes, whitespace is dropped and a
  ''' comma ends an item. Inside quotes every character is kept, commas and spaces included, and a
  ''' doubled quote stands for one quote. "'AB C', D ,'x''y'" gives AB C, D and x'y. The last item
  ''' is always added, so a trailing comma yields a final empty item, and quoted and unquoted text
  ''' that touch join into one item.
  ''' </summary>
  Private Shared Function SeparaListaGPSID(ByVal sLista As String) As List(Of String)
    Dim lItens As New List(Of String)
    Dim sbItem As New StringBuilder()
    Dim bAspas As Boolean = False
    Dim i As Integer = 0
    Do While i < sLista.Length
      Dim c As Char = sLista(i)
      If bAspas Then
        If c = "'"c Then
          ' The extra i += 1 skips the second quote of the pair, so only one quote is kept.
          If i + 1 < sLista.Length AndAlso sLista(i + 1) = "'"c Then
            sbItem.Append(c)
            i += 1
          Else
            bAspas = False
          End If
        Else
          sbItem.Append(c)
        End If
      ElseIf c = "'"c Then
        bAspas = True
      ElseIf c = ","c Then
        lItens.Add(sbItem.ToString())
        sbItem.Clear()
      ElseIf Not Char.IsWhiteSpace(c) Then
        sbItem.Append(c)
      End If
      i += 1
    Loop
    lItens.Add(sbItem.ToString())
    Return lItens
  End Function

  ''' <summary>
  ''' Builds the shared SELECT of the seven columns CarregaDR reads, from GPS_DADOS aliased P, with
  ''' no WHERE clause. Callers rely on it starting with the word SELECT, for the TOP replacement,
  ''' and ending with a space, for appended clauses.
  ''' </summary>
  Protected Shared Function SqlSelect() As String
    'inicializa o stringbuilder e define o select básico
    Dim sb As New StringBuilder

    sb.Append("SELECT	P.COD ")
    sb.Append("	,P.GPS_CURSO ")
    sb.Append("	,P.GPS_DH ")
    sb.Append("	,P.GPS_ID ")
    sb.Append("	,P.GPS_LAT ")
    sb.Append("	,P.GPS_LONG ")
    sb.Append("	,P.GPS_VEL ")
    sb.Append("FROM	GPS_DADOS P ")
    'retorna
    Return sb.ToString()

  End Function

  ''' <summary>
  ''' Reads columns by name, so the query must include all seven. Numbers pass through ToString
  ''' and Parse under the current culture; dates are read directly. NULL becomes Nothing, or String.Empty for
  ''' GPS_ID.
  ''' </summary>
  Protected Shared Sub CarregaDR(ByVal oDR As Object, ByRef obj As BOGPSDado)
    If oDR("COD") IsNot DBNull.Value Then
      obj._Cod = CType(oDR("COD"), Nullable(Of Integer))
    Else
      obj._Cod = Nothing
    End If

    If oDR("GPS_CURSO") IsNot DBNull.Value Then
      obj._GpsCurso = Single.Parse(oDR("GPS_CURSO").ToString())
    Else
      obj._GpsCurso = Nothing
    End If

    If oDR("GPS_DH") IsNot DBNull.Value Then
      obj._GpsDh = CType(oDR("GPS_DH"), DateTime)
    Else
      obj._GpsDh = Nothing
    End If

    If oDR("GPS_ID") IsNot DBNull.Value Then
      obj._GpsId = oDR("GPS_ID").ToString()
    Else
      ' A NULL GPS_ID becomes String.Empty here, and Salva writes String.Empty back as NULL, so a
      ' load-and-save round trip keeps it NULL.
      obj._GpsId = String.Empty
    End If

    If oDR("GPS_LAT") IsNot DBNull.Value Then
      obj._GpsLat = Single.Parse(oDR("GPS_LAT").ToString())
    Else
      obj._GpsLat = Nothing
    End If

    If oDR("GPS_LONG") IsNot DBNull.Value Then
      obj._GpsLong = Single.Parse(oDR("GPS_LONG").ToString())
    Else
      obj._GpsLong = Nothing
    End If

    If oDR("GPS_VEL") IsNot DBNull.Value Then
      obj._GpsVel = Single.Parse(oDR("GPS_VEL").ToString())
    Else
      obj._GpsVel = Nothing
    End If

  End Sub

  ''' <summary>
  ''' Inserts obj when _Cod has no value; otherwise it updates the row with that COD. On insert it
  ''' writes the new identity back into obj._Cod. Without Trans it opens and commits its own
  ''' transaction; with Trans it only enlists its commands and leaves commit or rollback to the
  ''' caller. Trans is ByVal, so clearing it inside never changes the caller's variable.
  ''' </summary>
  Public Shared Sub Salva(ByRef obj As BOGPSDado, Optional ByVal Trans As Object = Nothing)
    'inicializa a conexão
    Dim cn As SqlConnection = Nothing
    Dim ex1 As ApplicationException = Nothing
    Dim bInclusao As Boolean
    Dim bTransExterno As Boolean

    If Trans Is Nothing Then
      bTransExterno = False
      Try
        cn = DBControl.GetDBConnection(eDatabases.GPS)
      Catch ex As Exception
        Throw New ApplicationException("GPSDado: Erro durante a conexão com o banco de dados. ", ex)
      End Try
    Else
      bTransExterno = True
      cn = Trans.Connection
    End If

    Try
      If Not bTransExterno Then
        Trans = cn.BeginTransaction
      End If

      ' cria o comando
      Using cmd As New SqlCommand
        cmd.Connection = cn
        cmd.Transaction = Trans

        'define o comando SQL de update/insert
        Dim sbSQL As New StringBuilder
        With cmd
          If Not obj._Cod.HasValue Then
            bInclusao = True
            sbSQL.Append("INSERT INTO GPS_DADOS_PRINCIPAL( ")
            sbSQL.Append("	GPS_CURSO ")
            sbSQL.Append("	,GPS_DH ")
            sbSQL.Append("	,GPS_ID ")
            sbSQL.Append("	,GPS_LAT ")
            sbSQL.Append("	,GPS_LONG ")
            sbSQL.Append("	,GPS_VEL ")
            sbSQL.Append(") VALUES ( ")
            sbSQL.Append("	@GPS_CURSO ")
            sbSQL.Append("	,@GPS_DH ")
            sbSQL.Append("	,@GPS_ID ")
            sbSQL.Append("	,@GPS_LAT ")
            sbSQL.Append("	,@GPS_LONG ")
            sbSQL.Append("	, @GPS_VEL ")
            sbSQL.Append(") ")
          Else
            sbSQL.Append("UPDATE GPS_DADOS_PRINCIPAL SET ")
            sbSQL.Append("	GPS_CURSO = @GPS_CURSO ")
            sbSQL.Append("	,GPS_DH = @GPS_DH ")
            sbSQL.Append("	,GPS_ID = @GPS_ID ")
            sbSQL.Append("	,GPS_LAT = @GPS_LAT ")
            sbSQL.Append("	,GPS_LONG = @GPS_LONG ")
            sbSQL.Append("	,GPS_VEL = @GPS_VEL ")
            sbSQL.Append("WHERE	COD = @COD ")

            cmd.Parameters.AddWithValue("@COD", obj._Cod.Value)
          End If

          If obj._GpsCurso.HasValue Then
            cmd.Parameters.AddWithValue("@GPS_CURSO", obj._GpsCurso.Value)
          Else
            ' For a missing value the parameter is declared with an explicit SqlDbType and given
            ' DBNull.Value, so NULL is sent with the column's type.
            cmd.Parameters.Add("@GPS_CURSO", SqlDbType.Real)
            cmd.Parameters("@GPS_CURSO").Value = DBNull.Value
          End If

          If obj._GpsDh.HasValue Then
            cmd.Parameters.AddWithValue("@GPS_DH", obj._GpsDh.Value)
          Else
            cmd.Parameters.Add("@GPS_DH", SqlDbType.DateTime)
            cmd.Parameters("@GPS_DH").Value = DBNull.Value
          End If

          ' An empty GpsId is saved as NULL, the reverse of CarregaDR's mapping from NULL to
          ' empty.
          If obj._GpsId <> String.Empty Then
            cmd.Parameters.AddWithValue("@GPS_ID", obj._GpsId)
          Else
            cmd.Parameters.Add("@GPS_ID", SqlDbType.VarChar)
            cmd.Parameters("@GPS_ID").Value = DBNull.Value
          End If

          If obj._GpsLat.HasValue Then
            cmd.Parameters.AddWithValue("@GPS_LAT", obj._GpsLat.Value)
          Else
            cmd.Parameters.Add("@GPS_LAT", SqlDbType.Real)
            cmd.Parameters("@GPS_LAT").Value = DBNull.Value
          End If

          If obj._GpsLong.HasValue Then
            cmd.Parameters.AddWithValue("@GPS_LONG", obj._GpsLong.Value)
          Else
            cmd.Parameters.Add("@GPS_LONG", SqlDbType.Real)
            cmd.Parameters("@GPS_LONG").Value = DBNull.Value
          End If

          If obj._GpsVel.HasValue Then
            cmd.Parameters.AddWithValue("@GPS_VEL", obj._GpsVel.Value)
          Else
            cmd.Parameters.Add("@GPS_VEL", SqlDbType.Real)
            cmd.Parameters("@GPS_VEL").Value = DBNull.Value
          End If

          cmd.CommandText = sbSQL.ToString

          ' Zero affected rows, which on an update means no row has this COD, is treated as a
          ' concurrent change. ex1 is set, an owned transaction is rolled back, and Exit Try skips
          ' the identity read and the commit; the Finally and the check after it then raise ex1.
          If cmd.ExecuteNonQuery = 0 Then
            ex1 = New ApplicationException("Este GPSDado foi alterado recentemente por outro usuário. Por favor atualize esta informação e tente novamente.")
            If Not bTransExterno Then
              Trans.Rollback()
              Trans.Dispose()
              Trans = Nothing
            End If

            Exit Try
          End If
        End With

        If bInclusao Then
          cmd.Parameters.Clear()
          ' @@IDENTITY returns the last identity value generated in this session in any scope,
          ' read in the same transaction right after the INSERT. CInt converts the numeric result.
          cmd.CommandText = "SELECT @@IDENTITY"
          obj._Cod = CInt(cmd.ExecuteScalar)
        End If
      End Using

      If Not bTransExterno Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch ex As SqlException
      ' Errors whose number matches SQL_CHAVE_DUPLICADA or SQL_CHAVE_INDICE_DUPLICADA set no ex1,
      ' so after the rollback the method returns normally with nothing saved. Every other SQL
      ' error is wrapped and thrown.
      If Not (ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
        ex1 = New ApplicationException("Erro durante a gravação do gpsdado. ", ex)
      End If

      If Not bTransExterno AndAlso Trans IsNot Nothing Then
        ' A completed SqlTransaction has Connection set to Nothing, so Rollback runs only while
        ' the transaction is still pending.
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If

      If Not (ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA) Then
        Throw ex1
      End If
    Catch ex As Exception
      ex1 = New ApplicationException("Erro durante a gravação do gpsdado. ", ex)

      If Not bTransExterno AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If

      Throw ex1
    Finally
      ' If an insert had already stored a new COD and a later step such as Commit failed, the id
      ' is cleared so obj is again treated as unsaved.
      If bInclusao AndAlso ex1 IsNot Nothing Then obj._Cod = Nothing
      If Not bTransExterno Then
        DBControl.ReleaseDBConnection(cn)
      End If
    End Try

    ' ex1 is set here only after the zero-rows Exit Try. The Catch blocks throw on their own, and
    ' the duplicate-key case leaves ex1 as Nothing.
    If Not ex1 Is Nothing Then
      Throw ex1
    End If

  End Sub

  ''' <summary>
  ''' Deletes the row whose COD is obj._Cod, in its own transaction when Trans is not given. The
  ''' number of deleted rows is not checked, so a missing row ends without error. A Nothing _Cod
  ''' throws at .Value inside the Try and is reported as the generic removal error.
  ''' </summary>
  Public Shared Sub Remove(ByRef obj As BOGPSDado, Optional ByVal Trans As Object = Nothing)
    'inicializa a conexão
    Dim cn As SqlConnection = Nothing
    Dim ex1 As ApplicationException = Nothing
    Dim bTransExterno As Boolean

    If Trans Is Nothing Then
      bTransExterno = False
      Try
        cn = DBControl.GetDBConnection(eDatabases.GPS)
      Catch ex As Exception
        Throw New ApplicationException("GPSDado: Erro durante a conexão com o banco de dados. ", ex)
      End Try
    Else
      bTransExterno = True
      cn = Trans.Connection
    End If

    Try
      If Not bTransExterno Then
        Trans = cn.BeginTransaction
      End If

      ' cria o comando
      Using cmd As New SqlCommand
        cmd.Connection = cn
        cmd.Transaction = Trans

        'define o comando SQL de exclusão
        Dim sbSQL As New StringBuilder
        With cmd
          sbSQL.Append("DELETE FROM GPS_DADOS_PRINCIPAL ")
          sbSQL.Append("WHERE	COD = @COD ")
          .Parameters.AddWithValue("@COD", obj._Cod.Value)

          .CommandText = sbSQL.ToString
          .ExecuteNonQuery()
        End With
      End Using

      If Not bTransExterno Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch ex As SqlException
      ' SQL_POSSUI_DEPENDENCIAS selects the message for a row that other rows depend on; any other
      ' SQL error gets the generic message.
      If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
        ex1 = New ApplicationException("Este gpsdado não pode ser removido porque outros objetos dependem dele.", ex)
      Else
        ex1 = New ApplicationException("Erro durante a remoção do gpsdado. ", ex)
      End If

      If Not bTransExterno AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If

    Catch ex As Exception
      ex1 = New ApplicationException("Erro durante a remoção do gpsdado. ", ex)

      If Not bTransExterno AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    End Try

    ' There is no Finally here: the connection is released after either Catch, and only then is
    ' ex1 thrown.
    If Not bTransExterno Then
      DBControl.ReleaseDBConnection(cn)
    End If

    If Not ex1 Is Nothing Then
      Throw ex1
    End If

  End Sub

  ''' <summary>
  ''' Finds the earliest and latest GPS_DH in GPS_DADOS for the GPS_ID values in lVeiculos and
  ''' returns True when at least one row matched. dtMinDate and dtMaxDate are written only in that
  ''' case, so on False they keep whatever the caller passed. It takes no transaction and always
  ''' uses and releases its own connection.
  ''' </summary>
  Public Shared Function CarregaDataMinMax(ByVal lVeiculos As List(Of String), ByRef dtMinDate As Nullable(Of DateTime), ByRef dtMaxDate As Nullable(Of DateTime)) As Boolean
    Dim bResult As Boolean = False

    'inicializa a conexão
    Dim cn As SqlConnection = Nothing
    Try
      cn = DBControl.GetDBConnection(eDatabases.GPS)
    Catch ex As Exception
      Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabCHAMADOSSingular")), ex)
    End Try

    Dim sSQL As StringBuilder
    Dim ex1 As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim i As Integer = 0
    Dim sWHERE As String = String.Empty

    'inicializa o comando
    Try
      'define o comando SQL de busca
      ' cria o comando
      Using cmd As New SqlCommand
        sSQL = New StringBuilder()
        sSQL.Append(" SELECT MIN(GPS_DH) AS DATA_INICIAL, MAX(GPS_DH) AS DATA_FINAL FROM GPS_DADOS ")

        ' Empty entries are skipped, but parameter names keep the list index: A, empty, B gives
        ' '@GpsId0, @GpsId2'. With no non-empty entry the IN list stays empty and the server
        ' rejects the statement. A Nothing list fails at Count. Both cases surface as the wrapped
        ' load error.
        For i = 0 To lVeiculos.Count - 1
          If Not lVeiculos(i) = [String].Empty Then
            If sWHERE = [String].Empty Then
              sWHERE = String.Format("@GpsId{0}", i.ToString())
            Else
              sWHERE = String.Format("{0}, @GpsId{1}", sWHERE, i.ToString())
            End If
            cmd.Parameters.AddWithValue(String.Format("@GpsId{0}", i.ToString()), lVeiculos(i))
          End If
        Next

        sSQL.AppendFormat(" WHERE GPS_ID IN (  {0} ) ", sWHERE)

        ' define o comando SQL de seleção
        cmd.CommandText = sSQL.ToString
        cmd.Connection = cn
        ' 60 seconds, double SqlCommand's default of 30.
        cmd.CommandTimeout = 60

        dr = cmd.ExecuteReader()

        Try
          ' MIN and MAX always return exactly one row. With no matching rows both are NULL, and
          ' the DBNull check turns that into False. When DATA_INICIAL is not NULL, DATA_FINAL is
          ' not NULL either, since both aggregate the same rows.
          If dr.Read() AndAlso dr("DATA_INICIAL") IsNot DBNull.Value Then
            dtMinDate = CType(dr("DATA_INICIAL"), DateTime)
            dtMaxDate = CType(dr("DATA_FINAL"), DateTime)
            bResult = True
          End If
        Catch ex As Exception
          ' A failure while reading gets its own message in ex1, and the reader is still closed
          ' below.
          ex1 = New ApplicationException(String.Format(TeldeRex.ML.Valor("Não foram encontrados Chamados. Contate o suporte."), TeldeRex.ML.Valor("TabCHAMADOSSingular")), ex)
        End Try

        dr.Close()
        dr = Nothing
      End Using

    Catch ex As Exception
      DBControl.FechaDataReader(dr)
      ex1 = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaF"), TeldeRex.ML.Valor("TabCHAMADOSSingular")), ex)
    End Try

    ' Released unconditionally, because this method always owns its connection.
    DBControl.ReleaseDBConnection(cn)

    If Not ex1 Is Nothing Then
      Throw ex1
    End If

    Return bResult
  End Function

End Class
