Imports System.Data.SqlClient
Imports TeldeRex
Imports SyleNia

Public Class DBSingular
    Friend BOSingular As Object

#Region "Load"

    Public Shared Function Carrega(ByRef obj As BOSingular, ByVal CodSingular As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim oExcpt As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bReturn As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSINGULARESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If
        Try
            sql = New Text.StringBuilder
            sql.Append(SqlSelect())
            sql.Append("WHERE  COD_SINGULAR = @COD_SINGULAR ")
            Using oCmd As New SqlCommand(sql.ToString, oConn)
                oCmd.Parameters.AddWithValue("@COD_SINGULAR", CodSingular)
                If Not Trans Is Nothing Then oCmd.Transaction = Trans
                dr = oCmd.ExecuteReader
                If dr.Read Then
                    bReturn = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
            End Using

        Catch ex As Exception
            FechaDataReader(dr)
            oExcpt = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabSINGULARESSingular")), ex)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not oExcpt Is Nothing Then
            Throw oExcpt
        End If
        Return bReturn
    End Function

    Public Shared Function CarregaAK1(ByRef obj As BOSingular, ByVal Nome As String, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim oExcpt As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bReturn As Boolean = False

        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSINGULARESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If
        Try
            Using oCommand As New SqlCommand
                sql = New Text.StringBuilder
                sql.Append(SqlSelect)
                sql.Append("WHERE  NOME = @NOME ")
                oCommand.Parameters.AddWithValue("@NOME", Nome)
                oCommand.CommandText = sql.ToString
                oCommand.Connection = oConn
                If Not Trans Is Nothing Then oCommand.Transaction = Trans
                dr = oCommand.ExecuteReader()
                If dr.Read() Then
                    bReturn = True
                    CarregaDR(dr, obj)
                End If
                dr.Close()
                dr = Nothing
            End Using

        Catch ex As Exception
            FechaDataReader(dr)
            oExcpt = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), ML.Valor("TabSINGULARESSingular")), ex)
        End Try

        If Trans Is Nothing Then ReleaseDBConnection(oConn)

        If Not oExcpt Is Nothing Then
            Throw oExcpt
        End If
        Return bReturn

    End Function


#End Region

#Region "Recupera Lista de Objetos"


