Imports System.Data.SqlClient
Imports SAPHPBO
Imports System.Text
Imports TeldeRex
''' <summary>
''' Shared data access for the LOCAIS table. Each public method takes an optional Trans. When
''' one is given, its connection is used, and committing, rolling back and releasing stay with
''' the caller.
''' </summary>
Public Class DBLocal
    Friend BOLocal As Object
    'Carrega os dados de um LOCAL 
    Public Shared Function Carrega(ByRef obj As BOLocal, ByVal CodLocal As Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal oDataBase As eDatabases? = Nothing) As Boolean

        ' Con stays Nothing until it comes either from DBControl or from the caller's transaction.
        ' The release near the end is guarded by the same Trans test, so only a connection fetched
        ' here is handed back.
        Dim Con As SqlConnection = Nothing
        Dim sb As StringBuilder
        ' appEx holds a read failure until the connection has been released. Throwing straight
        ' from the Catch would skip that release step.
        Dim appEx As ApplicationException = Nothing
        ' oDR is declared outside the Try so the Catch can reach a reader that ExecuteReader
        ' opened before a later step failed.
        Dim oDR As SqlDataReader = Nothing
        ' RegCarregado becomes the return value. It turns True only after a row was read and
        ' copied into obj. When no row matches, CarregaDR never runs and this method leaves obj's
        ' fields as they were.
        Dim RegCarregado As Boolean = False

        If Trans Is Nothing Then
            Try
                ' obj is read even when oDataBase is given. A Nothing obj therefore raises
                ' NullReferenceException here, and the Catch below reports it as a connection
                ' error.
                Dim xdb As eDatabases = obj.CurrentDB
                ' oDataBase overrides obj.CurrentDB, and it only applies when no Trans is
                ' passed.
                If (oDataBase.HasValue) Then
                    ' With oDataBase set, the object's own database is ignored for this read. For
                    ' example, an object tied to another database can still be loaded from the one
                    ' named here.
                    xdb = oDataBase.Value
                End If
                ' Any failure to get the connection, including a bad database value, is wrapped by
                ' the Catch with the original exception kept as InnerException.
                Con = DBControl.GetDBConnection(xdb)
            Catch ex As Exception
                ' A connection failure is thrown at once. There is nothing to release yet.
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAISSingular")), ex)
            End Try
        Else
            ' Trans is late-bound, so it must expose Connection and be usable as a
            ' SqlTransaction for the command.
            Con = Trans.Connection
        End If

        Try
            ' A new builder is used on each call, so concurrent callers of this Shared method
            ' never share query text.
            sb = New StringBuilder
            sb.Append(SqlSelect)
            ' SqlSelect ends with "FROM LOCAIS P ", so the full text reads "... FROM LOCAIS P
            ' WHERE COD_LOCAL = @COD_LOCAL". The leading space in SqlSelect's last piece and the
            ' trailing space here keep the words apart.
            sb.Append("WHERE  COD_LOCAL = @COD_LOCAL ")

            ' The Using disposes the command on every exit, including the exception path into the
            ' Catch.
            Using oCmd As New SqlCommand(sb.ToString, Con)
                ' The key is bound as a parameter rather than written into the text, so a value
                ' such as 42 reaches SQL Server as an int argument.
                oCmd.Parameters.AddWithValue("@COD_LOCAL", CodLocal)
                If Trans IsNot Nothing Then
                    ' SqlClient refuses to run a command on a connection with a pending local
                    ' transaction unless the command carries that transaction. A caller's Trans
                    ' must therefore be attached before ExecuteReader.
                    oCmd.Transaction = Trans
                End If
                ' ExecuteReader needs the connection already open. Neither path in this method
                ' opens it.
                oDR = oCmd.ExecuteReader
                ' Only the first row is read.
                If oDR.Read Then
                    RegCarregado = True
                    ' CarregaDR overwrites every mapped field of obj from the row, so values set
                    ' on obj before the call do not survive a successful load.
                    CarregaDR(oDR, obj)
                End If
                ' The reader is closed before the connection can be reused. When a caller's
                ' transaction is passed, the next command on that same connection cannot start
                ' while this reader is open.
                oDR.Close()
            End Using
        Catch ex As Exception
            ' This closes a reader left open by a failure in the middle of a read, before the
            ' connection is released below.
            DBControl.FechaDataReader(oDR)
            ' The original exception is kept as InnerException, and the new one is only stored
            ' here so that the release below still happens.
            appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLOCAISSingular")), ex)
        End Try
        ' Only a connection opened by this method is released. A caller's transaction keeps
        ' its connection.
        If Trans Is Nothing Then
            ' DBControl takes back only a connection it handed out in this call. A borrowed
            ' connection must stay open for the caller's transaction.
            DBControl.ReleaseDBConnection(Con)
        End If
        ' The error is thrown only after the release, so a failed load does not keep the
        ' connection.
        If appEx IsNot Nothing Then
            Throw appEx
        End If
        ' False means no row had this COD_LOCAL. That is not treated as an error, and no exception
        ' is raised for it.
        Return RegCarregado
    End Function

    'Carrega um Array de LOCAIS 
    Public Shared Function CarregaArray(ByVal Filtro As FiltroLocal, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOLocal()
        ' Connection handling matches Carrega, except that the database comes from UseDB, which
        ' defaults to Producao, rather than from an object.
        Dim Con As SqlConnection = Nothing

        Dim sb As StringBuilder
        Dim appEx As ApplicationException = Nothing
        Dim oDR As SqlDataReader = Nothing
        ' bWhere starts False because SqlSelect writes no WHERE. MontaFiltros uses it to open the
        ' condition list with WHERE and join the rest with AND.
        Dim bWhere As Boolean = False
        ' Rows are collected in the order the reader returns them. Neither SqlSelect nor
        ' MontaFiltros adds an ORDER BY, so that order is whatever SQL Server produces.
        Dim Locais As New ArrayList
        If Trans Is Nothing Then
            Try
                Con = DBControl.GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAISSingular")), ex)
            End Try
        Else
            ' Trans is late-bound, so Connection is resolved at run time. Anything without that
            ' member fails here, outside the Try below.
            Con = Trans.Connection
        End If
        Try
            ' The command is created empty because MontaFiltros attaches parameters to it while
            ' writing the conditions. Its text can only be set once every condition has been
            ' written.
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                sb.Append(SqlSelect)
                ' SqlSelect ends at "FROM LOCAIS P", so the False in bWhere tells
                ' MontaFiltros that no WHERE has been written yet.
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' CommandText is set only after MontaFiltros has finished, so the text and the
                ' parameters it attached describe the same conditions.
                oCmd.CommandText = sb.ToString
                ' The connection is set after the text here, unlike Carrega, which passes both to
                ' the constructor. The order does not matter before ExecuteReader.
                oCmd.Connection = Con
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If
                ' With a Nothing Filtro or a filter with nothing set, no WHERE is written and
                ' every LOCAIS row is read.
                oDR = oCmd.ExecuteReader
                While oDR.Read
                    ' A new BOLocal per row keeps the array elements independent. Reusing one
                    ' object would leave every element pointing at the last row.
                    Dim obj As New BOLocal
                    CarregaDR(oDR, obj)
                    ' The ArrayList holds BOLocal objects as Object until the typed ToArray call
                    ' at the end.
                    Locais.Add(obj)
                End While
                oDR.Close()
                ' After Close, oDR is set to Nothing so that a later failure hands Nothing, not an
                ' already closed reader, to FechaDataReader in the Catch.
                oDR = Nothing
            End Using
        Catch ex As Exception
            DBControl.FechaDataReader(oDR)
            appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLOCAISSingular")), ex)
        End Try
        If Trans Is Nothing Then
            ' The release happens whether or not the read failed, because appEx is only thrown
            ' after this step.
            DBControl.ReleaseDBConnection(Con)
        End If
        If appEx IsNot Nothing Then
            Throw appEx
        End If

        ' The result is typed as a BOLocal array even when no rows were read.
        Return Locais.ToArray(GetType(BOLocal))
    End Function

    'Carrega um DataTable de LOCAIS 
    Public Shared Function CarregaDT(ByVal Filtro As FiltroLocal, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        ' With no Trans, this loader always uses Producao. It returns only COD_LOCAL, COD_CHAMADO
        ' and COD_HOSPITAL, not the full column set that CarregaDR maps.
        Dim Con As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appEx As ApplicationException = Nothing
        ' bWhere starts False because the FROM clause below is written without a WHERE.
        Dim bWhere As Boolean = False
        ' If the query fails, appEx is thrown further down, so this empty table is returned only
        ' when the table built below replaces it after Fill.
        Dim Locais As New DataTable

        If Trans Is Nothing Then
            Try
                ' This open is not tied to any object's CurrentDB, so it cannot follow a different
                ' database for the object.
                Con = DBControl.GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAISSingular")), ex)
            End Try
        Else
            Con = Trans.Connection
        End If
        Try
            Using oCmd As New SqlCommand
                sb = New StringBuilder
                ' The select list is written by hand instead of with SqlSelect, so TOP can go
                ' between SELECT and the first column. For example, "SELECT TOP 50 P.COD_LOCAL".
                sb.Append("SELECT	")
                ' nMaxReg of zero or less means no limit. With 50 the text starts "SELECT TOP
                ' 50 P.COD_LOCAL, ...".
                If (nMaxReg > 0) Then
                    ' nMaxReg goes into the text as a number, not as a parameter. Only positive
                    ' values reach this line.
                    sb.AppendFormat("TOP {0} ", nMaxReg.ToString)
                End If
                ' These three columns become the DataTable's columns, named as SQL Server returns
                ' them: COD_LOCAL, COD_CHAMADO and COD_HOSPITAL.
                sb.Append("P.COD_LOCAL, ")
                sb.Append("P.COD_CHAMADO, ")
                sb.Append("P.COD_HOSPITAL ")

                ' The alias P is required, because every condition that MontaFiltros writes names
                ' its column as P.column.
                sb.Append("FROM	LOCAIS P ")
                MontaFiltros(Filtro, sb, oCmd, bWhere)
                ' ORDER BY uses column positions 3 and 2, which are COD_HOSPITAL and then
                ' COD_CHAMADO. Reordering the select list changes the sort. This must stay
                ' after MontaFiltros, since the conditions have to come before ORDER BY.
                sb.Append(" ORDER BY 3,2 ")
                ' The text is final here: select list, optional TOP, filters, then ORDER BY.
                oCmd.CommandText = sb.ToString
                oCmd.Connection = Con
                If Trans IsNot Nothing Then
                    oCmd.Transaction = Trans
                End If
                ' A fresh table is created just before Fill, so the schema comes entirely from
                ' this query's result.
                Locais = New DataTable
                ' The adapter runs oCmd as its SelectCommand, using the command's connection and,
                ' when set, its transaction.
                Dim oDA As New SqlDataAdapter(oCmd)
                oDA.Fill(Locais)
                oDA.Dispose()
            End Using
        Catch ex As Exception
            ' No reader is closed here, because the adapter opened and closed its own reader
            ' during Fill.
            appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabLOCAISSingular")), ex)
        End Try
        If Trans Is Nothing Then
            DBControl.ReleaseDBConnection(Con)
        End If
        If appEx IsNot Nothing Then
            Throw appEx
        End If

        ' On success the table has one DataRow per matching row, sorted by COD_HOSPITAL and then
        ' COD_CHAMADO.
        Return Locais
    End Function

    ''' <summary>
    ''' Appends one condition per filter property that is set, all joined with AND. It adds a
    ''' uniquely named parameter for each. bWhere says whether a WHERE is already in sb, and
    ''' comes back True once one is written. A Nothing Filtro adds nothing.
    ''' </summary>
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroLocal, ByRef sb As StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        ' Conditions are written in a fixed order, property by property, whatever order the caller
        ' set them in. For example, CodChamado = 7 with CodHospitalI = 3 yields "WHERE
        ' P.COD_CHAMADO = @CodChamado AND P.COD_HOSPITAL >= @CodHospitalI".
        If Not Filtro Is Nothing Then
            ' For each column, X is an exact match, XI an inclusive lower bound and XF an
            ' inclusive upper bound. They can be combined: for example, XI 10 with XF 20 keeps
            ' 10 through 20.
            If Filtro.Apresentar.HasValue Then
                ' bWhere is ByRef, so the first set property writes WHERE and flips it for every
                ' later block. A caller that already wrote its own WHERE can pass True and receive
                ' only AND clauses.
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' The tab and trailing space keep this condition apart from the AND or WHERE
                ' before it and from whatever comes next in sb.
                sb.Append("	P.APRESENTAR = @Apresentar ")

                ' The value travels as a parameter on the same oCmd whose text receives the
                ' condition. The command passed in must therefore be the one that finally runs the
                ' query.
                oCmd.Parameters.AddWithValue("@Apresentar", Filtro.Apresentar.Value)
            End If
            ' Each block tests only its own property, so several blocks for one column can apply
            ' together.
            If Filtro.ApresentarI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.APRESENTAR >= @ApresentarI ")

                ' An exact value and a bound are simply ANDed. For example, Apresentar 5 with
                ' ApresentarI 10 selects nothing, since no value is both 5 and at least 10.
                oCmd.Parameters.AddWithValue("@ApresentarI", Filtro.ApresentarI.Value)
            End If
            ' An upper bound below the lower one, such as ApresentarI 20 with ApresentarF 10, is
            ' not rejected here. The query simply returns no rows.
            If Filtro.ApresentarF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.APRESENTAR <= @ApresentarF ")

                oCmd.Parameters.AddWithValue("@ApresentarF", Filtro.ApresentarF.Value)
            End If
            If Filtro.CodAmb.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                ' AddWithValue infers the SQL type from the runtime type of the filter value, so
                ' the filter's property type decides how the value is sent.
                sb.Append("	P.COD_AMB = @CodAmb ")

                oCmd.Parameters.AddWithValue("@CodAmb", Filtro.CodAmb.Value)
            End If
            If Filtro.CodAmbI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_AMB >= @CodAmbI ")

                oCmd.Parameters.AddWithValue("@CodAmbI", Filtro.CodAmbI.Value)
            End If
            If Filtro.CodAmbF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_AMB <= @CodAmbF ")

                oCmd.Parameters.AddWithValue("@CodAmbF", Filtro.CodAmbF.Value)
            End If
            ' COD_BAIRRO follows the same exact, lower-bound and upper-bound pattern as the other
            ' integer-like columns.
            If Filtro.CodBairro.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_BAIRRO = @CodBairro ")

                oCmd.Parameters.AddWithValue("@CodBairro", Filtro.CodBairro.Value)
            End If
            If Filtro.CodBairroI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_BAIRRO >= @CodBairroI ")

                oCmd.Parameters.AddWithValue("@CodBairroI", Filtro.CodBairroI.Value)
            End If
            If Filtro.CodBairroF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_BAIRRO <= @CodBairroF ")

                oCmd.Parameters.AddWithValue("@CodBairroF", Filtro.CodBairroF.Value)
            End If
            ' CodChamado filters combine with the rest by AND only. There is no OR between
            ' properties anywhere in this method.
            If Filtro.CodChamado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_CHAMADO = @CodChamado ")

                oCmd.Parameters.AddWithValue("@CodChamado", Filtro.CodChamado.Value)
            End If
            If Filtro.CodChamadoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_CHAMADO >= @CodChamadoI ")

                oCmd.Parameters.AddWithValue("@CodChamadoI", Filtro.CodChamadoI.Value)
            End If
            If Filtro.CodChamadoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_CHAMADO <= @CodChamadoF ")

                oCmd.Parameters.AddWithValue("@CodChamadoF", Filtro.CodChamadoF.Value)
            End If
            ' A CodHospital filter narrows CarregaDT, whose ORDER BY then has only one hospital
            ' value to sort by, leaving the order by COD_CHAMADO.
            If Filtro.CodHospital.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_HOSPITAL = @CodHospital ")

                oCmd.Parameters.AddWithValue("@CodHospital", Filtro.CodHospital.Value)
            End If
            If Filtro.CodHospitalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_HOSPITAL >= @CodHospitalI ")

                oCmd.Parameters.AddWithValue("@CodHospitalI", Filtro.CodHospitalI.Value)
            End If
            If Filtro.CodHospitalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_HOSPITAL <= @CodHospitalF ")

                oCmd.Parameters.AddWithValue("@CodHospitalF", Filtro.CodHospitalF.Value)
            End If
            ' An exact CodLocal filter selects the same row that Carrega loads by key, but it
            ' comes back as a one-element array or a one-row table.
            If Filtro.CodLocal.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_LOCAL = @CodLocal ")

                oCmd.Parameters.AddWithValue("@CodLocal", Filtro.CodLocal.Value)
            End If
            ' CodLocalI and CodLocalF together select a key range. For example, 100 and 199 keep
            ' keys 100 through 199, both ends included.
            If Filtro.CodLocalI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_LOCAL >= @CodLocalI ")

                oCmd.Parameters.AddWithValue("@CodLocalI", Filtro.CodLocalI.Value)
            End If
            If Filtro.CodLocalF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_LOCAL <= @CodLocalF ")

                oCmd.Parameters.AddWithValue("@CodLocalF", Filtro.CodLocalF.Value)
            End If
            If Filtro.CodSetup.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_SETUP = @CodSetup ")

                oCmd.Parameters.AddWithValue("@CodSetup", Filtro.CodSetup.Value)
            End If
            If Filtro.CodSetupI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_SETUP >= @CodSetupI ")

                oCmd.Parameters.AddWithValue("@CodSetupI", Filtro.CodSetupI.Value)
            End If
            If Filtro.CodSetupF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_SETUP <= @CodSetupF ")

                oCmd.Parameters.AddWithValue("@CodSetupF", Filtro.CodSetupF.Value)
            End If
            ' COD_TRANSP_AEREO is compared the same way as the other key columns, with no check
            ' that the value refers to an existing row.
            If Filtro.CodTranspAereo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_TRANSP_AEREO = @CodTranspAereo ")

                oCmd.Parameters.AddWithValue("@CodTranspAereo", Filtro.CodTranspAereo.Value)
            End If
            If Filtro.CodTranspAereoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_TRANSP_AEREO >= @CodTranspAereoI ")

                oCmd.Parameters.AddWithValue("@CodTranspAereoI", Filtro.CodTranspAereoI.Value)
            End If
            If Filtro.CodTranspAereoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.COD_TRANSP_AEREO <= @CodTranspAereoF ")

                oCmd.Parameters.AddWithValue("@CodTranspAereoF", Filtro.CodTranspAereoF.Value)
            End If
            ' In VB, Nothing compares equal to String.Empty, so a Nothing or empty string
            ' skips the condition. Text filters go to LIKE exactly as given, so any wildcards
            ' must already be in the value.
            If Filtro.Contato <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.CONTATO LIKE @Contato ")

                oCmd.Parameters.AddWithValue("@Contato", Filtro.Contato)
            End If
            If Filtro.ContatoFamiliar.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.CONTATO_FAMILIAR = @ContatoFamiliar ")

                oCmd.Parameters.AddWithValue("@ContatoFamiliar", Filtro.ContatoFamiliar.Value)
            End If
            ' Cost filters are compared in SQL Server against the stored money values. Both bounds
            ' are inclusive, so CustoAereaI 100 keeps a cost of exactly 100.
            If Filtro.CustoAerea.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.CUSTO_AEREA = @CustoAerea ")

                oCmd.Parameters.AddWithValue("@CustoAerea", Filtro.CustoAerea.Value)
            End If
            If Filtro.CustoAereaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.CUSTO_AEREA >= @CustoAereaI ")

                oCmd.Parameters.AddWithValue("@CustoAereaI", Filtro.CustoAereaI.Value)
            End If
            If Filtro.CustoAereaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.CUSTO_AEREA <= @CustoAereaF ")

                oCmd.Parameters.AddWithValue("@CustoAereaF", Filtro.CustoAereaF.Value)
            End If
            If Filtro.CustoEquipe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.CUSTO_EQUIPE = @CustoEquipe ")

                oCmd.Parameters.AddWithValue("@CustoEquipe", Filtro.CustoEquipe.Value)
            End If
            If Filtro.CustoEquipeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.CUSTO_EQUIPE >= @CustoEquipeI ")

                oCmd.Parameters.AddWithValue("@CustoEquipeI", Filtro.CustoEquipeI.Value)
            End If
            If Filtro.CustoEquipeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.CUSTO_EQUIPE <= @CustoEquipeF ")

                oCmd.Parameters.AddWithValue("@CustoEquipeF", Filtro.CustoEquipeF.Value)
            End If
            ' Date filters compare the full date and time. For example, a DatahoraF at midnight on
            ' a given day excludes a row stamped 23:00 on that same day.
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
            ' To keep a whole day with DatahoraF, the bound has to carry the day's last time of
            ' day, since this condition uses <= on the full value.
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
            ' DATAHORA_PREVISTA has its own set of three filters, independent of DATAHORA, and
            ' both can be applied at once.
            If Filtro.DatahoraPrevista.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA_PREVISTA = @DatahoraPrevista ")

                oCmd.Parameters.AddWithValue("@DatahoraPrevista", Filtro.DatahoraPrevista.Value)
            End If
            If Filtro.DatahoraPrevistaI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA_PREVISTA >= @DatahoraPrevistaI ")

                oCmd.Parameters.AddWithValue("@DatahoraPrevistaI", Filtro.DatahoraPrevistaI.Value)
            End If
            If Filtro.DatahoraPrevistaF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA_PREVISTA <= @DatahoraPrevistaF ")

                oCmd.Parameters.AddWithValue("@DatahoraPrevistaF", Filtro.DatahoraPrevistaF.Value)
            End If
            ' DATAHORA_SENHA_LEITO rows with NULL never satisfy a comparison, so any of these
            ' three filters drops rows where that column is NULL.
            If Filtro.DatahoraSenhaLeito.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA_SENHA_LEITO = @DatahoraSenhaLeito ")

                oCmd.Parameters.AddWithValue("@DatahoraSenhaLeito", Filtro.DatahoraSenhaLeito.Value)
            End If
            If Filtro.DatahoraSenhaLeitoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA_SENHA_LEITO >= @DatahoraSenhaLeitoI ")

                oCmd.Parameters.AddWithValue("@DatahoraSenhaLeitoI", Filtro.DatahoraSenhaLeitoI.Value)
            End If
            If Filtro.DatahoraSenhaLeitoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.DATAHORA_SENHA_LEITO <= @DatahoraSenhaLeitoF ")

                oCmd.Parameters.AddWithValue("@DatahoraSenhaLeitoF", Filtro.DatahoraSenhaLeitoF.Value)
            End If
            ' Text filters such as Endereco are compared with LIKE, so a value with no wildcard
            ' has to match the whole stored text.
            If Filtro.Endereco <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.ENDERECO LIKE @Endereco ")

                oCmd.Parameters.AddWithValue("@Endereco", Filtro.Endereco)
            End If
            If Filtro.EquipesReservadas.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.EQUIPES_RESERVADAS = @EquipesReservadas ")

                oCmd.Parameters.AddWithValue("@EquipesReservadas", Filtro.EquipesReservadas.Value)
            End If
            If Filtro.Familiar <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.FAMILIAR LIKE @Familiar ")

                oCmd.Parameters.AddWithValue("@Familiar", Filtro.Familiar)
            End If
            If Filtro.FoneAerea <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.FONE_AEREA LIKE @FoneAerea ")

                oCmd.Parameters.AddWithValue("@FoneAerea", Filtro.FoneAerea)
            End If
            If Filtro.FoneContato <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.FONE_CONTATO LIKE @FoneContato ")

                oCmd.Parameters.AddWithValue("@FoneContato", Filtro.FoneContato)
            End If
            If Filtro.FoneEquipe <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.FONE_EQUIPE LIKE @FoneEquipe ")

                oCmd.Parameters.AddWithValue("@FoneEquipe", Filtro.FoneEquipe)
            End If
            If Filtro.FoneFamiliar <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.FONE_FAMILIAR LIKE @FoneFamiliar ")

                oCmd.Parameters.AddWithValue("@FoneFamiliar", Filtro.FoneFamiliar)
            End If
            If Filtro.FoneMedico <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.FONE_MEDICO LIKE @FoneMedico ")

                oCmd.Parameters.AddWithValue("@FoneMedico", Filtro.FoneMedico)
            End If
            If Filtro.FoneRespConfirmado <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.FONE_RESP_CONFIRMADO LIKE @FoneRespConfirmado ")

                oCmd.Parameters.AddWithValue("@FoneRespConfirmado", Filtro.FoneRespConfirmado)
            End If
            ' GPS_PRECISAO is matched as text with LIKE, while GPS_QUALIDADE just below is
            ' compared as a number with = and bounds.
            If Filtro.GpsPrecisao <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.GPS_PRECISAO LIKE @GpsPrecisao ")

                oCmd.Parameters.AddWithValue("@GpsPrecisao", Filtro.GpsPrecisao)
            End If
            ' GpsQualidade compares against the stored column. CarregaDR rounds that column to an
            ' Integer, so a stored 2.5 reads back as 2 but is not matched by an exact 2.
            If Filtro.GpsQualidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.GPS_QUALIDADE = @GpsQualidade ")

                oCmd.Parameters.AddWithValue("@GpsQualidade", Filtro.GpsQualidade.Value)
            End If
            If Filtro.GpsQualidadeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.GPS_QUALIDADE >= @GpsQualidadeI ")

                oCmd.Parameters.AddWithValue("@GpsQualidadeI", Filtro.GpsQualidadeI.Value)
            End If
            If Filtro.GpsQualidadeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.GPS_QUALIDADE <= @GpsQualidadeF ")

                oCmd.Parameters.AddWithValue("@GpsQualidadeF", Filtro.GpsQualidadeF.Value)
            End If
            ' HORA_FIM is compared as a full value. CarregaDR reads it as a Date, so a date part,
            ' when present, takes part in the comparison.
            If Filtro.HoraFim.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.HORA_FIM = @HoraFim ")

                oCmd.Parameters.AddWithValue("@HoraFim", Filtro.HoraFim.Value)
            End If
            If Filtro.HoraFimI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.HORA_FIM >= @HoraFimI ")

                oCmd.Parameters.AddWithValue("@HoraFimI", Filtro.HoraFimI.Value)
            End If
            If Filtro.HoraFimF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.HORA_FIM <= @HoraFimF ")

                oCmd.Parameters.AddWithValue("@HoraFimF", Filtro.HoraFimF.Value)
            End If
            If Filtro.HoraInicio.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.HORA_INICIO = @HoraInicio ")

                oCmd.Parameters.AddWithValue("@HoraInicio", Filtro.HoraInicio.Value)
            End If
            If Filtro.HoraInicioI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.HORA_INICIO >= @HoraInicioI ")

                oCmd.Parameters.AddWithValue("@HoraInicioI", Filtro.HoraInicioI.Value)
            End If
            If Filtro.HoraInicioF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.HORA_INICIO <= @HoraInicioF ")

                oCmd.Parameters.AddWithValue("@HoraInicioF", Filtro.HoraInicioF.Value)
            End If
            If Filtro.Leito <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.LEITO LIKE @Leito ")

                oCmd.Parameters.AddWithValue("@Leito", Filtro.Leito)
            End If
            ' LeitoConfirmado is an exact match only. To take rows where the flag is NULL, it has
            ' to be left unset, which removes the condition altogether.
            If Filtro.LeitoConfirmado.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.LEITO_CONFIRMADO = @LeitoConfirmado ")

                oCmd.Parameters.AddWithValue("@LeitoConfirmado", Filtro.LeitoConfirmado.Value)
            End If
            If Filtro.Medico <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.MEDICO LIKE @Medico ")

                oCmd.Parameters.AddWithValue("@Medico", Filtro.Medico)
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
            If Filtro.Orientacoes <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.ORIENTACOES LIKE @Orientacoes ")

                oCmd.Parameters.AddWithValue("@Orientacoes", Filtro.Orientacoes)
            End If
            If Filtro.Reagendavel.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.REAGENDAVEL = @Reagendavel ")

                oCmd.Parameters.AddWithValue("@Reagendavel", Filtro.Reagendavel.Value)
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
            If Filtro.RespConfirmado <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.RESP_CONFIRMADO LIKE @RespConfirmado ")

                oCmd.Parameters.AddWithValue("@RespConfirmado", Filtro.RespConfirmado)
            End If
            ' A NULL RETORNAR fails any exact Retornar filter, so setting this property also drops
            ' rows where the column is NULL.
            If Filtro.Retornar.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.RETORNAR = @Retornar ")

                oCmd.Parameters.AddWithValue("@Retornar", Filtro.Retornar.Value)
            End If
            If Filtro.UtilizarAerea.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.UTILIZAR_AEREA = @UtilizarAerea ")

                oCmd.Parameters.AddWithValue("@UtilizarAerea", Filtro.UtilizarAerea.Value)
            End If
            If Filtro.UtilizarEquipe.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.UTILIZAR_EQUIPE = @UtilizarEquipe ")

                oCmd.Parameters.AddWithValue("@UtilizarEquipe", Filtro.UtilizarEquipe.Value)
            End If
            ' Only columns with a block here can be filtered. CRM_MEDICO, ENDERECO_CONFIRMADO,
            ' FONTE_ENDERECO, SENHA_LEITO_DESTINO and INFO_GPS have none in this method.
            If Filtro.GPSSituacao.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.GPS_SITUACAO = @GPSSituacao ")

                oCmd.Parameters.AddWithValue("@GPSSituacao", Filtro.GPSSituacao.Value)
            End If
            If Filtro.GPSSituacaoI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.GPS_SITUACAO >= @GPSSituacaoI ")

                oCmd.Parameters.AddWithValue("@GPSSituacaoI", Filtro.GPSSituacaoI.Value)
            End If
            If Filtro.GPSSituacaoF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If

                sb.Append("	P.GPS_SITUACAO <= @GPSSituacaoF ")

                oCmd.Parameters.AddWithValue("@GPSSituacaoF", Filtro.GPSSituacaoF.Value)
            End If
            ' This keeps rows whose TSTAMP, read as an integer, is strictly greater than the
            ' given value.
            If (Filtro.Timestamp.HasValue) Then
                ' This is the only condition written without a parameter. The value itself goes
                ' into the SQL text.
                If (Not bWhere) Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                ' For example, a Timestamp of 5000 gives "CAST(P.TSTAMP AS INT) > 5000", which
                ' excludes the row stamped exactly 5000.
                sb.AppendFormat(" CAST(P.TSTAMP AS INT) > {0} ", Filtro.Timestamp.Value)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the column list read by CarregaDR, with no WHERE, ending at "FROM LOCAIS P" so
    ''' callers can append conditions on alias P. Every column that CarregaDR names must appear
    ''' here, or the reader lookup throws IndexOutOfRangeException.
    ''' </summary>
    Protected Shared Function SqlSelect() As String
        ' Each piece after the first begins with a comma, so a new column must follow the same
        ' shape. It also needs a read in CarregaDR and, to be saved, an entry in both the INSERT
        ' and UPDATE texts of Salva. The alias "AS [TSTAMP]" keeps the cast column under the name
        ' CarregaDR looks up.
        Return New StringBuilder().Append("SELECT" _
            & "	APRESENTAR " _
            & "	,COD_AMB " _
            & "	,COD_BAIRRO " _
            & "	,COD_CHAMADO " _
            & "	,COD_HOSPITAL " _
            & "	,COD_LOCAL " _
            & "	,COD_SETUP " _
            & "	,COD_TRANSP_AEREO " _
            & "	,CONTATO " _
            & "	,CONTATO_FAMILIAR " _
            & "	,CRM_MEDICO " _
            & "	,CUSTO_AEREA " _
            & "	,CUSTO_EQUIPE " _
            & "	,DATAHORA " _
            & "	,DATAHORA_PREVISTA " _
            & "	,DATAHORA_SENHA_LEITO " _
            & "	,ENDERECO " _
            & "	,ENDERECO_CONFIRMADO " _
            & "	,EQUIPES_RESERVADAS " _
            & "	,FAMILIAR " _
            & "	,FONE_AEREA " _
            & "	,FONE_CONTATO " _
            & "	,FONE_EQUIPE " _
            & "	,FONE_FAMILIAR " _
            & "	,FONE_MEDICO " _
            & "	,FONTE_ENDERECO " _
            & "	,FONE_RESP_CONFIRMADO " _
            & " ,GPS_PRECISAO " _
            & " ,GPS_QUALIDADE " _
            & "	,HORA_FIM " _
            & "	,HORA_INICIO " _
            & "	,LEITO " _
            & "	,LEITO_CONFIRMADO " _
            & "	,MEDICO " _
            & "	,NUMERAL " _
            & "	,ORIENTACOES " _
            & "	,REAGENDAVEL " _
            & "	,REFERENCIA " _
            & "	,RESP_CONFIRMADO " _
            & "	,RETORNAR " _
            & "	,CAST([TSTAMP] AS INT) AS [TSTAMP] " _
            & "	,UTILIZAR_AEREA " _
            & "	,UTILIZAR_EQUIPE " _
            & "	,GPS_SITUACAO " _
            & "	,SENHA_LEITO_DESTINO " _
            & "	,INFO_GPS " _
            & " FROM	LOCAIS P ").ToString
    End Function

    ''' <summary>
    ''' Copies the current reader row into obj. NULL becomes Nothing for nullable values and
    ''' String.Empty for text.
    ''' </summary>
    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOLocal)
        ' Columns are looked up by name, so their order in SqlSelect can change freely. Each
        ' column is read twice: once for the DBNull test and once for the value.
        If (oDR("APRESENTAR") IsNot DBNull.Value) Then
            ' DirectCast to Integer? only unboxes an Int32, so these columns must come back as
            ' int. A smallint or bigint column would throw InvalidCastException.
            obj._Apresentar = DirectCast(oDR("APRESENTAR"), Integer?)
        Else
            ' Assigning Nothing clears any value that obj held before, so a NULL in the row always
            ' wins over earlier state.
            obj._Apresentar = Nothing
        End If
        If (oDR("COD_AMB") IsNot DBNull.Value) Then
            obj._CodAmb = DirectCast(oDR("COD_AMB"), Integer?)
        Else
            obj._CodAmb = Nothing
        End If
        If (oDR("COD_BAIRRO") IsNot DBNull.Value) Then
            obj._CodBairro = DirectCast(oDR("COD_BAIRRO"), Integer?)
        Else
            obj._CodBairro = Nothing
        End If
        If (oDR("COD_CHAMADO") IsNot DBNull.Value) Then
            obj._CodChamado = DirectCast(oDR("COD_CHAMADO"), Integer?)
        Else
            obj._CodChamado = Nothing
        End If
        If (oDR("COD_HOSPITAL") IsNot DBNull.Value) Then
            obj._CodHospital = DirectCast(oDR("COD_HOSPITAL"), Integer?)
        Else
            obj._CodHospital = Nothing
        End If
        If (oDR("COD_LOCAL") IsNot DBNull.Value) Then
            obj._CodLocal = DirectCast(oDR("COD_LOCAL"), Integer?)
        Else
            obj._CodLocal = Nothing
        End If
        If (oDR("COD_SETUP") IsNot DBNull.Value) Then
            obj._CodSetup = DirectCast(oDR("COD_SETUP"), Integer?)
        Else
            obj._CodSetup = Nothing
        End If
        If (oDR("COD_TRANSP_AEREO") IsNot DBNull.Value) Then
            obj._CodTranspAereo = DirectCast(oDR("COD_TRANSP_AEREO"), Integer?)
        Else
            obj._CodTranspAereo = Nothing
        End If
        If (oDR("CONTATO") IsNot DBNull.Value) Then
            ' CStr on the boxed string returns it unchanged, with no trimming or other conversion.
            obj._Contato = CStr(oDR("CONTATO"))
        Else
            obj._Contato = String.Empty
        End If
        If (oDR("CONTATO_FAMILIAR") IsNot DBNull.Value) Then
            ' Unboxing to Boolean? needs a bit column. An int column holding 0 or 1 would throw
            ' InvalidCastException here.
            obj._ContatoFamiliar = DirectCast(oDR("CONTATO_FAMILIAR"), Boolean?)
        Else
            obj._ContatoFamiliar = Nothing
        End If
        If (oDR("CRM_MEDICO") IsNot DBNull.Value) Then
            obj._CrmMedico = CStr(oDR("CRM_MEDICO"))
        Else
            obj._CrmMedico = String.Empty
        End If
        If (oDR("CUSTO_AEREA") IsNot DBNull.Value) Then
            ' CSng converts the money value, which arrives as a Decimal, to Single.
            obj._CustoAerea = CSng(oDR("CUSTO_AEREA"))
        Else
            ' A NULL cost becomes Nothing, and Salva turns it back into a Money-typed NULL
            ' parameter, so NULL costs round trip as NULL.
            obj._CustoAerea = Nothing
        End If
        If (oDR("CUSTO_EQUIPE") IsNot DBNull.Value) Then
            obj._CustoEquipe = CSng(oDR("CUSTO_EQUIPE"))
        Else
            obj._CustoEquipe = Nothing
        End If
        If (oDR("DATAHORA") IsNot DBNull.Value) Then
            ' Only a boxed DateTime unboxes to Date?. A datetimeoffset column would throw
            ' InvalidCastException here.
            obj._Datahora = DirectCast(oDR("DATAHORA"), Date?)
        Else
            obj._Datahora = Nothing
        End If
        If (oDR("DATAHORA_PREVISTA") IsNot DBNull.Value) Then
            obj._DatahoraPrevista = DirectCast(oDR("DATAHORA_PREVISTA"), Date?)
        Else
            obj._DatahoraPrevista = Nothing
        End If
        If (oDR("DATAHORA_SENHA_LEITO") IsNot DBNull.Value) Then
            obj._DatahoraSenhaLeito = DirectCast(oDR("DATAHORA_SENHA_LEITO"), Date?)
        Else
            obj._DatahoraSenhaLeito = Nothing
        End If
        If (oDR("ENDERECO") IsNot DBNull.Value) Then
            obj._Endereco = CStr(oDR("ENDERECO"))
        Else
            obj._Endereco = String.Empty
        End If
        If (oDR("ENDERECO_CONFIRMADO") IsNot DBNull.Value) Then
            obj._EnderecoConfirmado = DirectCast(oDR("ENDERECO_CONFIRMADO"), Boolean?)
        Else
            obj._EnderecoConfirmado = Nothing
        End If
        If (oDR("EQUIPES_RESERVADAS") IsNot DBNull.Value) Then
            obj._EquipesReservadas = DirectCast(oDR("EQUIPES_RESERVADAS"), Boolean?)
        Else
            obj._EquipesReservadas = Nothing
        End If
        If (oDR("FAMILIAR") IsNot DBNull.Value) Then
            obj._Familiar = CStr(oDR("FAMILIAR"))
        Else
            obj._Familiar = String.Empty
        End If
        If (oDR("FONE_AEREA") IsNot DBNull.Value) Then
            obj._FoneAerea = CStr(oDR("FONE_AEREA"))
        Else
            obj._FoneAerea = String.Empty
        End If
        If (oDR("FONE_CONTATO") IsNot DBNull.Value) Then
            obj._FoneContato = CStr(oDR("FONE_CONTATO"))
        Else
            obj._FoneContato = String.Empty
        End If
        If (oDR("FONE_EQUIPE") IsNot DBNull.Value) Then
            obj._FoneEquipe = CStr(oDR("FONE_EQUIPE"))
        Else
            obj._FoneEquipe = String.Empty
        End If
        If (oDR("FONE_FAMILIAR") IsNot DBNull.Value) Then
            obj._FoneFamiliar = CStr(oDR("FONE_FAMILIAR"))
        Else
            obj._FoneFamiliar = String.Empty
        End If
        If (oDR("FONE_MEDICO") IsNot DBNull.Value) Then
            obj._FoneMedico = CStr(oDR("FONE_MEDICO"))
        Else
            obj._FoneMedico = String.Empty
        End If
        If (oDR("FONE_RESP_CONFIRMADO") IsNot DBNull.Value) Then
            obj._FoneRespConfirmado = CStr(oDR("FONE_RESP_CONFIRMADO"))
        Else
            obj._FoneRespConfirmado = String.Empty
        End If
        If (oDR("FONTE_ENDERECO") IsNot DBNull.Value) Then
            ' This goes through the FonteEndereco member, while Salva reads the _FonteEndereco
            ' field when it writes the column.
            obj.FonteEndereco = DirectCast(oDR("FONTE_ENDERECO"), Integer?)
        Else
            obj.FonteEndereco = Nothing
        End If
        If (oDR("GPS_PRECISAO") IsNot DBNull.Value) Then
            ' GPS_PRECISAO is kept as text and not parsed, so it is stored back by Salva exactly
            ' as read.
            obj._GpsPrecisao = CStr(oDR("GPS_PRECISAO"))
        Else
            obj._GpsPrecisao = String.Empty
        End If
        If (oDR("GPS_QUALIDADE") IsNot DBNull.Value) Then
            ' CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4.
            obj._GpsQualidade = CInt(CSng(oDR("GPS_QUALIDADE")))
        Else
            obj._GpsQualidade = Nothing
        End If
        If (oDR("HORA_FIM") IsNot DBNull.Value) Then
            ' HORA_FIM and HORA_INICIO are unboxed as Date, so their columns must come back from
            ' SqlClient as DateTime, as DATAHORA does.
            obj._HoraFim = DirectCast(oDR("HORA_FIM"), Date?)
        Else
            obj._HoraFim = Nothing
        End If
        If (oDR("HORA_INICIO") IsNot DBNull.Value) Then
            obj._HoraInicio = DirectCast(oDR("HORA_INICIO"), Date?)
        Else
            obj._HoraInicio = Nothing
        End If
        If (oDR("LEITO") IsNot DBNull.Value) Then
            obj._Leito = CStr(oDR("LEITO"))
        Else
            obj._Leito = String.Empty
        End If
        If (oDR("LEITO_CONFIRMADO") IsNot DBNull.Value) Then
            obj._LeitoConfirmado = DirectCast(oDR("LEITO_CONFIRMADO"), Boolean?)
        Else
            obj._LeitoConfirmado = Nothing
        End If
        If (oDR("MEDICO") IsNot DBNull.Value) Then
            obj._Medico = CStr(oDR("MEDICO"))
        Else
            obj._Medico = String.Empty
        End If
        If (oDR("NUMERAL") IsNot DBNull.Value) Then
            obj._Numeral = CStr(oDR("NUMERAL"))
        Else
            obj._Numeral = String.Empty
        End If
        If (oDR("ORIENTACOES") IsNot DBNull.Value) Then
            obj._Orientacoes = CStr(oDR("ORIENTACOES"))
        Else
            obj._Orientacoes = String.Empty
        End If
        If (oDR("REAGENDAVEL") IsNot DBNull.Value) Then
            obj._Reagendavel = DirectCast(oDR("REAGENDAVEL"), Boolean?)
        Else
            obj._Reagendavel = Nothing
        End If
        If (oDR("REFERENCIA") IsNot DBNull.Value) Then
            obj._Referencia = CStr(oDR("REFERENCIA"))
        Else
            obj._Referencia = String.Empty
        End If
        If (oDR("RESP_CONFIRMADO") IsNot DBNull.Value) Then
            obj._RespConfirmado = CStr(oDR("RESP_CONFIRMADO"))
        Else
            obj._RespConfirmado = String.Empty
        End If
        If (oDR("RETORNAR") IsNot DBNull.Value) Then
            ' RETORNAR is unboxed as Integer?, so the column must come back as int for this line
            ' to succeed.
            obj._Retornar = DirectCast(oDR("RETORNAR"), Integer?)
        Else
            obj._Retornar = Nothing
        End If
        If (oDR("TSTAMP") IsNot DBNull.Value) Then
            ' SqlSelect casts TSTAMP to INT, which is what makes this unboxing to Integer?
            ' work. Salva sends the same number back for its concurrency check.
            obj._Tstamp = DirectCast(oDR("TSTAMP"), Integer?)
        Else
            obj._Tstamp = Nothing
        End If
        If (oDR("UTILIZAR_AEREA") IsNot DBNull.Value) Then
            obj._UtilizarAerea = DirectCast(oDR("UTILIZAR_AEREA"), Boolean?)
        Else
            obj._UtilizarAerea = Nothing
        End If
        If (oDR("UTILIZAR_EQUIPE") IsNot DBNull.Value) Then
            obj._UtilizarEquipe = DirectCast(oDR("UTILIZAR_EQUIPE"), Boolean?)
        Else
            obj._UtilizarEquipe = Nothing
        End If
        If (oDR("GPS_SITUACAO") IsNot DBNull.Value) Then
            obj._GPSSituacao = DirectCast(oDR("GPS_SITUACAO"), Integer?)
        Else
            obj._GPSSituacao = Nothing
        End If
        If (oDR("SENHA_LEITO_DESTINO") IsNot DBNull.Value) Then
            ' The password is taken as stored. Salva stores blank or whitespace-only values as
            ' NULL, and NULL reads back here as String.Empty.
            obj._SenhaLeitoDestino = CStr(oDR("SENHA_LEITO_DESTINO"))
        Else
            obj._SenhaLeitoDestino = String.Empty
        End If
        If ((oDR("INFO_GPS")) IsNot DBNull.Value) Then
            ' INFO_GPS is text that is turned back into a BOInfoGPS object.
            obj._InfoGPS = BOInfoGPS.Deserialize(CStr(oDR("INFO_GPS")))
        Else
            ' A NULL INFO_GPS leaves obj without GPS info. Salva then writes NULL again, so a
            ' missing value stays missing across a load and save.
            obj._InfoGPS = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Inserts or updates one LOCAIS row from obj, checking TSTAMP on update. Without Trans it
    ''' uses obj.CurrentDB and its own transaction and connection. Every failure is thrown as an
    ''' ApplicationException with the cause as its inner exception.
    ''' </summary>
    Public Shared Sub Salva(ByRef obj As BOLocal, Optional ByVal Trans As Object = Nothing)
        ' Con is borrowed from Trans when the caller passes one. Otherwise it comes from DBControl
        ' for obj's database and is released in Finally.
        Dim Con As SqlConnection = Nothing
        Dim sb As StringBuilder
        ' appEx is set on the changed-row path and in both Catch blocks. The Finally reads it to
        ' decide whether a failed insert must lose its key.
        Dim appEx As ApplicationException = Nothing
        ' bExternalTrans is True when the caller passed Trans. In that case this method never
        ' commits, rolls back or releases the connection; the caller owns all three.
        Dim bExternalTrans As Boolean = False
        ' Incluso is True only for a plain insert. SaveAs turns it back to False, so only a plain
        ' insert reads a generated key and is affected by the cleanup in Finally.
        Dim Incluso As Boolean
        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                ' A Nothing obj fails here, and the error is reported as a connection error
                ' because of the surrounding Try.
                Con = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAISSingular")), ex)
            End Try
        Else
            ' A caller's transaction must already hold an open connection. Every command below
            ' runs on that connection inside that transaction.
            bExternalTrans = True
            Con = Trans.Connection
        End If
        Try
            If Not bExternalTrans Then
                ' Reassigning the ByVal Trans only affects this call. Whenever the caller
                ' passed no transaction, it starts a private one here, which is committed or
                ' rolled back before the method returns.
                Trans = Con.BeginTransaction
            End If
            ' The command's Using ends before the commit below, so the command is disposed on
            ' every path, including the GoTo out of it.
            Using oCmd As New SqlCommand
                oCmd.Connection = Con
                ' From here on Trans is either the caller's or the one just begun, so both cases
                ' run the same command code.
                oCmd.Transaction = Trans
                ' The SQL text is rebuilt on every call. Nothing from a previous save is carried
                ' over.
                sb = New StringBuilder
                With oCmd
                    ' Insert when the object has no key, or when SaveAs is set and it has one.
                    ' Any other case is an UPDATE. So in the UPDATE branch SaveAs is always
                    ' False, and @COD_LOCAL is never added twice.
                    If (Not obj._CodLocal.HasValue) Or (obj.SaveAs And obj._CodLocal.HasValue) Then
                        Incluso = True
                        ' The column list and the VALUES list must stay in the same order,
                        ' position for position. COD_LOCAL is absent from both because a plain
                        ' insert takes its key from the value read back through @@IDENTITY below.
                        sb.Append("INSERT INTO LOCAIS( " _
                         & "	APRESENTAR " _
                         & "	,COD_AMB " _
                         & "	,COD_BAIRRO " _
                         & "	,COD_CHAMADO " _
                         & "	,COD_HOSPITAL " _
                         & "	,COD_SETUP " _
                         & "	,COD_TRANSP_AEREO " _
                         & "	,CONTATO " _
                         & "	,CONTATO_FAMILIAR " _
                         & "	,CRM_MEDICO " _
                         & "	,CUSTO_AEREA " _
                         & "	,CUSTO_EQUIPE " _
                         & "	,DATAHORA " _
                         & "	,DATAHORA_PREVISTA " _
                         & "	,DATAHORA_SENHA_LEITO " _
                         & "	,ENDERECO " _
                         & "	,ENDERECO_CONFIRMADO " _
                         & "	,EQUIPES_RESERVADAS " _
                         & "	,FAMILIAR " _
                         & "	,FONE_AEREA " _
                         & "	,FONE_CONTATO " _
                         & "	,FONE_EQUIPE " _
                         & "	,FONE_FAMILIAR " _
                         & "	,FONE_MEDICO " _
                         & "	,FONE_RESP_CONFIRMADO " _
                         & "	,FONTE_ENDERECO " _
                         & "	,GPS_PRECISAO " _
                         & "	,GPS_QUALIDADE " _
                         & "	,HORA_FIM " _
                         & "	,HORA_INICIO " _
                         & "	,LEITO " _
                         & "	,LEITO_CONFIRMADO " _
                         & "	,MEDICO " _
                         & "	,NUMERAL " _
                         & "	,ORIENTACOES " _
                         & "	,REAGENDAVEL " _
                         & "	,REFERENCIA " _
                         & "	,RESP_CONFIRMADO " _
                         & "	,RETORNAR " _
                         & "	,UTILIZAR_AEREA " _
                         & "	,UTILIZAR_EQUIPE " _
                         & "	,GPS_SITUACAO " _
                         & "	,SENHA_LEITO_DESTINO " _
                         & "	,INFO_GPS " _
                         & ") VALUES ( " _
                         & "	@APRESENTAR " _
                         & "	,@COD_AMB " _
                         & "	,@COD_BAIRRO " _
                         & "	,@COD_CHAMADO " _
                         & "	,@COD_HOSPITAL " _
                         & "	,@COD_SETUP " _
                         & "	,@COD_TRANSP_AEREO " _
                         & "	,@CONTATO " _
                         & "	,@CONTATO_FAMILIAR " _
                         & "	,@CRM_MEDICO " _
                         & "	,@CUSTO_AEREA " _
                         & "	,@CUSTO_EQUIPE " _
                         & "	,@DATAHORA " _
                         & "	,@DATAHORA_PREVISTA " _
                         & "	,@DATAHORA_SENHA_LEITO " _
                         & "	,@ENDERECO " _
                         & "	,@ENDERECO_CONFIRMADO " _
                         & "	,@EQUIPES_RESERVADAS " _
                         & "	,@FAMILIAR " _
                         & "	,@FONE_AEREA " _
                         & "	,@FONE_CONTATO " _
                         & "	,@FONE_EQUIPE " _
                         & "	,@FONE_FAMILIAR " _
                         & "	,@FONE_MEDICO " _
                         & "	,@FONE_RESP_CONFIRMADO " _
                         & "	,@FONTE_ENDERECO " _
                         & "	,@GPS_PRECISAO " _
                         & "	,@GPS_QUALIDADE " _
                         & "	,@HORA_FIM " _
                         & "	,@HORA_INICIO " _
                         & "	,@LEITO " _
                         & "	,@LEITO_CONFIRMADO " _
                         & "	,@MEDICO " _
                         & "	,@NUMERAL " _
                         & "	,@ORIENTACOES " _
                         & "	,@REAGENDAVEL " _
                         & "	,@REFERENCIA " _
                         & "	,@RESP_CONFIRMADO " _
                         & "	,@RETORNAR " _
                         & "	,@UTILIZAR_AEREA " _
                         & "	,@UTILIZAR_EQUIPE " _
                         & "	,@GPS_SITUACAO " _
                         & "	,@SENHA_LEITO_DESTINO " _
                         & "	,@INFO_GPS " _
                         & ") ")
                        ' This repeats the SaveAs test of the branch above. Inside the insert
                        ' branch it is True only for a SaveAs copy that already has a key.
                        If obj.SaveAs AndAlso obj._CodLocal.HasValue Then
                            ' With SaveAs and a key, the row is inserted under the existing
                            ' COD_LOCAL. No identity value is read back afterwards, so the
                            ' object keeps its key.
                            Incluso = False
                            ' The key column is spliced in right after COD_AMB. ",COD_AMB"
                            ' only matches the column list, because the values list holds
                            ' ",@COD_AMB". Each list therefore gets exactly one insertion, at
                            ' the same position. If COD_AMB is renamed or moved in either
                            ' list, both Replace calls must change together, or the columns
                            ' and values stop lining up.
                            sb.Replace(",COD_AMB", ",COD_AMB ,COD_LOCAL ")
                            sb.Replace(",@COD_AMB", ",@COD_AMB ,@COD_LOCAL ")
                        End If
                    Else
                        ' Every column is set from obj, so a field left unset on the object writes
                        ' NULL over the stored value rather than keeping it. COD_LOCAL itself is
                        ' never changed.
                        sb.Append("UPDATE LOCAIS SET " _
                         & "	APRESENTAR = @APRESENTAR " _
                         & "	,COD_AMB = @COD_AMB " _
                         & "	,COD_BAIRRO = @COD_BAIRRO " _
                         & "	,COD_CHAMADO = @COD_CHAMADO " _
                         & "	,COD_HOSPITAL = @COD_HOSPITAL " _
                         & "	,COD_SETUP = @COD_SETUP " _
                         & "	,COD_TRANSP_AEREO = @COD_TRANSP_AEREO " _
                         & "	,CONTATO = @CONTATO " _
                         & "	,CONTATO_FAMILIAR = @CONTATO_FAMILIAR " _
                         & "	,CRM_MEDICO = @CRM_MEDICO " _
                         & "	,CUSTO_AEREA = @CUSTO_AEREA " _
                         & "	,CUSTO_EQUIPE = @CUSTO_EQUIPE " _
                         & "	,DATAHORA = @DATAHORA " _
                         & "	,DATAHORA_PREVISTA = @DATAHORA_PREVISTA " _
                         & "	,DATAHORA_SENHA_LEITO = @DATAHORA_SENHA_LEITO " _
                         & "	,ENDERECO = @ENDERECO " _
                         & "	,ENDERECO_CONFIRMADO = @ENDERECO_CONFIRMADO " _
                         & "	,EQUIPES_RESERVADAS = @EQUIPES_RESERVADAS " _
                         & "	,FAMILIAR = @FAMILIAR " _
                         & "	,FONE_AEREA = @FONE_AEREA " _
                         & "	,FONE_CONTATO = @FONE_CONTATO " _
                         & "	,FONE_EQUIPE = @FONE_EQUIPE " _
                         & "	,FONE_FAMILIAR = @FONE_FAMILIAR " _
                         & "	,FONE_MEDICO = @FONE_MEDICO " _
                         & "	,FONE_RESP_CONFIRMADO = @FONE_RESP_CONFIRMADO " _
                         & "	,FONTE_ENDERECO = @FONTE_ENDERECO " _
                         & "	,GPS_PRECISAO = @GPS_PRECISAO " _
                         & "	,GPS_QUALIDADE = @GPS_QUALIDADE " _
                         & "	,HORA_FIM = @HORA_FIM " _
                         & "	,HORA_INICIO = @HORA_INICIO " _
                         & "	,LEITO = @LEITO " _
                         & "	,LEITO_CONFIRMADO = @LEITO_CONFIRMADO " _
                         & "	,MEDICO = @MEDICO " _
                         & "	,NUMERAL = @NUMERAL " _
                         & "	,ORIENTACOES = @ORIENTACOES " _
                         & "	,REAGENDAVEL = @REAGENDAVEL " _
                         & "	,REFERENCIA = @REFERENCIA " _
                         & "	,RESP_CONFIRMADO = @RESP_CONFIRMADO " _
                         & "	,RETORNAR = @RETORNAR " _
                         & "	,UTILIZAR_AEREA = @UTILIZAR_AEREA " _
                         & "	,UTILIZAR_EQUIPE = @UTILIZAR_EQUIPE " _
                         & "	,GPS_SITUACAO = @GPS_SITUACAO " _
                         & "	,SENHA_LEITO_DESTINO = @SENHA_LEITO_DESTINO " _
                         & "	,INFO_GPS = @INFO_GPS " _
                         & "WHERE	COD_LOCAL = @COD_LOCAL ")
                        ' obj._CodLocal always has a value here, because every object without a
                        ' key took the insert branch.
                        .Parameters.AddWithValue("@COD_LOCAL", obj._CodLocal.Value)
                        ' This is the optimistic concurrency check. _Tstamp holds TSTAMP as it
                        ' was read through CAST(... AS INT), and here the row's stamp is cast the
                        ' same way for the comparison. If anyone saved the row after it was loaded, for example
                        ' moving the stamp from 5000 to 5023, the WHERE matches nothing.
                        sb.Append("AND	@TSTAMP = CAST([TSTAMP] AS INT) ")
                        ' The nullable is passed without .Value. If _Tstamp has no value, the
                        ' parameter's value is Nothing, SqlClient treats it as not supplied, and
                        ' the resulting SqlException is reported as a save failure.
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If
                    ' Only the SaveAs insert uses the @COD_LOCAL placeholder that was spliced
                    ' in above.
                    If (obj.SaveAs) Then
                        If obj._CodLocal.HasValue Then
                            ' The value is the key the object already had, so a successful SaveAs
                            ' inserts a row carrying that exact COD_LOCAL. If that key already
                            ' exists, the duplicate-key message follows.
                            .Parameters.AddWithValue("@COD_LOCAL", obj._CodLocal.Value)
                        End If
                    End If
                    ' Every placeholder gets a parameter in both branches, set to NULL when
                    ' the value is unset. That way the INSERT and UPDATE texts always find all
                    ' their parameters.
                    If obj._Apresentar.HasValue Then
                        .Parameters.AddWithValue("@APRESENTAR", obj._Apresentar.Value)
                    Else
                        ' Add returns a typed parameter without a value. The next line finds it by
                        ' name and sets DBNull so the placeholder is sent as a typed NULL.
                        .Parameters.Add("@APRESENTAR", SqlDbType.Int)
                        .Parameters("@APRESENTAR").Value = DBNull.Value
                    End If
                    If obj._CodAmb.HasValue Then
                        .Parameters.AddWithValue("@COD_AMB", obj._CodAmb.Value)
                    Else
                        .Parameters.Add("@COD_AMB", SqlDbType.Int)
                        .Parameters("@COD_AMB").Value = DBNull.Value
                    End If
                    If obj._CodBairro.HasValue Then
                        .Parameters.AddWithValue("@COD_BAIRRO", obj._CodBairro.Value)
                    Else
                        .Parameters.Add("@COD_BAIRRO", SqlDbType.Int)
                        .Parameters("@COD_BAIRRO").Value = DBNull.Value
                    End If
                    If obj._CodChamado.HasValue Then
                        .Parameters.AddWithValue("@COD_CHAMADO", obj._CodChamado.Value)
                    Else
                        .Parameters.Add("@COD_CHAMADO", SqlDbType.Int)
                        .Parameters("@COD_CHAMADO").Value = DBNull.Value
                    End If
                    If obj._CodHospital.HasValue Then
                        .Parameters.AddWithValue("@COD_HOSPITAL", obj._CodHospital.Value)
                    Else
                        .Parameters.Add("@COD_HOSPITAL", SqlDbType.Int)
                        .Parameters("@COD_HOSPITAL").Value = DBNull.Value
                    End If
                    If obj._CodSetup.HasValue Then
                        .Parameters.AddWithValue("@COD_SETUP", obj._CodSetup.Value)
                    Else
                        .Parameters.Add("@COD_SETUP", SqlDbType.Int)
                        .Parameters("@COD_SETUP").Value = DBNull.Value
                    End If
                    If obj._CodTranspAereo.HasValue Then
                        .Parameters.AddWithValue("@COD_TRANSP_AEREO", obj._CodTranspAereo.Value)
                    Else
                        .Parameters.Add("@COD_TRANSP_AEREO", SqlDbType.Int)
                        .Parameters("@COD_TRANSP_AEREO").Value = DBNull.Value
                    End If
                    ' An empty or Nothing string is stored as NULL. CarregaDR turns NULL back
                    ' into String.Empty, so empty and NULL text always round trip as NULL.
                    If obj._Contato <> String.Empty Then
                        .Parameters.AddWithValue("@CONTATO", obj._Contato)
                    Else
                        ' VarChar is only the type of the NULL parameter. A non-empty string goes
                        ' through AddWithValue, which infers its own string type.
                        .Parameters.Add("@CONTATO", SqlDbType.VarChar)
                        .Parameters("@CONTATO").Value = DBNull.Value
                    End If
                    If obj._ContatoFamiliar.HasValue Then
                        .Parameters.AddWithValue("@CONTATO_FAMILIAR", obj._ContatoFamiliar.Value)
                    Else
                        .Parameters.Add("@CONTATO_FAMILIAR", SqlDbType.Bit)
                        .Parameters("@CONTATO_FAMILIAR").Value = DBNull.Value
                    End If
                    If obj._CrmMedico <> String.Empty Then
                        .Parameters.AddWithValue("@CRM_MEDICO", obj._CrmMedico)
                    Else
                        .Parameters.Add("@CRM_MEDICO", SqlDbType.VarChar)
                        .Parameters("@CRM_MEDICO").Value = DBNull.Value
                    End If
                    If obj._CustoAerea.HasValue Then
                        ' AddWithValue infers the SQL type from the Single, and SQL Server
                        ' converts it to the column's money type on write.
                        .Parameters.AddWithValue("@CUSTO_AEREA", obj._CustoAerea.Value)
                    Else
                        ' Money is used only to type the NULL. A set value keeps the type that
                        ' AddWithValue inferred on the line above.
                        .Parameters.Add("@CUSTO_AEREA", SqlDbType.Money)
                        .Parameters("@CUSTO_AEREA").Value = DBNull.Value
                    End If
                    If obj._CustoEquipe.HasValue Then
                        .Parameters.AddWithValue("@CUSTO_EQUIPE", obj._CustoEquipe.Value)
                    Else
                        .Parameters.Add("@CUSTO_EQUIPE", SqlDbType.Money)
                        .Parameters("@CUSTO_EQUIPE").Value = DBNull.Value
                    End If
                    If obj._Datahora.HasValue Then
                        .Parameters.AddWithValue("@DATAHORA", obj._Datahora.Value)
                    Else
                        .Parameters.Add("@DATAHORA", SqlDbType.DateTime)
                        .Parameters("@DATAHORA").Value = DBNull.Value
                    End If
                    If obj._DatahoraPrevista.HasValue Then
                        .Parameters.AddWithValue("@DATAHORA_PREVISTA", obj._DatahoraPrevista.Value)
                    Else
                        .Parameters.Add("@DATAHORA_PREVISTA", SqlDbType.DateTime)
                        .Parameters("@DATAHORA_PREVISTA").Value = DBNull.Value
                    End If
                    If obj._DatahoraSenhaLeito.HasValue Then
                        .Parameters.AddWithValue("@DATAHORA_SENHA_LEITO", obj._DatahoraSenhaLeito.Value)
                    Else
                        .Parameters.Add("@DATAHORA_SENHA_LEITO", SqlDbType.DateTime)
                        .Parameters("@DATAHORA_SENHA_LEITO").Value = DBNull.Value
                    End If
                    If obj._Endereco <> String.Empty Then
                        .Parameters.AddWithValue("@ENDERECO", obj._Endereco)
                    Else
                        .Parameters.Add("@ENDERECO", SqlDbType.VarChar)
                        .Parameters("@ENDERECO").Value = DBNull.Value
                    End If
                    If obj._EnderecoConfirmado.HasValue Then
                        ' The nullable itself is passed. Since HasValue is True here, it boxes to
                        ' its Boolean value, the same as passing .Value.
                        .Parameters.AddWithValue("@ENDERECO_CONFIRMADO", obj._EnderecoConfirmado)
                    Else
                        .Parameters.Add("@ENDERECO_CONFIRMADO", SqlDbType.Bit)
                        .Parameters("@ENDERECO_CONFIRMADO").Value = DBNull.Value
                    End If
                    If obj._EquipesReservadas.HasValue Then
                        .Parameters.AddWithValue("@EQUIPES_RESERVADAS", obj._EquipesReservadas.Value)
                    Else
                        .Parameters.Add("@EQUIPES_RESERVADAS", SqlDbType.Bit)
                        .Parameters("@EQUIPES_RESERVADAS").Value = DBNull.Value
                    End If
                    If obj._Familiar <> String.Empty Then
                        .Parameters.AddWithValue("@FAMILIAR", obj._Familiar)
                    Else
                        .Parameters.Add("@FAMILIAR", SqlDbType.VarChar)
                        .Parameters("@FAMILIAR").Value = DBNull.Value
                    End If
                    If obj._FoneAerea <> String.Empty Then
                        .Parameters.AddWithValue("@FONE_AEREA", obj._FoneAerea)
                    Else
                        .Parameters.Add("@FONE_AEREA", SqlDbType.VarChar)
                        .Parameters("@FONE_AEREA").Value = DBNull.Value
                    End If
                    If obj._FoneContato <> String.Empty Then
                        .Parameters.AddWithValue("@FONE_CONTATO", obj._FoneContato)
                    Else
                        .Parameters.Add("@FONE_CONTATO", SqlDbType.VarChar)
                        .Parameters("@FONE_CONTATO").Value = DBNull.Value
                    End If
                    If obj._FoneEquipe <> String.Empty Then
                        .Parameters.AddWithValue("@FONE_EQUIPE", obj._FoneEquipe)
                    Else
                        .Parameters.Add("@FONE_EQUIPE", SqlDbType.VarChar)
                        .Parameters("@FONE_EQUIPE").Value = DBNull.Value
                    End If
                    If obj._FoneFamiliar <> String.Empty Then
                        .Parameters.AddWithValue("@FONE_FAMILIAR", obj._FoneFamiliar)
                    Else
                        .Parameters.Add("@FONE_FAMILIAR", SqlDbType.VarChar)
                        .Parameters("@FONE_FAMILIAR").Value = DBNull.Value
                    End If
                    If obj._FoneMedico <> String.Empty Then
                        .Parameters.AddWithValue("@FONE_MEDICO", obj._FoneMedico)
                    Else
                        .Parameters.Add("@FONE_MEDICO", SqlDbType.VarChar)
                        .Parameters("@FONE_MEDICO").Value = DBNull.Value
                    End If
                    If obj._FoneRespConfirmado <> String.Empty Then
                        .Parameters.AddWithValue("@FONE_RESP_CONFIRMADO", obj._FoneRespConfirmado)
                    Else
                        .Parameters.Add("@FONE_RESP_CONFIRMADO", SqlDbType.VarChar)
                        .Parameters("@FONE_RESP_CONFIRMADO").Value = DBNull.Value
                    End If
                    If obj._FonteEndereco.HasValue Then
                        ' As with ENDERECO_CONFIRMADO, the nullable is passed directly. It boxes
                        ' to its Integer because it has a value here.
                        .Parameters.AddWithValue("@FONTE_ENDERECO", obj._FonteEndereco)
                    Else
                        .Parameters.Add("@FONTE_ENDERECO", SqlDbType.Int)
                        .Parameters("@FONTE_ENDERECO").Value = DBNull.Value
                    End If
                    If obj._GpsPrecisao <> String.Empty Then
                        .Parameters.AddWithValue("@GPS_PRECISAO", obj._GpsPrecisao)
                    Else
                        .Parameters.Add("@GPS_PRECISAO", SqlDbType.VarChar)
                        .Parameters("@GPS_PRECISAO").Value = DBNull.Value
                    End If
                    If obj._GpsQualidade.HasValue Then
                        .Parameters.AddWithValue("@GPS_QUALIDADE", obj._GpsQualidade.Value)
                    Else
                        .Parameters.Add("@GPS_QUALIDADE", SqlDbType.Int)
                        .Parameters("@GPS_QUALIDADE").Value = DBNull.Value
                    End If
                    If obj._HoraFim.HasValue Then
                        .Parameters.AddWithValue("@HORA_FIM", obj._HoraFim.Value)
                    Else
                        .Parameters.Add("@HORA_FIM", SqlDbType.DateTime)
                        .Parameters("@HORA_FIM").Value = DBNull.Value
                    End If
                    If obj._HoraInicio.HasValue Then
                        .Parameters.AddWithValue("@HORA_INICIO", obj._HoraInicio.Value)
                    Else
                        .Parameters.Add("@HORA_INICIO", SqlDbType.DateTime)
                        .Parameters("@HORA_INICIO").Value = DBNull.Value
                    End If
                    If obj._Leito <> String.Empty Then
                        .Parameters.AddWithValue("@LEITO", obj._Leito)
                    Else
                        .Parameters.Add("@LEITO", SqlDbType.VarChar)
                        .Parameters("@LEITO").Value = DBNull.Value
                    End If
                    If obj._LeitoConfirmado.HasValue Then
                        .Parameters.AddWithValue("@LEITO_CONFIRMADO", obj._LeitoConfirmado.Value)
                    Else
                        .Parameters.Add("@LEITO_CONFIRMADO", SqlDbType.Bit)
                        .Parameters("@LEITO_CONFIRMADO").Value = DBNull.Value
                    End If
                    If obj._Medico <> String.Empty Then
                        .Parameters.AddWithValue("@MEDICO", obj._Medico)
                    Else
                        .Parameters.Add("@MEDICO", SqlDbType.VarChar)
                        .Parameters("@MEDICO").Value = DBNull.Value
                    End If
                    If obj._Numeral <> String.Empty Then
                        .Parameters.AddWithValue("@NUMERAL", obj._Numeral)
                    Else
                        .Parameters.Add("@NUMERAL", SqlDbType.VarChar)
                        .Parameters("@NUMERAL").Value = DBNull.Value
                    End If
                    If obj._Orientacoes <> String.Empty Then
                        .Parameters.AddWithValue("@ORIENTACOES", obj._Orientacoes)
                    Else
                        .Parameters.Add("@ORIENTACOES", SqlDbType.VarChar)
                        .Parameters("@ORIENTACOES").Value = DBNull.Value
                    End If
                    If obj._Reagendavel.HasValue Then
                        .Parameters.AddWithValue("@REAGENDAVEL", obj._Reagendavel.Value)
                    Else
                        .Parameters.Add("@REAGENDAVEL", SqlDbType.Bit)
                        .Parameters("@REAGENDAVEL").Value = DBNull.Value
                    End If
                    If obj._Referencia <> String.Empty Then
                        .Parameters.AddWithValue("@REFERENCIA", obj._Referencia)
                    Else
                        .Parameters.Add("@REFERENCIA", SqlDbType.VarChar)
                        .Parameters("@REFERENCIA").Value = DBNull.Value
                    End If
                    If obj._RespConfirmado <> String.Empty Then
                        .Parameters.AddWithValue("@RESP_CONFIRMADO", obj._RespConfirmado)
                    Else
                        .Parameters.Add("@RESP_CONFIRMADO", SqlDbType.VarChar)
                        .Parameters("@RESP_CONFIRMADO").Value = DBNull.Value
                    End If
                    If obj._Retornar.HasValue Then
                        .Parameters.AddWithValue("@RETORNAR", obj._Retornar.Value)
                    Else
                        .Parameters.Add("@RETORNAR", SqlDbType.Bit)
                        .Parameters("@RETORNAR").Value = DBNull.Value
                    End If
                    If obj._UtilizarAerea.HasValue Then
                        .Parameters.AddWithValue("@UTILIZAR_AEREA", obj._UtilizarAerea.Value)
                    Else
                        .Parameters.Add("@UTILIZAR_AEREA", SqlDbType.Bit)
                        .Parameters("@UTILIZAR_AEREA").Value = DBNull.Value
                    End If
                    If obj._UtilizarEquipe.HasValue Then
                        .Parameters.AddWithValue("@UTILIZAR_EQUIPE", obj._UtilizarEquipe.Value)
                    Else
                        .Parameters.Add("@UTILIZAR_EQUIPE", SqlDbType.Bit)
                        .Parameters("@UTILIZAR_EQUIPE").Value = DBNull.Value
                    End If
                    If (obj._GPSSituacao.HasValue) Then
                        .Parameters.AddWithValue("@GPS_SITUACAO", obj._GPSSituacao.Value)
                    Else
                        .Parameters.Add("@GPS_SITUACAO", SqlDbType.Int)
                        .Parameters("@GPS_SITUACAO").Value = DBNull.Value
                    End If
                    ' Unlike the other text columns, a password made only of spaces is stored
                    ' as NULL too.
                    If Not String.IsNullOrWhiteSpace(obj._SenhaLeitoDestino) Then
                        .Parameters.AddWithValue("@SENHA_LEITO_DESTINO", obj._SenhaLeitoDestino)
                    Else
                        .Parameters.Add("@SENHA_LEITO_DESTINO", SqlDbType.VarChar)
                        .Parameters("@SENHA_LEITO_DESTINO").Value = DBNull.Value
                    End If
                    If obj._InfoGPS IsNot Nothing Then
                        ' INFO_GPS holds the serialized text of the object, which CarregaDR
                        ' turns back with BOInfoGPS.Deserialize.
                        .Parameters.AddWithValue("@INFO_GPS", BOInfoGPS.Serialize(obj._InfoGPS))
                    Else
                        .Parameters.Add("@INFO_GPS", SqlDbType.VarChar)
                        .Parameters("@INFO_GPS").Value = DBNull.Value
                    End If

                    ' The text is complete only now, after the SaveAs splice and the TSTAMP
                    ' condition, and after every parameter it names has been attached.
                    .CommandText = sb.ToString
                    ' Zero rows affected means the UPDATE found either a newer TSTAMP or no
                    ' row with this COD_LOCAL. Both cases get the same "data changed" message.
                    ' The rollback only happens when this method owns the transaction.
                    If (.ExecuteNonQuery = 0) Then
                        ' No inner exception is attached because no exception occurred. The
                        ' zero-row result is the only signal.
                        appEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabLOCAISSingular")))
                        If Not bExternalTrans Then
                            ' A zero-row UPDATE wrote nothing, but the rollback ends the private
                            ' transaction so the connection goes back with none pending.
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        ' GoTo leaves both the Using and the Try. The command is disposed,
                        ' Finally releases the connection, and Saida throws appEx. When the
                        ' caller supplied Trans, nothing is rolled back here, and the caller
                        ' has to decide.
                        GoTo Saida
                    End If

                End With
                ' Incluso is only True for a plain insert without a key, so only that case
                ' reads a generated COD_LOCAL back into obj.
                If (Incluso) Then
                    'Pega o código gerado pela inclusão
                    With oCmd
                        ' The save parameters are cleared because the identity query takes none.
                        ' The command keeps its connection and transaction.
                        .Parameters.Clear()
                        ' @@IDENTITY is per session and also reflects identity values
                        ' generated by triggers. It is read on the same connection and inside
                        ' the same transaction, straight after the INSERT.
                        .CommandText = "SELECT @@IDENTITY"
                        ' @@IDENTITY comes back as a numeric value, so CInt converts it to the
                        ' Integer key.
                        obj._CodLocal = CInt(.ExecuteScalar)
                    End With
                End If

                ' The stored TSTAMP is read back, so a later Salva on this instance sends the
                ' current value. A SaveAs copy keeps its source's stamp.
                If Not obj.SaveAs Then
                    oCmd.Parameters.Clear()
                    ' This reuses the same command, connection and transaction, so it sees the row
                    ' just written even before the commit.
                    oCmd.CommandText = "SELECT CAST([TSTAMP] AS INT) FROM LOCAIS WHERE COD_LOCAL = @COD_LOCAL"
                    oCmd.Parameters.AddWithValue("@COD_LOCAL", obj._CodLocal.Value)
                    ' The key comes either from @@IDENTITY for a plain insert or from the existing
                    ' value on an update, so .Value always has something to read here.
                    obj._Tstamp = CInt(oCmd.ExecuteScalar())
                End If
            End Using
            ' The commit only happens for a transaction this method started. The GoTo below
            ' skips the Catch blocks, and appEx is Nothing at Saida.
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
            GoTo Saida

        Catch ex As SqlException
            ' 2601 and 2627 are SQL Server's duplicate-key errors for unique indexes and
            ' primary keys. They are reported as "already registered", and every other SQL
            ' error as a generic save failure.
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                appEx = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabLOCAISSingular"), String.Empty), ex)
            Else
                ' Any SQL error other than a duplicate key, including a failed commit, gets the
                ' generic save message with the SqlException kept as InnerException.
                appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabLOCAISSingular")), ex)
            End If
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' SqlTransaction.Connection becomes Nothing once the transaction has completed,
                ' for example after the server has rolled it back. Skipping Rollback then keeps
                ' the original error from being replaced by a second one.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            ' Throwing from the Catch still runs Finally, which releases a connection this method
            ' opened. Saida is not reached on this path.
            Throw appEx
        Catch ex As Exception
            ' Failures that are not SqlException, such as a failed late-bound call on Trans or a
            ' conversion error, get the generic save message.
            appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabLOCAISSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw appEx
        Finally
            ' A failed plain insert drops the key it may have read back, so the object still looks
            ' new and the next Salva inserts. It does not try to update a row that may not exist.
            If Incluso AndAlso appEx IsNot Nothing Then obj._CodLocal = Nothing
            ' Finally also runs on the GoTo and Throw paths. A connection this method opened
            ' is therefore released whether the save succeeds, finds a changed row or fails.
            If Not bExternalTrans Then
                DBControl.ReleaseDBConnection(Con)
            End If
        End Try
