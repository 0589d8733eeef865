Imports System.Data.SqlClient
Imports System.Reflection
Imports TeldeRex

''' <summary>
''' Data access driven by a description of the table: the subclass fills Campos, the keys and the
''' table name in its constructor, and the loads, saves and removals are built from them. The BO
''' is read and written through its public properties named by Campo.Propriedade. The filter is
''' read through its public fields of the same names; "inicial" and "final" use the names with the
''' suffixes I and F (MenorData, MenorDataI, MenorDataF). Everything runs on Producao.
''' </summary>
Public MustInherit Class DB_Generico

    ''' <summary>
    ''' One column of the table and the BO property that holds it.
    ''' </summary>
    Public Class Campo
        Public ReadOnly Propriedade As String
        Public ReadOnly Coluna As String
        Public ReadOnly Tipo As SqlDbType
        ''' <summary>
        ''' Salva refuses a BO whose property is Nothing or blank.
        ''' </summary>
        Public ReadOnly Obrigatorio As Boolean
        ''' <summary>
        ''' Conditions the filter may put on the column: "igual", "like", "inicial" and "final".
        ''' </summary>
        Public ReadOnly Operadores As String()
        Public ReadOnly Rotulo As String

        Public Sub New(ByVal Propriedade As String, ByVal Coluna As String, ByVal Tipo As SqlDbType, ByVal Obrigatorio As Boolean, ByVal Operadores As String(), ByVal Rotulo As String)
            Me.Propriedade = Propriedade
            Me.Coluna = Coluna
            Me.Tipo = Tipo
            Me.Obrigatorio = Obrigatorio
            Me.Operadores = Operadores
            Me.Rotulo = Rotulo
        End Sub
    End Class

    Protected Shared ReadOnly arrFiltroVazio As String() = {}

    ''' <summary>
    ''' Operator of each filter condition, and the suffix of the filter field it reads.
    ''' </summary>
    Private Shared ReadOnly Comparacoes As New Dictionary(Of String, Tuple(Of String, String)) From {
        {"igual", Tuple.Create("=", "")}, {"like", Tuple.Create("LIKE", "")},
        {"inicial", Tuple.Create(">=", "I")}, {"final", Tuple.Create("<=", "F")}}

    Protected Campos As Campo()
    Protected CamposAK As Campo()
    Protected CampoChavePrimaria As Campo
    ''' <summary>
    ''' When set, Salva writes the server's clock into this column.
    ''' </summary>
    Protected CampoUltimaAlteracao As Campo
    ''' <summary>
    ''' Read as INT, and compared on update so that a row changed by someone else is not overwritten.
    ''' </summary>
    Protected CampoTimeStamp As Campo
    Public NomeDoBO As String
    Protected NomeDaTabela As String

#Region " Carrega "

    Public Function Carrega(Of TBO)(ByRef obj As TBO, ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return CarregaPor(obj, {CampoChavePrimaria}, {Cod}, Trans, eDatabases.Producao)
    End Function

    ''' <summary>
    ''' Valores follow the order of CamposAK.
    ''' </summary>
    Protected Function CarregaAK1_(Of TBO)(ByRef obj As TBO, ByVal Valores As Object(), Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As Nullable(Of eDatabases) = Nothing) As Boolean
        Return CarregaPor(obj, CamposAK, Valores, Trans, If(UseDB, eDatabases.Producao))
    End Function

    Private Function CarregaPor(Of TBO)(ByVal obj As TBO, ByVal Chaves As Campo(), ByVal Valores As Object(), ByVal Trans As Object, ByVal UseDB As eDatabases) As Boolean
        Using cmd As New SqlCommand
            Dim condicoes As New List(Of String)
            For i As Integer = 0 To Chaves.Length - 1
                condicoes.Add($"P.{Chaves(i).Coluna} = @{Chaves(i).Propriedade}")
                cmd.Parameters.Add("@" & Chaves(i).Propriedade, Chaves(i).Tipo).Value = If(Valores(i), DBNull.Value)
            Next
            cmd.CommandText = SqlSelect(0) & "WHERE " & String.Join(" AND ", condicoes)
            Dim dt As DataTable = Consulta(cmd, Trans, UseDB)
            If dt.Rows.Count = 0 Then Return False
            PreencheBO(obj, dt.Rows(0))
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Rows matching every condition the filter sets, with the columns named as in the table. A
    ''' nMaxReg of 0 means no limit.
    ''' </summary>
    Public Function CarregaDT(Of TFiltro)(ByVal Filtro As TFiltro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Using cmd As New SqlCommand
            Dim condicoes As New List(Of String)
            If Filtro IsNot Nothing Then
                For Each c As Campo In Campos
                    For Each operador As String In c.Operadores
                        Dim nome As String = c.Propriedade & Comparacoes(operador).Item2
                        Dim valor As Object = Filtro.GetType().GetField(nome)?.GetValue(Filtro)
                        If valor Is Nothing OrElse (TypeOf valor Is String AndAlso String.IsNullOrWhiteSpace(CStr(valor))) Then Continue For
                        condicoes.Add($"P.{c.Coluna} {Comparacoes(operador).Item1} @{nome}")
                        cmd.Parameters.Add("@" & nome, c.Tipo).Value = valor
                    Next
                Next
            End If
            cmd.CommandText = SqlSelect(nMaxReg) & If(condicoes.Count > 0, "WHERE " & String.Join(" AND ", condicoes), "")
            Return Consulta(cmd, Trans, eDatabases.Producao)
        End Using
    End Function

    Public Function CarregaArray(Of TBO As New, TFiltro)(ByVal Filtro As TFiltro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As TBO()
        Return MontaListaAPartirDeDatatable(Of TBO)(CarregaDT(Filtro, nMaxReg, Trans)).ToArray()
    End Function

    ''' <summary>
    ''' One BO per row. Columns absent from the table leave their property unset, and values are
    ''' converted to the property's type, so a table read back from XML also works.
    ''' </summary>
    Public Function MontaListaAPartirDeDatatable(Of TBO As New)(ByVal prmDatatable As DataTable) As List(Of TBO)
        Dim lista As New List(Of TBO)
        For Each dr As DataRow In prmDatatable.Rows
            Dim obj As New TBO
            PreencheBO(obj, dr)
            lista.Add(obj)
        Next
        Return lista
    End Function

#End Region

#Region " Salva e Remove "

    ''' <summary>
    ''' Inserts when the primary key is Nothing, and then sets it; otherwise updates the row while
    ''' its TSTAMP is still the one loaded. The new TSTAMP is then read back.
    ''' </summary>
    Public Sub Salva(Of TBO)(ByRef obj As TBO, Optional ByVal Trans As Object = Nothing)
        Dim bo As Object = obj
        For Each c As Campo In Campos
            Dim valor As Object = ValorBO(bo, c)
            If c.Obrigatorio AndAlso (valor Is Nothing OrElse (TypeOf valor Is String AndAlso String.IsNullOrWhiteSpace(CStr(valor)))) Then
                Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), c.Rotulo))
            End If
        Next

        Grava(Trans, "WErroDuranteGravacaoDo",
            Sub(cmd)
                Dim chave As Object = ValorBO(bo, CampoChavePrimaria)
                Dim gravados = Campos.Where(Function(c) c IsNot CampoChavePrimaria AndAlso c IsNot CampoTimeStamp AndAlso c IsNot CampoUltimaAlteracao).ToList()
                Dim colunas = gravados.Select(Function(c) c.Coluna).ToList()
                Dim valores = gravados.Select(Function(c) "@" & c.Propriedade).ToList()
                For Each c As Campo In gravados
                    cmd.Parameters.Add("@" & c.Propriedade, c.Tipo).Value = If(ValorBO(bo, c), DBNull.Value)
                Next
                If CampoUltimaAlteracao IsNot Nothing Then
                    colunas.Add(CampoUltimaAlteracao.Coluna)
                    valores.Add("GETDATE()")
                End If
                If chave Is Nothing Then
                    cmd.CommandText = $"INSERT INTO {NomeDaTabela} ({String.Join(", ", colunas)}) VALUES ({String.Join(", ", valores)})"
                Else
                    cmd.CommandText = $"UPDATE {NomeDaTabela} SET {String.Join(", ", colunas.Select(Function(c, i) $"{c} = {valores(i)}"))} WHERE {CampoChavePrimaria.Coluna} = @{CampoChavePrimaria.Propriedade}"
                    cmd.Parameters.AddWithValue("@" & CampoChavePrimaria.Propriedade, chave)
                    If CampoTimeStamp IsNot Nothing Then
                        cmd.CommandText &= $" AND @{CampoTimeStamp.Propriedade} = CAST([{CampoTimeStamp.Coluna}] AS INT)"
                        cmd.Parameters.AddWithValue("@" & CampoTimeStamp.Propriedade, If(ValorBO(bo, CampoTimeStamp), DBNull.Value))
                    End If
                End If
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"), NomeDoBO))
                End If
                If chave Is Nothing Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    AtribuiBO(bo, CampoChavePrimaria, cmd.ExecuteScalar())
                End If
                If CampoTimeStamp IsNot Nothing Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = $"SELECT CAST([{CampoTimeStamp.Coluna}] AS INT) FROM {NomeDaTabela} WHERE {CampoChavePrimaria.Coluna} = @{CampoChavePrimaria.Propriedade}"
                    cmd.Parameters.AddWithValue("@" & CampoChavePrimaria.Propriedade, ValorBO(bo, CampoChavePrimaria))
                    AtribuiBO(bo, CampoTimeStamp, cmd.ExecuteScalar())
                End If
            End Sub)
    End Sub

    Public Sub Remove(Of TBO)(ByRef obj As TBO, Optional ByVal Trans As Object = Nothing)
        Dim bo As Object = obj
        Grava(Trans, "WErroDuranteRemocaoDo",
            Sub(cmd)
                cmd.CommandText = $"DELETE FROM {NomeDaTabela} WHERE {CampoChavePrimaria.Coluna} = @{CampoChavePrimaria.Propriedade}"
                cmd.Parameters.AddWithValue("@" & CampoChavePrimaria.Propriedade, ValorBO(bo, CampoChavePrimaria))
                cmd.ExecuteNonQuery()
            End Sub)
    End Sub

    ''' <summary>
    ''' Runs acao on the caller's transaction, or on one of its own that is committed at the end and
    ''' rolled back on an error. Duplicate keys and dependent rows get their own messages.
    ''' </summary>
    Private Sub Grava(ByVal Trans As Object, ByVal MsgErro As String, ByVal acao As Action(Of SqlCommand))
        Dim vemDeTransacao As Boolean = Trans IsNot Nothing
        Dim cn As SqlConnection
        Dim ex As ApplicationException = Nothing
        If vemDeTransacao Then
            cn = Trans.Connection
        Else
            Try
                cn = DBControl.GetDBConnection(eDatabases.Producao)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), NomeDoBO), excon)
            End Try
            Trans = cn.BeginTransaction
        End If

        Try
            Using cmd As New SqlCommand With {.Connection = cn, .Transaction = CType(Trans, SqlTransaction)}
                acao(cmd)
            End Using
            If Not vemDeTransacao Then Trans.Commit()
        Catch exp As Exception
            If Not vemDeTransacao AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback()
            Dim exsql As SqlException = TryCast(exp, SqlException)
            If TypeOf exp Is ApplicationException Then
                ex = CType(exp, ApplicationException)
            ElseIf exsql IsNot Nothing AndAlso (exsql.Number = DBControl.SQL_CHAVE_DUPLICADA OrElse exsql.Number = DBControl.SQL_CHAVE_INDICE_DUPLICADA) Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroJaCadastradoM"), NomeDoBO, String.Empty), exsql)
            ElseIf exsql IsNot Nothing AndAlso exsql.Number = DBControl.SQL_POSSUI_DEPENDENCIAS Then
                ex = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"), NomeDoBO), exsql)
            Else
                ex = New ApplicationException(String.Format(ML.Valor(MsgErro), NomeDoBO), exp)
            End If
        End Try

        If Not vemDeTransacao Then DBControl.ReleaseDBConnection(cn)
        If ex IsNot Nothing Then Throw ex
    End Sub