#Region "ListaAK1_Excecao"

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroSingular, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim oExcpt As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        'Conecta DB
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSINGULARESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If
        Try
            Using oCommand As New SqlCommand
                sql = New Text.StringBuilder
                sql.Append("SELECT	")
                If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sql.Append("COD_SINGULAR, COD_EXTERNO + ' - ' + NOME ")
                sql.Append("FROM	SINGULARES AS P ")

                MontaFiltros(Filtro, sql, oCommand, bWhere)
                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    sql.Append(" COD_SINGULAR NOT IN ( ")
                    Dim sInt As New System.Text.StringBuilder
                    Dim nExc As Integer = 0
                    For Each iLitem As ListItem In oExceptionList.Items
                        If sInt.Length > 0 Then
                            sInt.Append(",")
                        End If
                        sInt.Append("@Exc" & nExc)
                        oCommand.Parameters.AddWithValue("@Exc" & nExc, iLitem.Value)
                        nExc += 1
                    Next
                    sql.Append(sInt.ToString)
                    sql.Append(" ) ")
                End If

                sql.Append("ORDER BY 2 ")

                oCommand.CommandText = sql.ToString
                oCommand.Connection = oConn
                If Not Trans Is Nothing Then oCommand.Transaction = Trans

                dr = oCommand.ExecuteReader()
                oList.Items.Clear()
                While dr.Read()
                    oList.Items.Add(New SyleNia.ListItem(dr(1), dr(0)))
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(dr)
            oExcpt = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabSINGULARESPlural")), ex)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not oExcpt Is Nothing Then
            Throw oExcpt
        End If
    End Sub

    Public Shared Sub CarregaListaAK1ExcecaoAsList(ByVal oList As List(Of SyleNia.ListItem), ByVal Filtro As FiltroSingular, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim oExcpt As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False

        'Conecta DB
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSINGULARESSingular")), ex)
            End Try
        Else
            oConn = Trans.Connection
        End If
        Try
            Using oCommand As New SqlCommand
                sql = New Text.StringBuilder
                sql.Append("SELECT	")
                If nMaxReg > 0 Then sql.AppendFormat("TOP {0} ", nMaxReg.ToString)
                sql.Append("COD_SINGULAR, NOME, COD_EXTERNO ")
                sql.Append("FROM	SINGULARES AS P ")

                MontaFiltros(Filtro, sql, oCommand, bWhere)
                If Not bWhere Then
                    sql.Append(" WHERE ")
                    bWhere = True
                Else
                    sql.Append(" AND ")
                End If
                sql.Append(" ATIVO = 1 ")

                If Not oExceptionList Is Nothing AndAlso oExceptionList.Items.Count > 0 Then
                    If Not bWhere Then
                        sql.Append(" WHERE ")
                        bWhere = True
                    Else
                        sql.Append(" AND ")
                    End If
                    sql.Append(" COD_SINGULAR NOT IN ( ")
                    Dim sInt As New System.Text.StringBuilder
                    Dim nExc As Integer = 0
                    For Each iLitem As ListItem In oExceptionList.Items
                        If sInt.Length > 0 Then
                            sInt.Append(",")
                        End If
                        sInt.Append("@Exc" & nExc)
                        oCommand.Parameters.AddWithValue("@Exc" & nExc, iLitem.Value)
                        nExc += 1
                    Next
                    sql.Append(sInt.ToString)
                    sql.Append(" ) ")
                End If

                sql.Append("ORDER BY 2 ")

                oCommand.CommandText = sql.ToString
                oCommand.Connection = oConn
                If Not Trans Is Nothing Then oCommand.Transaction = Trans

                dr = oCommand.ExecuteReader()
                oList.Clear()
                While dr.Read()
                    oList.Add(New SyleNia.ListItem(dr(1), dr(2) & "," & dr(0)))
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(dr)
            oExcpt = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaListaM"), ML.Valor("TabSINGULARESPlural")), ex)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not oExcpt Is Nothing Then
            Throw oExcpt
        End If
    End Sub
#End Region


#End Region

#Region "Auxiliar"

    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroSingular, ByRef sb As System.Text.StringBuilder, ByRef oCmd As SqlCommand, ByRef bWhere As Boolean)
        If Not Filtro Is Nothing Then

            If Filtro.CodExterno <> String.Empty Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_EXTERNO LIKE @CodExterno ")
                oCmd.Parameters.AddWithValue("@CodExterno", Filtro.CodExterno)
            End If

            If Filtro.CodSingular.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SINGULAR = @CodSingular ")
                oCmd.Parameters.AddWithValue("@CodSingular", Filtro.CodSingular.Value)
            End If

            If Filtro.CodSingularI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SINGULAR >= @CodSingularI ")
                oCmd.Parameters.AddWithValue("@CodSingularI", Filtro.CodSingularI.Value)
            End If

            If Filtro.CodSingularF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_SINGULAR <= @CodSingularF ")
                oCmd.Parameters.AddWithValue("@CodSingularF", Filtro.CodSingularF.Value)
            End If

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

            If Filtro.CodUnidade.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_UNIDADE = @CodUnidade ")
                oCmd.Parameters.AddWithValue("@CodUnidade", Filtro.CodUnidade.Value)
            End If

            If Filtro.CodUnidadeI.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_UNIDADE >= @CodUnidadeI ")
                oCmd.Parameters.AddWithValue("@CodUnidadeI", Filtro.CodUnidadeI.Value)
            End If


            If Filtro.CodUnidadeF.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.COD_UNIDADE <= @CodUnidadeF ")
                oCmd.Parameters.AddWithValue("@CodUnidadeF", Filtro.CodUnidadeF.Value)
            End If

            If Filtro.Ativo.HasValue Then
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                sb.Append("	P.ATIVO LIKE @Ativo ")
                oCmd.Parameters.AddWithValue("@Ativo", Filtro.Ativo.Value)
            End If

        End If
    End Sub

    Protected Shared Function SqlSelect() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT	COD_EXTERNO ")
        sb.Append("	,COD_SINGULAR ")
        sb.Append("	,NOME ")
        sb.Append("	,ATIVO ")
        sb.Append("	,COD_UNIDADE ")
        sb.Append("	,CAST([TSTAMP] AS INT) AS [TSTAMP] ")
        sb.Append("FROM	SINGULARES ")
        Return sb.ToString
    End Function

    Protected Shared Sub CarregaDR(ByVal oDR As SqlDataReader, ByRef obj As BOSingular)
        If Not oDR("COD_EXTERNO") Is DBNull.Value Then
            obj._CodExterno = oDR("COD_EXTERNO")
        Else
            obj._CodExterno = String.Empty
        End If

        If Not oDR("COD_SINGULAR") Is DBNull.Value Then
            obj._CodSingular = oDR("COD_SINGULAR")
        Else
            obj._CodSingular = Nothing
        End If

        If Not oDR("NOME") Is DBNull.Value Then
            obj._Nome = oDR("NOME")
        Else
            obj._Nome = String.Empty
        End If

        If Not oDR("TSTAMP") Is DBNull.Value Then
            obj._Tstamp = oDR("TSTAMP")
        Else
            obj._Tstamp = Nothing
        End If

        If Not oDR("ATIVO") Is DBNull.Value Then
            If oDR("ATIVO") = 1 Then
                obj._Ativo = True
            Else
                obj._Ativo = False
            End If
        Else
            obj._Ativo = False
        End If

        If Not oDR("COD_UNIDADE") Is DBNull.Value Then
            obj._CodUnidade = oDR("COD_UNIDADE")
        Else
            obj._CodUnidade = Nothing
        End If

    End Sub