' Only the two GoTo statements reach this label, because the Catch blocks throw themselves. appEx
' is Nothing after a successful save.
Saida:
        ' appEx is set here only on the zero-row path. Successful saves pass this test and return
        ' normally.
        If appEx IsNot Nothing Then
            Throw appEx
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row whose key is obj._CodLocal, inside a private transaction unless Trans is
    ''' given. A key matching no row deletes nothing and raises no error.
    ''' </summary>
    Public Shared Sub Remove(ByRef obj As BOLocal, Optional ByVal Trans As Object = Nothing)
        ' Remove follows Salva's transaction rules, but it stores errors in appEx and throws after
        ' the Try instead of throwing from the Catch blocks.
        Dim Con As SqlConnection = Nothing
        Dim sb As StringBuilder
        Dim appEx As ApplicationException = Nothing
        ' bExternalTrans decides who commits, rolls back and releases. With a caller's
        ' transaction, this method does none of the three.
        Dim bExternalTrans As Boolean = False

        If Trans Is Nothing Then
            bExternalTrans = False
            Try
                Con = DBControl.GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAISSingular")), ex)
            End Try
        Else
            bExternalTrans = True
            Con = Trans.Connection
        End If
        Try
            If Not bExternalTrans Then
                ' Even this single DELETE runs in its own transaction when none is passed, and it
                ' is committed right after the statement succeeds.
                Trans = Con.BeginTransaction
            End If
            ' The command is disposed before the commit, and on the exception path before the
            ' Catch blocks run.
            Using oCmd As New SqlCommand
                oCmd.Connection = Con
                oCmd.Transaction = Trans
                With oCmd
                    sb = New StringBuilder
                    sb.Append("DELETE FROM LOCAIS ")
                    ' Only the key is matched. No TSTAMP condition is written, so a row changed by
                    ' someone else since it was loaded is still deleted.
                    sb.Append("WHERE	COD_LOCAL = @COD_LOCAL ")
                    ' If _CodLocal has no value, .Value throws InvalidOperationException
                    ' before any SQL runs, and that is reported as a removal failure.
                    .Parameters.AddWithValue("@COD_LOCAL", obj._CodLocal.Value)
                    .CommandText = sb.ToString
                    ' The affected-row count is discarded, unlike in Salva, where zero rows means
                    ' a conflict.
                    .ExecuteNonQuery()
                End With
            End Using
            If Not bExternalTrans Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            ' 547 is SQL Server's constraint violation. Here it means other rows still
            ' reference this one, and that is reported as a dependency error.
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                ' The SqlException is kept as InnerException, so the referencing constraint
                ' remains visible to whoever catches the dependency error.
                appEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabLOCAISSingular")), ex)
            Else
                appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabLOCAISSingular")), ex)
            End If

            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                ' When the server has already ended the transaction, Connection is Nothing and
                ' Rollback is skipped, so the recorded error is the one thrown.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            appEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabLOCAISSingular")), ex)
            If Not bExternalTrans AndAlso Trans IsNot Nothing Then
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        ' The connection is released and the error thrown after the rollback, so a failed
        ' delete neither keeps the connection nor leaves the private transaction open.
        If Not bExternalTrans Then
            DBControl.ReleaseDBConnection(Con)
        End If
        ' Throwing only after the release means a failed delete with a private transaction returns
        ' its connection first.
        If appEx IsNot Nothing Then
            Throw appEx
        End If
    End Sub

    ''' <summary>
    ''' Asks the scalar function dbo.GeraSenhaLeito in Producao for a new bed password and
    ''' returns it. It runs outside any transaction on its own connection, which is always
    ''' released.
    ''' </summary>
    Public Shared Function GeraSenhaLeito(ByRef obj As BOLocal) As Integer
        Dim Con As SqlConnection = Nothing
        Dim sb As StringBuilder
        ' retorno is always replaced by the scalar or an exception escapes, so a failure never
        ' shows up as a returned 0.
        Dim retorno As Integer = 0
        Try
            ' This always uses Producao. obj is never consulted, so the object's CurrentDB has no
            ' effect on which database generates the password.
            Con = DBControl.GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabLOCAISSingular")), ex)
        End Try
        Try
            Using oCmd As SqlCommand = New SqlCommand()
                oCmd.Connection = Con
                sb = New StringBuilder
                With oCmd
                    ' The text is fixed and has no parameters. The builder only produces the
                    ' constant SELECT.
                    .CommandText = sb.Append("SELECT DBO.GeraSenhaLeito() ").ToString
                    ' A NULL result comes back as DBNull, and CInt of DBNull throws
                    ' InvalidCastException.
                    retorno = CInt(.ExecuteScalar)
                End With
            End Using
            ' Return inside the Try still runs Finally first, so the connection is released before
            ' the caller receives the value.
            Return retorno
        Catch ex As SqlException
            ' SQL errors are rethrown unwrapped, unlike the other methods, which wrap them in
            ' ApplicationException.
            Throw
        Finally
            ' Exceptions other than SqlException are not caught either. They also reach the caller
            ' unwrapped, after this release.
            DBControl.ReleaseDBConnection(Con)
        End Try
    End Function

End Class
