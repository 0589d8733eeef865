' Reads and writes rows of IMPRESSOES_BOLETINS for BOImpressaoBoletim objects using parameterized
' SQL built in StringBuilders. SqlSelect supplies the shared column list and FROM clause,
' MontaFiltros appends WHERE conditions from a FiltroImpressaoBoletim, and CarregaDR copies one
' reader row into the object's underscore fields. The load methods Carrega, CarregaAK1 and
' CarregaArray chain these three. Salva chooses INSERT or UPDATE from the object's key and SaveAs
' flag, checks TSTAMP on updates, and reads the new key and stamp back, while Remove deletes by
' key. Each method that opens a connection releases it before the error reaches the caller.
Imports System
Imports System.Text
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient


''' <summary>
''' Data access for IMPRESSOES_BOLETINS, all Shared. Each method either runs on a caller's
''' transaction, using its connection and never releasing it, or opens a connection through
''' DBControl and releases it before returning. Trans is late-bound and must be a SqlTransaction.
''' Database errors reach the caller as an ApplicationException with a TeldeRex message, with the
''' original error as InnerException.
''' </summary>
Public Class DBImpressaoBoletim
Friend BOImpressaoBoletim as Object ' Biblioteca de Objetos de Impresão Boletim

#Region "'Funções e Rotinas de Geração de BD'"


  ''<Generated>
  Public Const cFrom As String = "FROM	IMPRESSOES_BOLETINS P "


#End Region

  ''<Generated>
  Public Shared Function Carrega(ByRef obj As BOImpressaoBoletim, ByVal CodImpressaoBoletim As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
    ' Definição das variáveis de trabalho
    Dim cn As SqlConnection = Nothing
    Dim sb As System.Text.StringBuilder
    Dim oExcept As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    ' Stays False when no row matches the key, and obj is then left exactly as it was passed in,
    ' so callers must test the return value rather than inspect the object.
    Dim bCarregou As Boolean = False

    If Trans Is Nothing Then
      Try
        ' The database comes from obj.CurrentDB, so obj must not be Nothing even though it is
        ' filled only later. A connection failure is rethrown at once with the connection error
        ' message, since nothing was opened that would need releasing.
        cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch e As Exception
        Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
      End Try
    Else
      ' With a caller's transaction the command must run on that transaction's own connection.
      ' Trans is late-bound and this read sits outside the Try, so an argument without a
      ' Connection member fails here without the load-error wrapping.
      cn = Trans.Connection
    End If

    ' Errors inside this block are kept in oExcept instead of being thrown, so the connection
    ' release below always runs before the exception leaves the method.
    Try
      ' Definir comando e conexão

      ' Comando SQL de SELECT
      sb = New System.Text.StringBuilder()
      sb.Append(SqlSelect)
      ' SqlSelect ends with the FROM clause and has no WHERE, so the key condition is appended
      ' directly after it.
      sb.Append("WHERE  COD_IMPRESSAO_BOLETIM = @COD_IMPRESSAO_BOLETIM ")

      ' Acrescenta as cláusulas no comando SQL
      Using cm As New SqlCommand(sb.ToString, cn)
        ' The key travels as a parameter and is never concatenated into the SQL text.
        cm.Parameters.AddWithValue("@COD_IMPRESSAO_BOLETIM", CodImpressaoBoletim)

        ' Adiciona a transação ao comando, caso exista 
        If Not Trans Is Nothing Then
          ' SqlClient rejects a command on a connection that has a pending local transaction
          ' unless the command is enlisted in it, so this assignment is required whenever Trans is
          ' given.
          cm.Transaction = Trans
        End If

        ' Executa o comando e lê o resultado
        dr = cm.ExecuteReader
        ' Only the first row is read. Any further rows returned by the query would be ignored.
        If dr.Read Then
          bCarregou = True
          ' CarregaDR overwrites every mapped field of obj, including _Tstamp, which a later Salva
          ' needs for its concurrency check.
          CarregaDR(dr, obj)
        End If
        ' Closing the reader before the command is disposed and the connection released frees the
        ' connection for other commands, which matters when the connection belongs to the caller's
        ' transaction.
        dr.Close()
      End Using
    Catch e As Exception
      ' If ExecuteReader or CarregaDR failed, dr may still be open. FechaDataReader receives it,
      ' or receives Nothing when the failure came before a reader existed.
      DBControl.FechaDataReader(dr)
      oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
    End Try

    ' Libera a conexão com o Banco de Dados
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If

    ' Dispara o Exception, caso definido 
    If Not oExcept Is Nothing Then
      Throw oExcept
    End If

    Return bCarregou
  End Function

  ''<Generated>
  Public Shared Function CarregaAK1(ByRef obj as BOImpressaoBoletim, ByVal CodPaciente as system.nullable(of Integer), Optional ByVal Trans As Object = Nothing)
    ' Definição das variáveis de trabalho
    Dim cn As SqlConnection = Nothing
    Dim cm As SqlCommand
    Dim sb As System.Text.StringBuilder
    Dim oExcept As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    ' Follows the same load flow as Carrega but selects by COD_PACIENTE. The function has no As
    ' clause, so this Boolean is returned as Object.
    Dim bCarregou As Boolean = False

    If Trans Is Nothing Then
      Try
        cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch e As Exception
        Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
      End Try
    Else
      ' Only the connection is taken from the caller's transaction here. The transaction itself is
      ' attached to the command further down.
      cn = Trans.Connection
    End If

    Try
      ' Definir comando e conexão
      cm = New SqlCommand()

      ' The inner Try/Finally disposes the command even when building or running it fails, and the
      ' outer Catch still receives the error.
      Try
        sb = New System.Text.StringBuilder()
        sb.Append(SqlSelect)
        sb.Append("WHERE  COD_PACIENTE = @COD_PACIENTE ")


        ' CodPaciente must hold a value. Reading .Value of an empty Nullable throws
        ' InvalidOperationException, which the outer Catch turns into the load error.
        cm.Parameters.AddWithValue("@COD_PACIENTE", CodPaciente.Value)

        ' Define o comando SQL
        cm.CommandText = sb.ToString
        cm.Connection = cn

        ' Adiciona a transação ao comando, caso exista 
        If Not Trans Is Nothing Then
          cm.Transaction = Trans
        End If

        ' Executa o comando e lê o resultado
        dr = cm.ExecuteReader
        ' Only the first row is read and the query has no ORDER BY, so when several rows share the
        ' COD_PACIENTE, the one loaded is whichever the server returns first.
        If dr.Read Then
          bCarregou = True
          CarregaDR(dr, obj)
        End If
        dr.Close()
        dr = Nothing
      Finally
        If Not cm Is Nothing Then
          cm.Dispose()
        End If
      End Try

    Catch e As Exception
      ' Only the reader is cleaned up here, because the inner Finally has already disposed the
      ' command.
      DBControl.FechaDataReader(dr)
      oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaDo"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
    End Try

    ' Libera a conexão com o Banco de Dados
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If

    ' Dispara o Exception, caso definido 
    If Not oExcept Is Nothing Then
      Throw oExcept
    End If

    Return bCarregou
  End Function

  ''<Generated>
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroImpressaoBoletim, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
    ' Definição das variáveis de trabalho
    Dim cn As SqlConnection = Nothing
    ' Fills oList with SyleNia.ListItem entries for the records matching Filtro, leaving out the
    ' codes listed in oExceptionList. Both lists are late-bound and must expose an Items
    ' collection.
    Dim cm As SqlCommand
    Dim sb As System.Text.StringBuilder
    Dim oExcept As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    ' Starts False because the base SELECT built below has no WHERE. MontaFiltros sets it once it
    ' writes the first condition.
    Dim bWhere As Boolean = False

    If Trans Is Nothing Then
      Try
        ' This method takes the database from UseDB, which defaults to eDatabases.Producao, rather
        ' than from an object's CurrentDB.
        cn = DBControl.GetDBConnection(UseDB)
      Catch e As Exception
        Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
      End Try
    Else
      cn = Trans.Connection
    End If

    Try
      ' Definir comando e conexão
      cm = New SqlCommand()
      Try

        sb = New System.Text.StringBuilder()

        ' Adiciona comando base
        sb.Append("SELECT	")
        ' Verifica a necessidade de trazer apenas as primeiras linhas do SELECT
        If nMaxReg > 0 Then
          ' TOP is written straight after SELECT. For example, nMaxReg = 50 gives "SELECT TOP 50
          ' COD_IMPRESSAO_BOLETIM, COD_PACIENTE", and because TOP applies after ORDER BY these are
          ' the first 50 by COD_PACIENTE. Zero or a negative value leaves the row count unlimited.
          sb.AppendFormat("TOP {0} ", nMaxReg.ToString())
        End If

        ' Only the two columns a list item needs are selected. That is why rows become ListItems
        ' directly below instead of going through CarregaDR, which reads every SqlSelect column by
        ' name.
        sb.Append("COD_IMPRESSAO_BOLETIM, COD_PACIENTE ")
        ' The alias P is required, because every condition MontaFiltros writes is qualified with
        ' P.
        sb.Append("FROM	IMPRESSOES_BOLETINS AS P ")

        'Acrescenta as cláusulas no comando SQL
        MontaFiltros(Filtro, sb, cm, bWhere)

        ' Verificando exceções
        If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
          ' Exclusions are added after the filters, so they always narrow whatever MontaFiltros
          ' already selected and never widen it.
          If Not bWhere Then
            sb.Append(" WHERE ")
            bWhere = True
          Else
            sb.Append(" AND ")
          End If

          ' Each excluded code goes in as its own parameter. Three items give
          ' "COD_IMPRESSAO_BOLETIM NOT IN ( @Excecao0,@Excecao1,@Excecao2 )". Every item must be a
          ' SyleNia.ListItem, and its Value is what is sent. The clause joins whatever WHERE
          ' MontaFiltros built, which is why bWhere is passed by reference. A missing or empty
          ' list adds nothing.
          sb.Append(" COD_IMPRESSAO_BOLETIM" & " NOT IN ( ")
          Dim sbException As New StringBuilder()
          Dim nExcecao As Integer = 0
          For Each li As SyleNia.ListItem In oExceptionList.Items
            If sbException.Length > 0 Then sbException.Append(",")
            sbException.Append("@Excecao" & nExcecao.ToString())
            cm.Parameters.AddWithValue("@Excecao" & nExcecao.ToString(), li.Value)
            nExcecao += 1
          Next
          sb.Append(sbException.ToString())
          sb.Append(" ) ")
        End If

        ' Ordena a lista
        sb.Append("ORDER BY 2 ")

        ' Define o comando SQL
        cm.CommandText = sb.ToString
        cm.Connection = cn

        ' Adiciona a transação ao comando, caso exista 
        If Not Trans Is Nothing Then
          cm.Transaction = Trans
        End If

        ' Executa o comando e lê o resultado
        dr = cm.ExecuteReader
        ' The list is cleared only after ExecuteReader succeeds, so a failing query leaves oList's
        ' previous items in place. A failure while reading rows leaves the list partly filled.
        oList.Items.Clear()

        Do While dr.Read
          ' The item text is COD_PACIENTE and its value is COD_IMPRESSAO_BOLETIM, so ORDER BY 2
          ' sorts the list by its text. Convert.ToString turns a NULL COD_PACIENTE into an empty
          ' string, while CStr needs a non-NULL key.
          oList.Items.Add(New SyleNia.ListItem(Convert.ToString(dr(1)), CStr(dr(0))))
        Loop

        dr.Close()
        dr = Nothing
      Finally
        If Not cm Is Nothing Then
          cm.Dispose()
        End If
      End Try
    Catch e As Exception
      DBControl.FechaDataReader(dr)
      ' The error is stored rather than thrown, so the connection below is released first. The
      ' message uses the plural table label because a list was being loaded.
      oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaListaM"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSPlural")), e)
    End Try

    ' Libera a conexão com o Banco de Dados
    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If

    ' Dispara o Exception, caso definido 
    If Not oExcept Is Nothing Then
      Throw oExcept
    End If
  End Sub

  ''<Generated>
  Public Shared Function CarregaArray(ByVal Filtro As FiltroImpressaoBoletim, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal useDB As eDatabases = eDatabases.Producao) As BOImpressaoBoletim()
    ' Definição das variáveis de trabalho
    Dim cn As SqlConnection = Nothing
    Dim cm As SqlCommand
    Dim sb As System.Text.StringBuilder
    Dim oExcept As ApplicationException = Nothing
    Dim dr As SqlDataReader = Nothing
    Dim bWhere As Boolean = False
    ' Rows are collected in an ArrayList because their count is unknown until the reader is
    ' exhausted. The list becomes a typed array at the end.
    Dim oArray As System.Collections.ArrayList = New System.Collections.ArrayList()
    Dim oPer As BOImpressaoBoletim

    If Trans Is Nothing Then
      Try
        ' There is no object to supply CurrentDB, so the useDB argument chooses the database and
        ' defaults to eDatabases.Producao.
        cn = DBControl.GetDBConnection(useDB)
      Catch e As Exception
        Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
      End Try
    Else
      cn = Trans.Connection
    End If
    Try
      ' Definir comando e conexão
      cm = New SqlCommand()

      Try

        ' Monta o comando SQL
        sb = New System.Text.StringBuilder()
        sb.Append(SqlSelect)

        ' Replace rewrites every "SELECT" in the builder, and at this point the builder holds only
        ' SqlSelect's text with its single SELECT. With nMaxReg = 5 the text starts "SELECT TOP 5
        ' P.ASSINATURA". Doing this before MontaFiltros keeps the SELECT inside the CodChamado
        ' subquery unchanged.
        If nMaxReg > 0 Then
          sb.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
        End If

        'Acrescenta as cláusulas no comando SQL
        MontaFiltros(Filtro, sb, cm, bWhere)

        ' No ORDER BY is appended, so rows come back in the order the server chooses. When TOP is
        ' present, the subset kept is chosen the same way.
        cm.CommandText = sb.ToString
        cm.Connection = cn

        ' Adiciona a transação ao comando, caso exista 
        If Not Trans Is Nothing Then
          cm.Transaction = Trans
        End If

        ' Executa o comando e lê o resultado
        dr = cm.ExecuteReader()
        Do While dr.Read
          oPer = New BOImpressaoBoletim()
          ' Each row fills its own new object, including _Tstamp, so every returned item carries
          ' the stamp a later Salva UPDATE compares against.
          CarregaDR(dr, oPer)
          oArray.Add(oPer)
        Loop
        dr.Close()
        dr = Nothing
      Finally
        If Not cm Is Nothing Then
          cm.Dispose()
        End If
      End Try


    Catch e As Exception
      DBControl.FechaDataReader(dr)
      ' If reading fails partway, the partly filled ArrayList is discarded, because the exception
      ' is thrown before the return.
      oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteCargaArray"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
    End Try

    If Trans Is Nothing Then
      DBControl.ReleaseDBConnection(cn)
    End If
    If Not oExcept Is Nothing Then
      Throw oExcept
    End If

    ' ToArray with the element type yields a BOImpressaoBoletim(). When nothing matches, the
    ' result is an empty array, not Nothing.
    Return CType(oArray.ToArray(GetType(BOImpressaoBoletim)), BOImpressaoBoletim())
  End Function

  ''<Generated>
  Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroImpressaoBoletim, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlClient.SqlCommand, ByRef bWhere As Boolean)
    ' A Nothing filter adds no condition and leaves bWhere untouched, so the query returns every
    ' row, limited only by any TOP.
    If Not Filtro Is Nothing Then
      ' Each active filter field adds one condition: the first opens WHERE and later ones join
      ' with AND, and bWhere carries that state back to the caller. In VB a Nothing string equals
      ' String.Empty, so both Nothing and "" mean no filter on that column.
      If Filtro.CodCliente <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        ' String fields are matched with LIKE and passed unchanged, so the caller supplies any
        ' wildcards. "A%" matches codes beginning with A, while a value without wildcard
        ' characters acts as an equality test.
        sb.Append("	P.COD_CLIENTE" & " LIKE @CodCliente ")
        oCmd.Parameters.AddWithValue("@CodCliente", Filtro.CodCliente)
      End If
      If Filtro.CodEquipeSolicitacao.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_EQUIPE_SOLICITACAO" & " = @CodEquipeSolicitacao ")
        oCmd.Parameters.AddWithValue("@CodEquipeSolicitacao", Filtro.CodEquipeSolicitacao.Value)
      End If
      ' Setting both the plain field and a bound adds both conditions, so they combine with AND
      ' and neither replaces the other.
      If Filtro.CodEquipeSolicitacaoI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_EQUIPE_SOLICITACAO" & " >= @CodEquipeSolicitacaoI ")
        oCmd.Parameters.AddWithValue("@CodEquipeSolicitacaoI", Filtro.CodEquipeSolicitacaoI.Value)
      End If
      If Filtro.CodEquipeSolicitacaoF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_EQUIPE_SOLICITACAO" & " <= @CodEquipeSolicitacaoF ")
        oCmd.Parameters.AddWithValue("@CodEquipeSolicitacaoF", Filtro.CodEquipeSolicitacaoF.Value)
      End If
      If Filtro.CodImpressaoBoletim.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_IMPRESSAO_BOLETIM" & " = @CodImpressaoBoletim ")
        oCmd.Parameters.AddWithValue("@CodImpressaoBoletim", Filtro.CodImpressaoBoletim.Value)
      End If
      If Filtro.CodImpressaoBoletimI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_IMPRESSAO_BOLETIM" & " >= @CodImpressaoBoletimI ")
        oCmd.Parameters.AddWithValue("@CodImpressaoBoletimI", Filtro.CodImpressaoBoletimI.Value)
      End If
      If Filtro.CodImpressaoBoletimF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_IMPRESSAO_BOLETIM" & " <= @CodImpressaoBoletimF ")
        oCmd.Parameters.AddWithValue("@CodImpressaoBoletimF", Filtro.CodImpressaoBoletimF.Value)
      End If
      ' Parameter names are fixed per field and each is added at most once, so they cannot collide
      ' with one another or with the @Excecao names added by CarregaListaAK1Excecao.
      If Filtro.CodPaciente.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_PACIENTE" & " = @CodPaciente ")
        oCmd.Parameters.AddWithValue("@CodPaciente", Filtro.CodPaciente.Value)
      End If
      If Filtro.CodPacienteI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_PACIENTE" & " >= @CodPacienteI ")
        oCmd.Parameters.AddWithValue("@CodPacienteI", Filtro.CodPacienteI.Value)
      End If
      If Filtro.CodPacienteF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_PACIENTE" & " <= @CodPacienteF ")
        oCmd.Parameters.AddWithValue("@CodPacienteF", Filtro.CodPacienteF.Value)
      End If
      If Filtro.CodUsuarioCopiaFisica.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_USUARIO_COPIA_FISICA" & " = @CodUsuarioCopiaFisica ")
        oCmd.Parameters.AddWithValue("@CodUsuarioCopiaFisica", Filtro.CodUsuarioCopiaFisica.Value)
      End If
      If Filtro.CodUsuarioCopiaFisicaI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_USUARIO_COPIA_FISICA" & " >= @CodUsuarioCopiaFisicaI ")
        oCmd.Parameters.AddWithValue("@CodUsuarioCopiaFisicaI", Filtro.CodUsuarioCopiaFisicaI.Value)
      End If
      If Filtro.CodUsuarioCopiaFisicaF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_USUARIO_COPIA_FISICA" & " <= @CodUsuarioCopiaFisicaF ")
        oCmd.Parameters.AddWithValue("@CodUsuarioCopiaFisicaF", Filtro.CodUsuarioCopiaFisicaF.Value)
      End If
      If Filtro.CodUsuarioEmail.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_USUARIO_EMAIL" & " = @CodUsuarioEmail ")
        oCmd.Parameters.AddWithValue("@CodUsuarioEmail", Filtro.CodUsuarioEmail.Value)
      End If
      If Filtro.CodUsuarioEmailI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_USUARIO_EMAIL" & " >= @CodUsuarioEmailI ")
        oCmd.Parameters.AddWithValue("@CodUsuarioEmailI", Filtro.CodUsuarioEmailI.Value)
      End If
      If Filtro.CodUsuarioEmailF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_USUARIO_EMAIL" & " <= @CodUsuarioEmailF ")
        oCmd.Parameters.AddWithValue("@CodUsuarioEmailF", Filtro.CodUsuarioEmailF.Value)
      End If
      If Filtro.DatahoraCopiaFisica.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DATAHORA_COPIA_FISICA" & " = @DatahoraCopiaFisica ")
        oCmd.Parameters.AddWithValue("@DatahoraCopiaFisica", Filtro.DatahoraCopiaFisica.Value)
      End If
      If Filtro.DatahoraCopiaFisicaI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DATAHORA_COPIA_FISICA" & " >= @DatahoraCopiaFisicaI ")
        oCmd.Parameters.AddWithValue("@DatahoraCopiaFisicaI", Filtro.DatahoraCopiaFisicaI.Value)
      End If
      If Filtro.DatahoraCopiaFisicaF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DATAHORA_COPIA_FISICA" & " <= @DatahoraCopiaFisicaF ")
        oCmd.Parameters.AddWithValue("@DatahoraCopiaFisicaF", Filtro.DatahoraCopiaFisicaF.Value)
      End If
      If Filtro.DatahoraDownload.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DATAHORA_DOWNLOAD" & " = @DatahoraDownload ")
        oCmd.Parameters.AddWithValue("@DatahoraDownload", Filtro.DatahoraDownload.Value)
      End If
      If Filtro.DatahoraDownloadI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DATAHORA_DOWNLOAD" & " >= @DatahoraDownloadI ")
        oCmd.Parameters.AddWithValue("@DatahoraDownloadI", Filtro.DatahoraDownloadI.Value)
      End If
      If Filtro.DatahoraDownloadF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DATAHORA_DOWNLOAD" & " <= @DatahoraDownloadF ")
        oCmd.Parameters.AddWithValue("@DatahoraDownloadF", Filtro.DatahoraDownloadF.Value)
      End If
      If Filtro.DatahoraEmail.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DATAHORA_EMAIL" & " = @DatahoraEmail ")
        oCmd.Parameters.AddWithValue("@DatahoraEmail", Filtro.DatahoraEmail.Value)
      End If
      If Filtro.DatahoraEmailI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DATAHORA_EMAIL" & " >= @DatahoraEmailI ")
        oCmd.Parameters.AddWithValue("@DatahoraEmailI", Filtro.DatahoraEmailI.Value)
      End If
      If Filtro.DatahoraEmailF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DATAHORA_EMAIL" & " <= @DatahoraEmailF ")
        oCmd.Parameters.AddWithValue("@DatahoraEmailF", Filtro.DatahoraEmailF.Value)
      End If
      If Filtro.DatahoraSolicitacao.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DATAHORA_SOLICITACAO" & " = @DatahoraSolicitacao ")
        oCmd.Parameters.AddWithValue("@DatahoraSolicitacao", Filtro.DatahoraSolicitacao.Value)
      End If
      If Filtro.DatahoraSolicitacaoI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DATAHORA_SOLICITACAO" & " >= @DatahoraSolicitacaoI ")
        oCmd.Parameters.AddWithValue("@DatahoraSolicitacaoI", Filtro.DatahoraSolicitacaoI.Value)
      End If
      If Filtro.DatahoraSolicitacaoF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DATAHORA_SOLICITACAO" & " <= @DatahoraSolicitacaoF ")
        oCmd.Parameters.AddWithValue("@DatahoraSolicitacaoF", Filtro.DatahoraSolicitacaoF.Value)
      End If
      If Filtro.DestinatarioEmail <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DESTINATARIO_EMAIL" & " LIKE @DestinatarioEmail ")
        oCmd.Parameters.AddWithValue("@DestinatarioEmail", Filtro.DestinatarioEmail)
      End If
      If Filtro.DestinatarioEndereco <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DESTINATARIO_ENDERECO" & " LIKE @DestinatarioEndereco ")
        oCmd.Parameters.AddWithValue("@DestinatarioEndereco", Filtro.DestinatarioEndereco)
      End If
      If Filtro.Documento <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.DOCUMENTO" & " LIKE @Documento ")
        oCmd.Parameters.AddWithValue("@Documento", Filtro.Documento)
      End If
      If Filtro.MensagemEmail <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.MENSAGEM_EMAIL" & " LIKE @MensagemEmail ")
        oCmd.Parameters.AddWithValue("@MensagemEmail", Filtro.MensagemEmail)
      End If
      If Filtro.Responsavel <> String.Empty Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.RESPONSAVEL" & " LIKE @Responsavel ")
        oCmd.Parameters.AddWithValue("@Responsavel", Filtro.Responsavel)
      End If
      If Filtro.SolicitacaoCopiaFisica.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.SOLICITACAO_COPIA_FISICA" & " = @SolicitacaoCopiaFisica ")
        oCmd.Parameters.AddWithValue("@SolicitacaoCopiaFisica", Filtro.SolicitacaoCopiaFisica.Value)
      End If
      If Filtro.SolicitacaoDownload.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.SOLICITACAO_DOWNLOAD" & " = @SolicitacaoDownload ")
        oCmd.Parameters.AddWithValue("@SolicitacaoDownload", Filtro.SolicitacaoDownload.Value)
      End If
      If Filtro.SolicitacaoEmail.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.SOLICITACAO_EMAIL" & " = @SolicitacaoEmail ")
        oCmd.Parameters.AddWithValue("@SolicitacaoEmail", Filtro.SolicitacaoEmail.Value)
      End If
      If Filtro.TipoPessoa.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.TIPO_PESSOA" & " = @TipoPessoa ")
        oCmd.Parameters.AddWithValue("@TipoPessoa", Filtro.TipoPessoa.Value)
      End If
      If Filtro.TipoPessoaI.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.TIPO_PESSOA" & " >= @TipoPessoaI ")
        oCmd.Parameters.AddWithValue("@TipoPessoaI", Filtro.TipoPessoaI.Value)
      End If
      If Filtro.TipoPessoaF.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.TIPO_PESSOA" & " <= @TipoPessoaF ")
        oCmd.Parameters.AddWithValue("@TipoPessoaF", Filtro.TipoPessoaF.Value)
      End If
      ' CodChamado has no column in this table. It keeps rows whose COD_PACIENTE belongs to a
      ' PACIENTES row with that COD_CHAMADO, through an IN subquery.
      If Filtro.CodChamado.HasValue Then
        If Not bWhere Then
          sb.Append(" WHERE ")
          bWhere = True
        Else
          sb.Append(" AND ")
        End If

        sb.Append("	P.COD_PACIENTE" & " IN (SELECT COD_PACIENTE FROM PACIENTES WHERE COD_CHAMADO = @CodChamado ) ")
        oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
      End If
    End If
  End Sub

  ''<Generated>
  Public Shared Function SqlSelect() As String
    ' Builds the column list shared by Carrega, CarregaAK1 and CarregaArray, and each piece ends
    ' with a space so the pieces join into valid SQL. CarregaDR reads these columns by name, so a
    ' column added or renamed here must be matched there and in Salva.
    Dim sb As Text.StringBuilder = New Text.StringBuilder()

    sb.Append("SELECT	P.ASSINATURA ")
    sb.Append("	,P.COD_CLIENTE ")
    sb.Append("	,P.COD_EQUIPE_SOLICITACAO ")
    sb.Append("	,P.COD_IMPRESSAO_BOLETIM ")
    sb.Append("	,P.COD_PACIENTE ")
    sb.Append("	,P.COD_USUARIO_COPIA_FISICA ")
    sb.Append("	,P.COD_USUARIO_EMAIL ")
    sb.Append("	,P.DATAHORA_COPIA_FISICA ")
    sb.Append("	,P.DATAHORA_DOWNLOAD ")
    sb.Append("	,P.DATAHORA_EMAIL ")
    sb.Append("	,P.DATAHORA_SOLICITACAO ")
    sb.Append("	,P.DESTINATARIO_EMAIL ")
    sb.Append("	,P.DESTINATARIO_ENDERECO ")
    sb.Append("	,P.DOCUMENTO ")
    sb.Append("	,P.MENSAGEM_EMAIL ")
    sb.Append("	,P.RESPONSAVEL ")
    sb.Append("	,P.SOLICITACAO_COPIA_FISICA ")
    sb.Append("	,P.SOLICITACAO_DOWNLOAD ")
    sb.Append("	,P.SOLICITACAO_EMAIL ")
    sb.Append("	,P.TIPO_PESSOA ")
    ' Cast to INT so the stamp fits obj._Tstamp. Salva compares it with the row's stamp cast
    ' to INT for the concurrency check.
    sb.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
    ' cFrom supplies the FROM clause with alias P, which every column above and every MontaFiltros
    ' condition relies on. Nothing follows it, so callers append their own WHERE.
    sb.Append(cFrom)

    Return sb.ToString
  End Function

  ''<Generated>
  Public Shared Sub CarregaDR(ByVal oDR As SqlClient.SqlDataReader, ByRef obj As BOImpressaoBoletim)
    ' Each column is read by name, so the reader must come from a query built on SqlSelect; a
    ' missing column makes the reader throw IndexOutOfRangeException. Values are assigned from
    ' Object without explicit conversion, relying on implicit conversion to each field's type.
    If oDR("ASSINATURA") IsNot DbNull.Value Then
      obj._Assinatura = oDR("ASSINATURA")
    Else
      ' _Assinatura is the only non-text column set to Nothing on NULL, and Salva sends it back as
      ' an Image-typed NULL.
      obj._Assinatura = Nothing
    End If
    If oDR("COD_CLIENTE") IsNot DbNull.Value Then
      obj._CodCliente = oDR("COD_CLIENTE")
    Else
      ' NULL in a text column becomes String.Empty, not Nothing. Salva writes String.Empty back as
      ' NULL, so a stored empty string becomes NULL the next time the object is saved.
      obj._CodCliente = String.Empty
    End If
    If oDR("COD_EQUIPE_SOLICITACAO") IsNot DbNull.Value Then
      obj._CodEquipeSolicitacao = oDR("COD_EQUIPE_SOLICITACAO")
    Else
      ' NULL in a numeric, date or flag column leaves the Nullable field without a value, and
      ' Salva sends that back as a typed NULL.
      obj._CodEquipeSolicitacao = Nothing
    End If
    If oDR("COD_IMPRESSAO_BOLETIM") IsNot DbNull.Value Then
      obj._CodImpressaoBoletim = oDR("COD_IMPRESSAO_BOLETIM")
    Else
      obj._CodImpressaoBoletim = Nothing
    End If
    If oDR("COD_PACIENTE") IsNot DbNull.Value Then
      obj._CodPaciente = oDR("COD_PACIENTE")
    Else
      obj._CodPaciente = Nothing
    End If
    If oDR("COD_USUARIO_COPIA_FISICA") IsNot DbNull.Value Then
      obj._CodUsuarioCopiaFisica = oDR("COD_USUARIO_COPIA_FISICA")
    Else
      obj._CodUsuarioCopiaFisica = Nothing
    End If
    If oDR("COD_USUARIO_EMAIL") IsNot DbNull.Value Then
      obj._CodUsuarioEmail = oDR("COD_USUARIO_EMAIL")
    Else
      obj._CodUsuarioEmail = Nothing
    End If
    If oDR("DATAHORA_COPIA_FISICA") IsNot DbNull.Value Then
      obj._DatahoraCopiaFisica = oDR("DATAHORA_COPIA_FISICA")
    Else
      obj._DatahoraCopiaFisica = Nothing
    End If
    If oDR("DATAHORA_DOWNLOAD") IsNot DbNull.Value Then
      obj._DatahoraDownload = oDR("DATAHORA_DOWNLOAD")
    Else
      obj._DatahoraDownload = Nothing
    End If
    If oDR("DATAHORA_EMAIL") IsNot DbNull.Value Then
      obj._DatahoraEmail = oDR("DATAHORA_EMAIL")
    Else
      obj._DatahoraEmail = Nothing
    End If
    If oDR("DATAHORA_SOLICITACAO") IsNot DbNull.Value Then
      obj._DatahoraSolicitacao = oDR("DATAHORA_SOLICITACAO")
    Else
      obj._DatahoraSolicitacao = Nothing
    End If
    If oDR("DESTINATARIO_EMAIL") IsNot DbNull.Value Then
      obj._DestinatarioEmail = oDR("DESTINATARIO_EMAIL")
    Else
      obj._DestinatarioEmail = String.Empty
    End If
    If oDR("DESTINATARIO_ENDERECO") IsNot DbNull.Value Then
      obj._DestinatarioEndereco = oDR("DESTINATARIO_ENDERECO")
    Else
      obj._DestinatarioEndereco = String.Empty
    End If
    If oDR("DOCUMENTO") IsNot DbNull.Value Then
      obj._Documento = oDR("DOCUMENTO")
    Else
      obj._Documento = String.Empty
    End If
    If oDR("MENSAGEM_EMAIL") IsNot DbNull.Value Then
      obj._MensagemEmail = oDR("MENSAGEM_EMAIL")
    Else
      obj._MensagemEmail = String.Empty
    End If
    If oDR("RESPONSAVEL") IsNot DbNull.Value Then
      obj._Responsavel = oDR("RESPONSAVEL")
    Else
      obj._Responsavel = String.Empty
    End If
    If oDR("SOLICITACAO_COPIA_FISICA") IsNot DbNull.Value Then
      obj._SolicitacaoCopiaFisica = oDR("SOLICITACAO_COPIA_FISICA")
    Else
      obj._SolicitacaoCopiaFisica = Nothing
    End If
    If oDR("SOLICITACAO_DOWNLOAD") IsNot DbNull.Value Then
      obj._SolicitacaoDownload = oDR("SOLICITACAO_DOWNLOAD")
    Else
      obj._SolicitacaoDownload = Nothing
    End If
    If oDR("SOLICITACAO_EMAIL") IsNot DbNull.Value Then
      obj._SolicitacaoEmail = oDR("SOLICITACAO_EMAIL")
    Else
      obj._SolicitacaoEmail = Nothing
    End If
    If oDR("TIPO_PESSOA") IsNot DbNull.Value Then
      obj._TipoPessoa = oDR("TIPO_PESSOA")
    Else
      obj._TipoPessoa = Nothing
    End If
    If oDR("TSTAMP") IsNot DbNull.Value Then
      obj._Tstamp = oDR("TSTAMP")
    Else
      obj._Tstamp = Nothing
    End If
  End Sub

  ''<Generated>
  Public Shared Sub Salva(ByRef obj As BOImpressaoBoletim, Optional ByVal Trans As Object = Nothing)
    ' Definição das variáveis de trabalho
    Dim cn As SqlConnection = Nothing
    Dim cm As SqlCommand
    Dim sb As System.Text.StringBuilder
    ' bExternalTrans is True when the caller passed a transaction. In that case this method never
    ' commits, rolls back or releases the connection; those steps stay with the caller. When it is
    ' False, the method opens its own connection and transaction and ends both.
    Dim bExternalTrans, bDoInsert As Boolean
    Dim oExcept As ApplicationException = Nothing

    ' Verificar se já temos transação
    If Trans Is Nothing Then
      bExternalTrans = False
      Try
        ' Nao? ok, abrir conexao
        cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch e As Exception
        Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
      End Try
    Else
      ' sim, nao precisamos fazer nada
      bExternalTrans = True
      cn = Trans.Connection
    End If

    ' From here on, the connection is released in this Try's Finally, so the release runs whether
    ' the save succeeds, is rejected for zero rows, or throws.
    Try
      ' vai gravar o BO.. comecar transacao
      If Not bExternalTrans Then
        ' Trans is a ByVal parameter, so the transaction begun here is local to this call and
        ' never reaches the caller.
        Trans = cn.BeginTransaction()
      End If

      ' Definir comando e conexão
      cm = New SqlCommand()

      Try
        ' Iniciando comando
        cm.Connection = cn
        ' Every command in this method uses this same transaction, including the identity and
        ' TSTAMP reads below, so those reads see the row just written before it is committed.
        cm.Transaction = Trans

        ' Define o tipo de comando (INSERT/UPDATE) que será dado
        sb = New System.Text.StringBuilder()

        With cm
          ' Four cases follow. With no key, a plain INSERT runs and the key is read back from
          ' @@IDENTITY. With SaveAs and a key, an INSERT writes that key. With SaveAs and no key,
          ' a plain INSERT runs and the identity is read back. With a key and no SaveAs, an UPDATE
          ' runs, guarded by TSTAMP.
          If Not obj._CodImpressaoBoletim.HasValue Or obj.SaveAs Then
            bDoInsert = True
            ' TSTAMP is not in the column list, so the INSERT never supplies it. For a non-SaveAs
            ' save, the stored value is read back afterwards.
            sb.Append("INSERT INTO IMPRESSOES_BOLETINS( ")
            sb.Append("	ASSINATURA ")
            sb.Append("	,COD_CLIENTE ")
            sb.Append("	,COD_EQUIPE_SOLICITACAO ")
            sb.Append("	,COD_PACIENTE ")
            sb.Append("	,COD_USUARIO_COPIA_FISICA ")
            sb.Append("	,COD_USUARIO_EMAIL ")
            sb.Append("	,DATAHORA_COPIA_FISICA ")
            sb.Append("	,DATAHORA_DOWNLOAD ")
            sb.Append("	,DATAHORA_EMAIL ")
            sb.Append("	,DATAHORA_SOLICITACAO ")
            sb.Append("	,DESTINATARIO_EMAIL ")
            sb.Append("	,DESTINATARIO_ENDERECO ")
            sb.Append("	,DOCUMENTO ")
            sb.Append("	,MENSAGEM_EMAIL ")
            sb.Append("	,RESPONSAVEL ")
            sb.Append("	,SOLICITACAO_COPIA_FISICA ")
            sb.Append("	,SOLICITACAO_DOWNLOAD ")
            sb.Append("	,SOLICITACAO_EMAIL ")
            sb.Append("	,TIPO_PESSOA ")
            sb.Append(") VALUES ( ")
            sb.Append("	@ASSINATURA ")
            sb.Append("	,@COD_CLIENTE ")
            sb.Append("	,@COD_EQUIPE_SOLICITACAO ")
            sb.Append("	,@COD_PACIENTE ")
            sb.Append("	,@COD_USUARIO_COPIA_FISICA ")
            sb.Append("	,@COD_USUARIO_EMAIL ")
            sb.Append("	,@DATAHORA_COPIA_FISICA ")
            sb.Append("	,@DATAHORA_DOWNLOAD ")
            sb.Append("	,@DATAHORA_EMAIL ")
            sb.Append("	,@DATAHORA_SOLICITACAO ")
            sb.Append("	,@DESTINATARIO_EMAIL ")
            sb.Append("	,@DESTINATARIO_ENDERECO ")
            sb.Append("	,@DOCUMENTO ")
            sb.Append("	,@MENSAGEM_EMAIL ")
            sb.Append("	,@RESPONSAVEL ")
            sb.Append("	,@SOLICITACAO_COPIA_FISICA ")
            sb.Append("	,@SOLICITACAO_DOWNLOAD ")
            sb.Append("	,@SOLICITACAO_EMAIL ")
            sb.Append("	,@TIPO_PESSOA ")
            sb.Append(") ")

            ' Verifica se é necessário colocar a coluna PK no comando de INSERT (SaveAs)
            If obj.SaveAs AndAlso obj._CodImpressaoBoletim.HasValue Then
              ' No identity is read back for a SaveAs with a key because the key is supplied
              ' explicitly. With no key SaveAs stays a plain insert.
              bDoInsert = False
              ' With a key, SaveAs inserts with the key the object holds, so the key column and its
              ' parameter are spliced in just before COD_CLIENTE in both lists. Both replacements
              ' anchor on ",COD_CLIENTE" and ",@COD_CLIENTE", so those entries must keep that
              ' exact spelling and the same position in both lists.
              sb.Replace(",COD_CLIENTE", ",COD_IMPRESSAO_BOLETIM ,COD_CLIENTE ")
              sb.Replace(",@COD_CLIENTE", ",@COD_IMPRESSAO_BOLETIM ,@COD_CLIENTE ")
            End If
          Else
            ' The key is not updated here; it only locates the row in the WHERE clause.
            sb.Append("UPDATE IMPRESSOES_BOLETINS SET ")
            sb.Append("	ASSINATURA = @ASSINATURA ")
            sb.Append("	,COD_CLIENTE = @COD_CLIENTE ")
            sb.Append("	,COD_EQUIPE_SOLICITACAO = @COD_EQUIPE_SOLICITACAO ")
            sb.Append("	,COD_PACIENTE = @COD_PACIENTE ")
            sb.Append("	,COD_USUARIO_COPIA_FISICA = @COD_USUARIO_COPIA_FISICA ")
            sb.Append("	,COD_USUARIO_EMAIL = @COD_USUARIO_EMAIL ")
            sb.Append("	,DATAHORA_COPIA_FISICA = @DATAHORA_COPIA_FISICA ")
            sb.Append("	,DATAHORA_DOWNLOAD = @DATAHORA_DOWNLOAD ")
            sb.Append("	,DATAHORA_EMAIL = @DATAHORA_EMAIL ")
            sb.Append("	,DATAHORA_SOLICITACAO = @DATAHORA_SOLICITACAO ")
            sb.Append("	,DESTINATARIO_EMAIL = @DESTINATARIO_EMAIL ")
            sb.Append("	,DESTINATARIO_ENDERECO = @DESTINATARIO_ENDERECO ")
            sb.Append("	,DOCUMENTO = @DOCUMENTO ")
            sb.Append("	,MENSAGEM_EMAIL = @MENSAGEM_EMAIL ")
            sb.Append("	,RESPONSAVEL = @RESPONSAVEL ")
            sb.Append("	,SOLICITACAO_COPIA_FISICA = @SOLICITACAO_COPIA_FISICA ")
            sb.Append("	,SOLICITACAO_DOWNLOAD = @SOLICITACAO_DOWNLOAD ")
            sb.Append("	,SOLICITACAO_EMAIL = @SOLICITACAO_EMAIL ")
            sb.Append("	,TIPO_PESSOA = @TIPO_PESSOA ")
            sb.Append("WHERE	COD_IMPRESSAO_BOLETIM = @COD_IMPRESSAO_BOLETIM ")
            ' The TSTAMP held by the object is the INT cast made in SqlSelect. The row's stamp is
            ' cast to INT here, so the UPDATE matches only while the row still carries the stamp
            ' that was loaded. A row changed or deleted since then matches nothing, and the zero
            ' count below becomes the WDadoAlteradoM error.
            sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
            .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)

          End If
          ' Adiciona parâmetros
          If obj._CodImpressaoBoletim.HasValue Then
            ' Added whenever the object has a key, because both the UPDATE's WHERE and the SaveAs
            ' INSERT reference it. A keyless INSERT neither references nor receives it.
            .Parameters.AddWithValue("@COD_IMPRESSAO_BOLETIM", obj._CodImpressaoBoletim.Value)
          End If
          ' A set value goes through AddWithValue. An empty one is added with an explicit
          ' SqlDbType and DBNull.Value, so the NULL parameter still carries the column's type
          ' (Image, VarChar, Int, DateTime or Bit) rather than a type inferred from DBNull.
          If Not obj._Assinatura Is Nothing Then
            .Parameters.AddWithValue("@ASSINATURA", obj._Assinatura)
          Else
            .Parameters.Add("@ASSINATURA", SqlDbType.Image)
            .Parameters("@ASSINATURA").Value = DBNull.Value
          End If
          ' Text fields are compared with String.Empty, so both Nothing and "" are stored as NULL.
          If obj._CodCliente <> String.Empty Then
            .Parameters.AddWithValue("@COD_CLIENTE", obj._CodCliente)
          Else
            .Parameters.Add("@COD_CLIENTE", SqlDbType.VarChar)
            .Parameters("@COD_CLIENTE").Value = DBNull.Value
          End If
          If obj._CodEquipeSolicitacao.HasValue Then
            .Parameters.AddWithValue("@COD_EQUIPE_SOLICITACAO", obj._CodEquipeSolicitacao.Value)
          Else
            .Parameters.Add("@COD_EQUIPE_SOLICITACAO", SqlDbType.Int)
            .Parameters("@COD_EQUIPE_SOLICITACAO").Value = DBNull.Value
          End If
          If obj._CodPaciente.HasValue Then
            .Parameters.AddWithValue("@COD_PACIENTE", obj._CodPaciente.Value)
          Else
            .Parameters.Add("@COD_PACIENTE", SqlDbType.Int)
            .Parameters("@COD_PACIENTE").Value = DBNull.Value
          End If
          If obj._CodUsuarioCopiaFisica.HasValue Then
            .Parameters.AddWithValue("@COD_USUARIO_COPIA_FISICA", obj._CodUsuarioCopiaFisica.Value)
          Else
            .Parameters.Add("@COD_USUARIO_COPIA_FISICA", SqlDbType.Int)
            .Parameters("@COD_USUARIO_COPIA_FISICA").Value = DBNull.Value
          End If
          If obj._CodUsuarioEmail.HasValue Then
            .Parameters.AddWithValue("@COD_USUARIO_EMAIL", obj._CodUsuarioEmail.Value)
          Else
            .Parameters.Add("@COD_USUARIO_EMAIL", SqlDbType.Int)
            .Parameters("@COD_USUARIO_EMAIL").Value = DBNull.Value
          End If
          If obj._DatahoraCopiaFisica.HasValue Then
            .Parameters.AddWithValue("@DATAHORA_COPIA_FISICA", obj._DatahoraCopiaFisica.Value)
          Else
            .Parameters.Add("@DATAHORA_COPIA_FISICA", SqlDbType.DateTime)
            .Parameters("@DATAHORA_COPIA_FISICA").Value = DBNull.Value
          End If
          If obj._DatahoraDownload.HasValue Then
            .Parameters.AddWithValue("@DATAHORA_DOWNLOAD", obj._DatahoraDownload.Value)
          Else
            .Parameters.Add("@DATAHORA_DOWNLOAD", SqlDbType.DateTime)
            .Parameters("@DATAHORA_DOWNLOAD").Value = DBNull.Value
          End If
          If obj._DatahoraEmail.HasValue Then
            .Parameters.AddWithValue("@DATAHORA_EMAIL", obj._DatahoraEmail.Value)
          Else
            .Parameters.Add("@DATAHORA_EMAIL", SqlDbType.DateTime)
            .Parameters("@DATAHORA_EMAIL").Value = DBNull.Value
          End If
          If obj._DatahoraSolicitacao.HasValue Then
            .Parameters.AddWithValue("@DATAHORA_SOLICITACAO", obj._DatahoraSolicitacao.Value)
          Else
            .Parameters.Add("@DATAHORA_SOLICITACAO", SqlDbType.DateTime)
            .Parameters("@DATAHORA_SOLICITACAO").Value = DBNull.Value
          End If
          If obj._DestinatarioEmail <> String.Empty Then
            .Parameters.AddWithValue("@DESTINATARIO_EMAIL", obj._DestinatarioEmail)
          Else
            .Parameters.Add("@DESTINATARIO_EMAIL", SqlDbType.VarChar)
            .Parameters("@DESTINATARIO_EMAIL").Value = DBNull.Value
          End If
          If obj._DestinatarioEndereco <> String.Empty Then
            .Parameters.AddWithValue("@DESTINATARIO_ENDERECO", obj._DestinatarioEndereco)
          Else
            .Parameters.Add("@DESTINATARIO_ENDERECO", SqlDbType.VarChar)
            .Parameters("@DESTINATARIO_ENDERECO").Value = DBNull.Value
          End If
          If obj._Documento <> String.Empty Then
            .Parameters.AddWithValue("@DOCUMENTO", obj._Documento)
          Else
            .Parameters.Add("@DOCUMENTO", SqlDbType.VarChar)
            .Parameters("@DOCUMENTO").Value = DBNull.Value
          End If
          If obj._MensagemEmail <> String.Empty Then
            .Parameters.AddWithValue("@MENSAGEM_EMAIL", obj._MensagemEmail)
          Else
            .Parameters.Add("@MENSAGEM_EMAIL", SqlDbType.VarChar)
            .Parameters("@MENSAGEM_EMAIL").Value = DBNull.Value
          End If
          If obj._Responsavel <> String.Empty Then
            .Parameters.AddWithValue("@RESPONSAVEL", obj._Responsavel)
          Else
            .Parameters.Add("@RESPONSAVEL", SqlDbType.VarChar)
            .Parameters("@RESPONSAVEL").Value = DBNull.Value
          End If
          If obj._SolicitacaoCopiaFisica.HasValue Then
            .Parameters.AddWithValue("@SOLICITACAO_COPIA_FISICA", obj._SolicitacaoCopiaFisica.Value)
          Else
            .Parameters.Add("@SOLICITACAO_COPIA_FISICA", SqlDbType.Bit)
            .Parameters("@SOLICITACAO_COPIA_FISICA").Value = DBNull.Value
          End If
          If obj._SolicitacaoDownload.HasValue Then
            .Parameters.AddWithValue("@SOLICITACAO_DOWNLOAD", obj._SolicitacaoDownload.Value)
          Else
            .Parameters.Add("@SOLICITACAO_DOWNLOAD", SqlDbType.Bit)
            .Parameters("@SOLICITACAO_DOWNLOAD").Value = DBNull.Value
          End If
          If obj._SolicitacaoEmail.HasValue Then
            .Parameters.AddWithValue("@SOLICITACAO_EMAIL", obj._SolicitacaoEmail.Value)
          Else
            .Parameters.Add("@SOLICITACAO_EMAIL", SqlDbType.Bit)
            .Parameters("@SOLICITACAO_EMAIL").Value = DBNull.Value
          End If
          If obj._TipoPessoa.HasValue Then
            .Parameters.AddWithValue("@TIPO_PESSOA", obj._TipoPessoa.Value)
          Else
            .Parameters.Add("@TIPO_PESSOA", SqlDbType.Int)
            .Parameters("@TIPO_PESSOA").Value = DBNull.Value
          End If

          ' Seta o comando no objeto SqlCommand
          .CommandText = sb.ToString()

          ' Executar INSERT/UPDATE
          If .ExecuteNonQuery() = 0 Then
            ' No row was affected, which for an UPDATE means the key is gone or the TSTAMP no
            ' longer matches. The error is recorded rather than thrown, and a transaction opened
            ' by this method is rolled back at once.
            oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WDadoAlteradoM"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")))
            If Not bExternalTrans Then
              Trans.Rollback()
              Trans.Dispose()
              Trans = Nothing
            End If
            ' Exit Try leaves only the inner Try. Its Finally disposes cm, the identity and stamp
            ' reads are skipped, and the check after this block then skips the commit.
            Exit Try
          End If
        End With
        ' True only for a fresh INSERT that did not write its own key.
        If bDoInsert Then
          ' Recuperar identidade do BO
          With cm
            .Parameters.Clear()
            ' @@IDENTITY is read on the same connection and transaction immediately after the
            ' INSERT. Parameters are cleared first because this scalar query uses none.
            .CommandText = "SELECT @@IDENTITY"
            ' The new key goes into obj at once, because the TSTAMP query below looks the row up
            ' by it.
            obj._CodImpressaoBoletim = CInt(.ExecuteScalar())
          End With
        End If
        ' The stored TSTAMP is read back, so a later Salva on this instance sends the
        ' current value. A SaveAs copy keeps its source's stamp.
        If Not obj.SaveAs Then
          ' Clearing the parameters and adding only the key lets the same command run the stamp
          ' query. The key is the identity just read, or the unchanged key after an UPDATE.
          cm.Parameters.Clear()
          cm.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM IMPRESSOES_BOLETINS WHERE COD_IMPRESSAO_BOLETIM = @COD_IMPRESSAO_BOLETIM"
          cm.Parameters.AddWithValue("@COD_IMPRESSAO_BOLETIM", obj._CodImpressaoBoletim.Value)
          obj._Tstamp = CInt(cm.ExecuteScalar())
        End If
      Finally
        If Not cm Is Nothing Then
          cm.Dispose()
        End If
      End Try

      ' Nenhum registro gravado: interrompe sem efetivar a transação
      If Not oExcept Is Nothing Then
        ' The outer Finally still runs and releases the connection, and the recorded exception is
        ' thrown after the Try.
        Exit Try
      End If

      ' A caller's transaction is never committed here, so its writes become durable only when the
      ' caller commits.
      If Not bExternalTrans Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch e As SqlException
      ' The two duplicate-key error numbers map to the WErroJaCadastradoM message, which also
      ' carries the COD_PACIENTE column label. Any other SQL error gets the general save message.
      If e.Number = SQL_CHAVE_DUPLICADA Or e.Number = SQL_CHAVE_INDICE_DUPLICADA Then
        oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroJaCadastradoM"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular"), String.Format("{0} {1}.", TeldeRex.ML.Valor("WNaoPodeHaverRepeticaoEntre"), TeldeRex.ML.Valor("frmImpressoesBoletinsColCOD_PACIENTE"))), e)
      Else
        oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
      End If
      If Not bExternalTrans AndAlso Trans IsNot Nothing Then
        ' A SqlTransaction's Connection becomes Nothing once the transaction is committed or
        ' rolled back, including by the server, and Rollback would then throw. The check keeps
        ' that second error from replacing the real one.
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      ' The error is thrown from the Catch, but the Finally below runs first: it resets the key of
      ' a failed fresh insert and releases an own connection.
      Throw oExcept
    Catch e As Exception
      ' Non-SQL failures, such as a late-bound Trans without the expected members or a failed
      ' conversion, get the general save message.
      oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteGravacaoDo"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
      If Not bExternalTrans AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
      Throw oExcept
    Finally
      ' When a fresh INSERT or any later step fails, including the zero-row case, the key and
      ' stamp are cleared so the object looks unsaved again and a retry takes the INSERT path.
      ' SaveAs objects keep their values. The colon puts both assignments under the single-line
      ' If.
      If bDoInsert AndAlso Not obj.SaveAs AndAlso oExcept IsNot Nothing Then obj._CodImpressaoBoletim = Nothing : obj._Tstamp = Nothing
      If Not bExternalTrans Then
        DBControl.ReleaseDBConnection(cn)
      End If
    End Try

    ' Dispara o Exceptioon, caso definido 
    If Not oExcept Is Nothing Then
      ' Reached only in the zero-row case, since both Catch blocks throw on their own.
      Throw oExcept
    End If
  End Sub

  ''<Generated>
  Public Shared Sub Remove(ByRef obj As BOImpressaoBoletim, Optional ByVal Trans As Object = Nothing)
    ' Definição das variáveis de trabalho
    Dim cn As SqlConnection = Nothing
    Dim cm As SqlCommand
    Dim sb As System.Text.StringBuilder
    ' Unlike in Salva, errors here are stored in oExcept and never thrown from a Catch, so the
    ' release after the Try always runs before any throw.
    Dim bExternalTrans As Boolean
    Dim oExcept As ApplicationException = Nothing

    ' Verificar se já temos transação
    If Trans Is Nothing Then
      bExternalTrans = False
      Try
        ' Nao? ok, abrir conexao
        cn = DBControl.GetDBConnection(obj.CurrentDB)
      Catch e As Exception
        Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDeConexaoBD"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
      End Try
    Else
      ' sim, nao precisamos fazer nada
      bExternalTrans = True
      cn = Trans.Connection
    End If

    Try
      ' vai remover o BO.. comecar transacao
      If Not bExternalTrans Then
        ' Without a caller transaction, the DELETE runs in its own transaction, which is committed
        ' only after ExecuteNonQuery returns.
        Trans = cn.BeginTransaction()
      End If

      ' Definir comando e conexão
      cm = New SqlCommand()

      Try

        ' Iniciando comando
        cm.Connection = cn
        cm.Transaction = Trans

        With cm
          sb = New System.Text.StringBuilder()

          ' The DELETE has no TSTAMP condition, so the row is deleted whatever has changed since
          ' it was loaded.
          sb.Append("DELETE FROM IMPRESSOES_BOLETINS ")
          sb.Append("WHERE	COD_IMPRESSAO_BOLETIM = @COD_IMPRESSAO_BOLETIM ")
          ' The object must hold a key. An empty Nullable throws here, inside the Try, and
          ' surfaces as the removal error after an own transaction is rolled back.
          .Parameters.AddWithValue("@COD_IMPRESSAO_BOLETIM", obj._CodImpressaoBoletim.Value)

          ' Seta o comando no objeto SqlCommand
          .CommandText = sb.ToString()

          ' Executar DELETE
          .ExecuteNonQuery()
        End With
      Finally
        If Not cm Is Nothing Then
          cm.Dispose()
        End If
      End Try

      ' The affected-row count is not checked, so removing a key with no row completes without
      ' error. obj keeps its key and fields after the delete.
      If Not bExternalTrans Then
        Trans.Commit()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch e As SqlException
      ' SQL_POSSUI_DEPENDENCIAS selects the WErroDependenciaM message, and every other SQL error
      ' gets the general removal message.
      If e.Number = SQL_POSSUI_DEPENDENCIAS Then
        oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDependenciaM"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
      Else
        oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
      End If
      If Not bExternalTrans AndAlso Trans IsNot Nothing Then
        ' This is the same guard as in Salva: Rollback runs only while the transaction still has a
        ' connection, leaving the recorded error intact.
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    Catch e As Exception
      oExcept = New ApplicationException(String.Format(TeldeRex.ML.Valor("WErroDuranteRemocaoDo"), TeldeRex.ML.Valor("TabIMPRESSOES_BOLETINSSingular")), e)
      If Not bExternalTrans AndAlso Trans IsNot Nothing Then
        If Trans.Connection IsNot Nothing Then Trans.Rollback()
        Trans.Dispose()
        Trans = Nothing
      End If
    End Try

    ' Libera a conexão com o Banco de Dados
    If Not bExternalTrans Then
      ' Runs whether or not the delete failed, since neither Catch rethrows.
      DBControl.ReleaseDBConnection(cn)
    End If

    ' Dispara o Exception, caso definido 
    If Not oExcept Is Nothing Then
      Throw oExcept
    End If
  End Sub

End Class