#End Region

#Region "Save"


    Public Shared Sub Salva(ByRef obj As BOSingular, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim oExcpt As ApplicationException = Nothing
        Dim bIsInsert As Boolean
        Dim bTransProprio As Boolean
        If Trans Is Nothing Then
            bTransProprio = False
            'Conecta DB
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSINGULARESSingular")), ex)
            End Try
        Else
            bTransProprio = True
            oConn = Trans.Connection
        End If
        Try
            If Not bTransProprio Then Trans = oConn.BeginTransaction
            Using oCommand As New SqlCommand
                oCommand.Connection = oConn
                oCommand.Transaction = Trans


#Region "Salva Tabela Principal"
                If UtilizarLinkServer Then
                    oCommand.CommandText = "SET XACT_ABORT ON"
                    oCommand.ExecuteNonQuery()
                End If

                sql = New Text.StringBuilder
                With oCommand
                    If Not obj._CodSingular.HasValue Then
                        bIsInsert = True
                        sql.Append("INSERT INTO SINGULARES( ")
                        sql.Append("	COD_EXTERNO ")
                        sql.Append("	,NOME ")
                        sql.Append("	,ATIVO ")
                        sql.Append("	,COD_UNIDADE ")
                        sql.Append(") VALUES ( ")
                        sql.Append("	@COD_EXTERNO ")
                        sql.Append("	,@NOME ")
                        sql.Append("	,@ATIVO ")
                        sql.Append("	,@COD_UNIDADE ")
                        sql.Append(") ")
                    Else
                        sql.Append("UPDATE SINGULARES SET ")
                        sql.Append("	COD_EXTERNO = @COD_EXTERNO ")
                        sql.Append("	,NOME = @NOME ")
                        sql.Append("	,COD_UNIDADE = @COD_UNIDADE ")
                        sql.Append("	,ATIVO = @ATIVO ")
                        sql.Append("WHERE	COD_SINGULAR = @COD_SINGULAR ")
                        sql.Append("AND	CAST(@TSTAMP AS TIMESTAMP) = [TSTAMP] ")
                        .Parameters.AddWithValue("@TSTAMP", obj._Tstamp)
                    End If

                    ParametrosSqlCommand(oCommand, obj)
                    .CommandText = sql.ToString
                    Dim iRet As Integer = .ExecuteNonQuery
                    If iRet = 0 Then
                        oExcpt = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabSINGULARESSingular")))
                        If Not bTransProprio Then
                            Trans.Rollback()
                            Trans.Dispose()
                            Trans = Nothing
                        End If
                        Exit Try
                    End If
                End With

#End Region

#Region "Salva Historico"

                Dim sTabHistorico As String

                If UtilizarLinkServer Then
                    sTabHistorico = String.Format("SAPH_Historico.{0}.dbo.SINGULARES", UserDW)
                Else
                    sTabHistorico = String.Format("{0}.dbo.SINGULARES", UserDW)
                End If


                sql = New Text.StringBuilder
                If bIsInsert Then
                    oCommand.Parameters.Clear()
                    oCommand.CommandText = "SELECT @@IDENTITY"
                    obj._CodSingular = CInt(oCommand.ExecuteScalar)
                    sql.Append(String.Format("INSERT INTO {0}(COD_SINGULAR, NOME, COD_EXTERNO, COD_UNIDADE, ATIVO ", sTabHistorico))
                    sql.Append(") VALUES ( ")
                    sql.Append("	@COD_SINGULAR ")
                    sql.Append("	,@NOME ")
                    sql.Append("	,@COD_EXTERNO ")
                    sql.Append("	,@COD_UNIDADE ")
                    sql.Append("	,@ATIVO ")
                    sql.Append(") ")
                Else
                    oCommand.Parameters.Clear()
                    sql.Append(String.Format("UPDATE {0} SET ", sTabHistorico))
                    sql.Append("	COD_EXTERNO = @COD_EXTERNO ")
                    sql.Append("	,NOME = @NOME ")
                    sql.Append("	,COD_UNIDADE = @COD_UNIDADE ")
                    sql.Append("	,ATIVO = @ATIVO ")
                    sql.Append("WHERE	COD_SINGULAR = @COD_SINGULAR ")
                End If
                ParametrosSqlCommand(oCommand, obj)
                oCommand.CommandText = sql.ToString
                Dim iRet1 As Integer = oCommand.ExecuteNonQuery

                If iRet1 = 0 Then
                    oExcpt = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), ML.Valor("TabSINGULARESSingular")))
                    If Not bTransProprio Then
                        Trans.Rollback()
                        Trans.Dispose()
                        Trans = Nothing
                    End If
                    Exit Try
                End If