#End Region

#Region " Auxiliares "

    Private Function SqlSelect(ByVal nMaxReg As Integer) As String
        Dim colunas = Campos.Select(Function(c) If(c Is CampoTimeStamp, $"CAST(P.[{c.Coluna}] AS INT) AS [{c.Coluna}]", $"P.{c.Coluna}"))
        Return $"SELECT {If(nMaxReg > 0, $"TOP {nMaxReg} ", "")}{String.Join(", ", colunas)} FROM {NomeDaTabela} P "
    End Function

    ''' <summary>
    ''' Runs the SELECT in cmd. Errors are thrown only after the connection opened here is
    ''' released.
    ''' </summary>
    Private Function Consulta(ByVal cmd As SqlCommand, ByVal Trans As Object, ByVal UseDB As eDatabases) As DataTable
        Dim cn As SqlConnection
        Dim dt As New DataTable
        Dim ex As ApplicationException = Nothing
        If Trans Is Nothing Then
            Try
                cn = DBControl.GetDBConnection(UseDB)
            Catch excon As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), NomeDoBO), excon)
            End Try
        Else
            cn = Trans.Connection
        End If
        Try
            cmd.Connection = cn
            If Trans IsNot Nothing Then cmd.Transaction = CType(Trans, SqlTransaction)
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        Catch exp As Exception
            ex = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"), NomeDoBO), exp)
        End Try
        If Trans Is Nothing Then DBControl.ReleaseDBConnection(cn)
        If ex IsNot Nothing Then Throw ex
        Return dt
    End Function

    Private Sub PreencheBO(ByVal obj As Object, ByVal dr As DataRow)
        For Each c As Campo In Campos
            If dr.Table.Columns.Contains(c.Coluna) Then AtribuiBO(obj, c, dr(c.Coluna))
        Next
    End Sub

    Private Shared Function ValorBO(ByVal obj As Object, ByVal c As Campo) As Object
        Return obj.GetType().GetProperty(c.Propriedade).GetValue(obj)
    End Function

    ''' <summary>
    ''' DBNull becomes Nothing; other values are converted to the property's type.
    ''' </summary>
    Private Shared Sub AtribuiBO(ByVal obj As Object, ByVal c As Campo, ByVal valor As Object)
        Dim prop As PropertyInfo = obj.GetType().GetProperty(c.Propriedade)
        If valor Is Nothing OrElse valor Is DBNull.Value Then
            prop.SetValue(obj, Nothing)
        Else
            prop.SetValue(obj, Convert.ChangeType(valor, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)))
        End If
    End Sub

#End Region

End Class