#End Region

            End Using

            If Not bTransProprio Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            If ex.Number = SQL_CHAVE_DUPLICADA Or ex.Number = SQL_CHAVE_INDICE_DUPLICADA Then
                oExcpt = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), ML.Valor("TabSINGULARESSingular"), String.Format("{0} {1}.", ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor("frmSingularesColNOME"))), ex)
            Else
                oExcpt = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSINGULARESSingular")), ex)
            End If
            If Not bTransProprio Then
                Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExcpt
        Catch ex As Exception
            oExcpt = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"), ML.Valor("TabSINGULARESSingular")), ex)
            If Not bTransProprio Then
                Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
            Throw oExcpt
        Finally
            If Not bTransProprio Then ReleaseDBConnection(oConn)
        End Try
        If Not oExcpt Is Nothing Then
            Throw oExcpt
        End If
    End Sub

#End Region

#Region "Remove"
    Public Shared Sub Remove(ByRef obj As BOSingular, Optional ByVal Trans As Object = Nothing)
        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim oExcpt As ApplicationException = Nothing
        Dim bTransProprio As Boolean
        If Trans Is Nothing Then
            bTransProprio = False
            'Conecta DB
            Try
                oConn = GetDBConnection(obj.CurrentDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabSINGULARESSingular")), ex)
            End Try
        Else
            bTransProprio = True
            oConn = Trans.Connection
        End If
        Try
            If Not bTransProprio Then Trans = oConn.BeginTransaction
            Using oCommand As New SqlCommand
                oCommand.Connection = oConn
                oCommand.Transaction = Trans
                With oCommand

                    If UtilizarLinkServer Then
                        oCommand.CommandText = "SET XACT_ABORT ON"
                        oCommand.ExecuteNonQuery()
                    End If

                    sql = New Text.StringBuilder
                    sql.Append("DELETE FROM SINGULARES ")
                    sql.Append("WHERE	COD_SINGULAR = @COD_SINGULAR ")
                    .Parameters.AddWithValue("@COD_SINGULAR", obj._CodSingular.Value)
                    .CommandText = sql.ToString
                    .ExecuteNonQuery()

                    sql = New Text.StringBuilder
                    If UtilizarLinkServer Then
                        sql.Append(String.Format("DELETE FROM {1} WHERE COD_SINGULAR = {0} ", obj._CodSingular.Value, String.Format("SAPH_Historico.{0}.dbo.SINGULARES", UserDW)))
                    Else
                        sql.Append(String.Format("DELETE FROM {1} WHERE COD_SINGULAR = {0} ", obj._CodSingular.Value, String.Format("{0}.dbo.SINGULARES", UserDW)))
                    End If
                    .CommandText = sql.ToString
                    .ExecuteNonQuery()

                End With
            End Using
            If Not bTransProprio Then
                Trans.Commit()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As SqlException
            If ex.Number = SQL_POSSUI_DEPENDENCIAS Then
                oExcpt = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), ML.Valor("TabSINGULARESSingular")), ex)
            Else
                oExcpt = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSINGULARESSingular")), ex)
            End If
            If Not bTransProprio Then
                Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        Catch ex As Exception
            oExcpt = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"), ML.Valor("TabSINGULARESSingular")), ex)
            If Not bTransProprio Then
                Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
        If Not bTransProprio Then
            ReleaseDBConnection(oConn)
        End If
        If Not oExcpt Is Nothing Then
            Throw oExcpt
        End If
    End Sub

#End Region

    Public Shared Function CarregaArray(ByVal Filtro As FiltroSingular, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOSingular()
        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim oExcpt As ApplicationException = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim bWhere As Boolean = False
        Dim arr As New ArrayList
        If Trans Is Nothing Then
            Try
                oConn = GetDBConnection(eDatabases.Producao)
            Catch ex As Exception
                Throw New ApplicationException("Singular: Erro durante a conexão com o banco de dados. ", ex)
            End Try
        Else
            oConn = Trans.Connection
        End If
        Try
            Using oCommand As New SqlCommand
                sql = New Text.StringBuilder
                sql.Append("SELECT	P.COD_EXTERNO ")
                sql.Append("	,P.COD_SINGULAR ")
                sql.Append("	,P.NOME ")
                sql.Append("	,P.ATIVO ")
                sql.Append("	,P.COD_UNIDADE ")
                sql.Append("	,CAST(P.[TSTAMP] AS INT) AS [TSTAMP] ")
                sql.Append("FROM	SINGULARES P ")

                If nMaxReg > 0 Then sql.Replace("SELECT", String.Format("SELECT TOP {0}", nMaxReg.ToString))
                MontaFiltros(Filtro, sql, oCommand, bWhere)

                oCommand.CommandText = sql.ToString
                oCommand.Connection = oConn
                If Not Trans Is Nothing Then oCommand.Transaction = Trans

                dr = oCommand.ExecuteReader()
                Dim obj As BOSingular

                While dr.Read()
                    obj = New BOSingular
                    CarregaDR(dr, obj)
                    arr.Add(obj)
                End While
                dr.Close()
                dr = Nothing
            End Using
        Catch ex As Exception
            FechaDataReader(dr)
            oExcpt = New ApplicationException("Erro durante a carga do array de singulares. ", ex)
        End Try
        If Trans Is Nothing Then ReleaseDBConnection(oConn)
        If Not oExcpt Is Nothing Then
            Throw oExcpt
        End If
        Return arr.ToArray(GetType(BOSingular))

    End Function

    Public Shared Function CarregaTabelaPrecos(ByVal periodo As String, ByVal codDaldarenAtend As Integer) As DataTable
        Dim oConn As SqlConnection = Nothing
        Dim sql As Text.StringBuilder
        Dim oExcpt As ApplicationException = Nothing

        Dim dt As New DataTable

        Try
            oConn = GetDBConnection(eDatabases.Producao)
        Catch ex As Exception
            Throw New ApplicationException("Cliente: Erro durante a conexão com o banco de dados. ", ex)
        End Try

        Try
            Using oCmd As New SqlCommand
                sql = New System.Text.StringBuilder
                sql.Append(" SELECT   campo9 AS 'Cod Tabela de Preços', ")
                sql.Append("          Sum(CASE  ")
                sql.Append("                WHEN Substring(c.campo8,1,6) = @Filtro THEN CASE Datediff(m,Convert(datetime,Cast(Year(c.campo4) AS VARCHAR) + Right('0' + Cast(Month(c.campo4) AS VARCHAR),2) + '01', ")
                sql.Append("                                                                                    112),Convert(datetime,Substring(c.campo8,1,6) + '01',112))  ")
                sql.Append("                                                              WHEN 1 THEN 1 ")
                sql.Append("                                                              ELSE 0 ")
                sql.Append("                     End ")
                sql.Append("                ELSE 0 ")
                sql.Append("              END) AS 'Retro1', ")

                sql.Append("          Sum(CASE  ")
                sql.Append("                WHEN Substring(c.campo8,1,6) = @Filtro THEN CASE Datediff(m,Convert(datetime,Cast(Year(c.campo4) AS VARCHAR) + Right('0' + Cast(Month(c.campo4) AS VARCHAR),2) + '01', ")
                sql.Append("                                                                                    112),Convert(datetime,Substring(c.campo8,1,6) + '01',112))  ")
                sql.Append("                                                              WHEN 2 THEN 2 ")
                sql.Append("                                                              ELSE 0 ")
                sql.Append("                     End ")
                sql.Append("                ELSE 0 ")
                sql.Append("              END) AS 'Retro2', ")

                sql.Append("          Sum(CASE  ")
                sql.Append("                WHEN Substring(c.campo8,1,6) = @Filtro THEN CASE  ")
                sql.Append("                                                              WHEN Datediff(m,Convert(datetime,Cast(Year(c.campo4) AS VARCHAR) + Right('0' + Cast(Month(c.campo4) AS VARCHAR),2) + '01', ")
                sql.Append("                                                                                      112),Convert(datetime,Substring(c.campo8,1,6) + '01',112)) >= 3 THEN 3 ")
                sql.Append("                                                              ELSE 0 ")
                sql.Append("                     End ")
                sql.Append("                ELSE 0 ")
                sql.Append("              END) AS 'Retro3', ")

                sql.Append("         COUNT(CASE WHEN  (Substring(C.campo8,1,6) <= @Filtro ")
                sql.Append("                           and ( Substring(C.campo8,7,6) > @Filtro OR (Substring(C.campo8,7,6))=0) ")
                sql.Append("                           and not(C.campo10 = 'S'  AND Substring(C.campo8,1,6) = @Filtro)) THEN 1 ")
                sql.Append("                  ELSE NULL ")
                sql.Append("                END) AS 'NroMesInc', ")

                sql.Append("          Sum(CASE  ")
                sql.Append("                WHEN Substring(c.campo8,1,6) = @Filtro ")
                sql.Append("                     AND c.campo10 = 'S' THEN 1 ")
                sql.Append("                ELSE 0 ")
                sql.Append("              END) AS 'GeraComissaoVendedor', ")

                sql.Append("          Sum(CASE  ")
                sql.Append("                WHEN Substring(c.campo8,1,6) = @Filtro THEN Datediff(m,Convert(datetime,Cast(Year(c.campo4) AS VARCHAR) + Right('0' + Cast(Month(c.campo4) AS VARCHAR),2) + '01', ")
                sql.Append("                                                                               112),Convert(datetime,Substring(c.campo8,1,6) + '01',112)) ")
                sql.Append("                ELSE 0 ")
                sql.Append("              END) AS 'MensalidadesNF', ")

                sql.Append("          Sum(CASE  ")
                sql.Append("                WHEN Substring(c.campo8,7,6) = @Filtro THEN 1 ")
                sql.Append("                ELSE 0 ")
                sql.Append("              END) AS 'PeriodoExclusao', ")

                sql.Append("          Count(* ) AS 'Total de Clientes' ")
                sql.Append(" FROM     clientes c ")
                sql.Append(" WHERE    Substring(c.campo8,1,6) <= @Filtro ")
                sql.Append("          AND Isdate('01/' + Substring(c.campo8,5,2) + '/' + Substring(c.campo8,1,4)) = 1 ")
                sql.Append("          AND ((Isdate('01/' + Substring(c.campo8,11,2) + '/' + Substring(c.campo8,7,4)) = 1 ")
                sql.Append("                AND  ")
                sql.Append("                cast(Substring(c.campo8,7,6) as integer) >= @Filtro ")
                sql.Append("                ) ")
                sql.Append("                OR Ltrim(Rtrim(Substring(c.campo8,7,6))) = '0' ")
                sql.Append("                OR Rtrim(Substring(c.campo8,7,6)) = '' ")
                sql.Append("                OR Rtrim(Substring(c.campo8,7,6)) = '000000' ")
                sql.Append("               ) ")
                sql.Append("          AND (Isnumeric(CAMPO3) = 1 ")
                sql.Append("               AND Cast(c.CAMPO3 AS INTEGER) = @CodSingular) ")
                sql.Append(" GROUP BY c.campo9  ")
                oCmd.Parameters.AddWithValue("@CodSingular", codDaldarenAtend)
                oCmd.Parameters.AddWithValue("@Filtro", periodo)
                oCmd.CommandText = sql.ToString
                oCmd.Connection = oConn

                Dim dad As New SqlDataAdapter(oCmd)
                dad.Fill(dt)
                dad.Dispose()
            End Using
        Catch ex As Exception
            oExcpt = New ApplicationException("Erro durante a carga do data table do Cliente. ", ex)
        End Try

        ReleaseDBConnection(oConn)
        If Not oExcpt Is Nothing Then
            Throw oExcpt
        End If

        Return dt
    End Function

    Private Shared Sub ParametrosSqlCommand(ByRef oCmd As SqlCommand, ByVal obj As BOSingular)
        With oCmd
            If obj._CodSingular.HasValue Then
                .Parameters.AddWithValue("@COD_SINGULAR", obj._CodSingular.Value)
            End If
            If obj._Ativo.HasValue Then
                .Parameters.AddWithValue("@ATIVO", obj._Ativo.Value)
            Else
                .Parameters.Add("@ATIVO", SqlDbType.Bit)
                .Parameters("@ATIVO").Value = DBNull.Value
            End If
            If obj._CodUnidade.HasValue Then
                .Parameters.AddWithValue("@COD_UNIDADE", obj._CodUnidade.Value)
            Else
                .Parameters.Add("@COD_UNIDADE", SqlDbType.Int)
                .Parameters("@COD_UNIDADE").Value = DBNull.Value
            End If
            If obj._CodExterno <> String.Empty Then
                .Parameters.AddWithValue("@COD_EXTERNO", obj._CodExterno)
            Else
                .Parameters.Add("@COD_EXTERNO", SqlDbType.VarChar)
                .Parameters("@COD_EXTERNO").Value = DBNull.Value
            End If
            If obj._Nome <> String.Empty Then
                .Parameters.AddWithValue("@NOME", obj._Nome)
            Else
                .Parameters.Add("@NOME", SqlDbType.VarChar)
                .Parameters("@NOME").Value = DBNull.Value
            End If
        End With
    End Sub

End Class
