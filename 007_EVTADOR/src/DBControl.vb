' Holds process-wide connection settings for several SQL Server databases and turns each one into
' an opened SqlConnection for helpers that read or run SQL. Each data helper follows the same
' order: get a connection from GetDBConnection, run one SqlCommand, release the connection with
' ReleaseDBConnection, then rethrow any wrapped error. Transactions span calls instead:
' CriaTransacao opens a connection and begins a transaction on it, and FinalizaTransacao commits
' or rolls it back and closes that connection. The Shared fields are global to the process, so
' they must be set before any call that connects.
Option Explicit On
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex

Public Class DBControl

    ''' <summary>
    ''' SQL Server error numbers: 2601 and 2627 are the duplicate-key errors, and 547 is a
    ''' constraint conflict such as a row that still has dependent rows. They are exposed to compare
    ''' against a SqlException's error number.
    ''' </summary>
    Public Const SQL_CHAVE_DUPLICADA As Integer = 2601
    Public Const SQL_CHAVE_INDICE_DUPLICADA As Integer = 2627
    Public Const SQL_POSSUI_DEPENDENCIAS As Integer = 547

    ''' <summary>
    ''' One connection-string holder per database. Each is Shared, so a value set anywhere in the
    ''' process applies to every later connection for that database.
    ''' </summary>
    Private Shared oCS As New SQLConnectionString
    Private Shared oCSDW As New SQLConnectionString
    Private Shared oCSATI As New SQLConnectionString
    Private Shared oCSGPS As New SQLConnectionString
    Private Shared oCSTEL As New SQLConnectionString
    Private Shared oCSMAT As New SQLConnectionString
    Private Shared oCSCHK As New SQLConnectionString
    ''' <summary>
    ''' Public flag, written from outside; nothing in this class reads it.
    ''' </summary>
    Public Shared BaseHistoricaDisponivel As Boolean = False
    ''' <summary>
    ''' When True, GetDBConnection refuses to connect. Every helper here connects through it, so all
    ''' of them fail too.
    ''' </summary>
    Private Shared _NaoConectarDiretamente As Boolean = False
    ''' <summary>
    ''' oList is late-bound and needs an Items collection with Clear and Add. Each eDatabases value
    ''' becomes one item whose text is the enum name and whose value is its number as a string, in
    ''' enum order.
    ''' </summary>
    Public Shared Sub CarregaListaDatabases(ByRef oList As Object)

        oList.Items.Clear()

        Dim oArray As Array = [Enum].GetValues(GetType(eDatabases))

        Dim oValue As Integer
        Dim oDBEnum As eDatabases
        Dim oItem As ListItem

        For Each oValue In oArray
            oDBEnum = CType(oValue, eDatabases)
            oItem = New ListItem(oDBEnum.ToString, CStr(oValue))
            oList.Items.add(oItem)
        Next

    End Sub

    Public Shared Property NaoConectarDiretamente() As Boolean
        Get
            Return _NaoConectarDiretamente
        End Get
        Set(ByVal value As Boolean)
            _NaoConectarDiretamente = value
        End Set
    End Property

    ''' <summary>
    ''' Maps a database NULL to 0. Any other value goes through CType to Integer, which throws if it
    ''' cannot convert.
    ''' </summary>
    Public Shared Function PegaInteger(ByVal Campo As Object) As Integer
        If Campo Is DBNull.Value Then
            PegaInteger = 0
        Else : PegaInteger = CType(Campo, Integer)
        End If
    End Function

    ''' <summary>
    ''' Produces a literal to splice into SQL text, where 0 means "no id". For example, 15 gives
    ''' "15" and 0 gives "null".
    ''' </summary>
    Public Shared Function SqlCodigo(ByVal i As Integer) As String

        If i <> 0 Then
            Return i.ToString()
        Else
            Return "null"
        End If

    End Function

    ''' <summary>
    ''' Reads a byte array as one big-endian hexadecimal number. Each byte is padded to two hex
    ''' digits, so {&amp;H00, &amp;H1A} becomes "&amp;H001A", and CLng gives 26.
    ''' </summary>
    Public Shared Function SqlTStamp(ByVal ts As Byte()) As Long

        Dim sRetorno As String = String.Empty

        Dim oByte As Byte
        For Each oByte In ts
            sRetorno &= Hex(oByte).PadLeft(2, "0"c)
        Next

        sRetorno = "&H" & sRetorno

        Return CLng(sRetorno)

    End Function

#Region " Configurações de String de Conexão "

    ''' <summary>
    ''' Setting this parses a whole connection string into oCS. Getting it rebuilds the string from
    ''' oCS's current parts, so it reflects any later changes to Server, User and the other
    ''' properties.
    ''' </summary>
    Public Shared Property ConnectionString() As String
        Get
            Return oCS.ToString
        End Get
        Set(ByVal Value As String)
            oCS.LoadConnectionString(Value)
        End Set
    End Property

    ''' <summary>
    ''' These properties edit single parts of the production connection. Each DW, ATI, GPS, TEL, MAT
    ''' and CHK group below does the same for its own holder.
    ''' </summary>
    Public Shared Property Server() As String
        Get
            Return oCS.DataSource
        End Get
        Set(ByVal Value As String)
            oCS.DataSource = Value
        End Set
    End Property

    Public Shared Property User() As String
        Get
            Return oCS.UserName
        End Get
        Set(ByVal Value As String)
            oCS.UserName = Value
        End Set
    End Property

    Public Shared Property Password() As String
        Get
            Return oCS.Password
        End Get
        Set(ByVal Value As String)
            oCs.Password = Value
        End Set
    End Property

    ''' <summary>
    ''' The timeout is kept as a string because that is the type the holder exposes.
    ''' </summary>
    Public Shared Property ConnectionTimeOut() As String
        Get
            Return oCs.ConnectionTimeOut
        End Get
        Set(ByVal Value As String)
            oCs.ConnectionTimeOut = Value
        End Set
    End Property

    Public Shared Property ConnectionStringDW() As String
        Get
            Return oCSDW.ToString
        End Get
        Set(ByVal Value As String)
            oCSDW.LoadConnectionString(Value)
        End Set
    End Property

    Public Shared Property ServerDW() As String
        Get
            Return oCSDW.DataSource
        End Get
        Set(ByVal Value As String)
            oCSDW.DataSource = Value
        End Set
    End Property

    Public Shared Property UserDW() As String
        Get
            Return oCSDW.UserName
        End Get
        Set(ByVal Value As String)
            oCSDW.UserName = Value
        End Set
    End Property

    Public Shared Property PasswordDW() As String
        Get
            Return oCSDW.Password
        End Get
        Set(ByVal Value As String)
            oCSDW.Password = Value
        End Set
    End Property

    Public Shared Property ConnectionTimeOutDW() As String
        Get
            Return oCSDW.ConnectionTimeOut
        End Get
        Set(ByVal Value As String)
            oCSDW.ConnectionTimeOut = Value
        End Set
    End Property

    Public Shared Property ConnectionStringATI() As String
        Get
            Return oCSATI.ToString
        End Get
        Set(ByVal Value As String)
            oCSATI.LoadConnectionString(Value)
        End Set
    End Property

    Public Shared Property ServerATI() As String
        Get
            Return oCSATI.DataSource
        End Get
        Set(ByVal Value As String)
            oCSATI.DataSource = Value
        End Set
    End Property

    Public Shared Property UserATI() As String
        Get
            Return oCSATI.UserName
        End Get
        Set(ByVal Value As String)
            oCSATI.UserName = Value
        End Set
    End Property

    Public Shared Property PasswordATI() As String
        Get
            Return oCSATI.Password
        End Get
        Set(ByVal Value As String)
            oCSATI.Password = Value
        End Set
    End Property

    Public Shared Property ConnectionTimeOutATI() As String
        Get
            Return oCSATI.ConnectionTimeOut
        End Get
        Set(ByVal Value As String)
            oCSATI.ConnectionTimeOut = Value
        End Set
    End Property

    Public Shared Property ConnectionStringGPS() As String
        Get
            Return oCSGPS.ToString
        End Get
        Set(ByVal Value As String)
            oCSGPS.LoadConnectionString(Value)
        End Set
    End Property

    Public Shared Property ServerGPS() As String
        Get
            Return oCSGPS.DataSource
        End Get
        Set(ByVal Value As String)
            oCSGPS.DataSource = Value
        End Set
    End Property

    Public Shared Property UserGPS() As String
        Get
            Return oCSGPS.UserName
        End Get
        Set(ByVal Value As String)
            oCSGPS.UserName = Value
        End Set
    End Property

    Public Shared Property PasswordGPS() As String
        Get
            Return oCSGPS.Password
        End Get
        Set(ByVal Value As String)
            oCSGPS.Password = Value
        End Set
    End Property

    Public Shared Property ConnectionTimeOutGPS() As String
        Get
            Return oCSGPS.ConnectionTimeOut
        End Get
        Set(ByVal Value As String)
            oCSGPS.ConnectionTimeOut = Value
        End Set
    End Property

    Public Shared Property ConnectionStringTEL() As String
        Get
            Return oCSTEL.ToString
        End Get
        Set(ByVal Value As String)
            oCSTEL.LoadConnectionString(Value)
        End Set
    End Property

    Public Shared Property ServerTEL() As String
        Get
            Return oCSTEL.DataSource
        End Get
        Set(ByVal Value As String)
            oCSTEL.DataSource = Value
        End Set
    End Property

    Public Shared Property UserTEL() As String
        Get
            Return oCSTEL.UserName
        End Get
        Set(ByVal Value As String)
            oCSTEL.UserName = Value
        End Set
    End Property

    Public Shared Property PasswordTEL() As String
        Get
            Return oCSTEL.Password
        End Get
        Set(ByVal Value As String)
            oCSTEL.Password = Value
        End Set
    End Property

    Public Shared Property ConnectionTimeOutTEL() As String
        Get
            Return oCSTEL.ConnectionTimeOut
        End Get
        Set(ByVal Value As String)
            oCSTEL.ConnectionTimeOut = Value
        End Set
    End Property

    Public Shared Property ConnectionStringMAT() As String
        Get
            Return oCSMAT.ToString
        End Get
        Set(ByVal Value As String)
            oCSMAT.LoadConnectionString(Value)
        End Set
    End Property

    Public Shared Property ServerMAT() As String
        Get
            Return oCSMAT.DataSource
        End Get
        Set(ByVal Value As String)
            oCSMAT.DataSource = Value
        End Set
    End Property

    Public Shared Property UserMAT() As String
        Get
            Return oCSMAT.UserName
        End Get
        Set(ByVal Value As String)
            oCSMAT.UserName = Value
        End Set
    End Property

    Public Shared Property PasswordMAT() As String
        Get
            Return oCSMAT.Password
        End Get
        Set(ByVal Value As String)
            oCSMAT.Password = Value
        End Set
    End Property

    Public Shared Property ConnectionTimeOutMAT() As String
        Get
            Return oCSMAT.ConnectionTimeOut
        End Get
        Set(ByVal Value As String)
            oCSMAT.ConnectionTimeOut = Value
        End Set
    End Property

    Public Shared Property ConnectionStringCHK() As String
        Get
            Return oCSCHK.ToString
        End Get
        Set(ByVal Value As String)
            oCSCHK.LoadConnectionString(Value)
        End Set
    End Property

    Public Shared Property ServerCHK() As String
        Get
            Return oCSCHK.DataSource
        End Get
        Set(ByVal Value As String)
            oCSCHK.DataSource = Value
        End Set
    End Property

    Public Shared Property UserCHK() As String
        Get
            Return oCSCHK.UserName
        End Get
        Set(ByVal Value As String)
            oCSCHK.UserName = Value
        End Set
    End Property

    Public Shared Property PasswordCHK() As String
        Get
            Return oCSCHK.Password
        End Get
        Set(ByVal Value As String)
            oCSCHK.Password = Value
        End Set
    End Property

    Public Shared Property ConnectionTimeOutCHK() As String
        Get
            Return oCSCHK.ConnectionTimeOut
        End Get
        Set(ByVal Value As String)
            oCSCHK.ConnectionTimeOut = Value
        End Set
    End Property

#End Region

    ' Usa LinkServer de sql 2000 ? ( base_dw.dbo.tabela = tabela )
    Private Shared _UtilizarLinkServer As Nullable(Of Boolean)
    ''' <summary>
    ''' Computed on first read and then cached for the rest of the process. Reading it before both
    ''' the production and DW strings are set caches False for good. Later changes to either string
    ''' do not update it.
    ''' </summary>
    Public Shared ReadOnly Property UtilizarLinkServer() As Boolean
        Get

            If _UtilizarLinkServer.HasValue Then Return _UtilizarLinkServer.Value

            ' Compares the third ';'-separated segment of the two connection strings, ignoring
            ' case. Different values mean the DW data is reached through a linked server. Each
            ' string must split into at least three segments, or the index throws.
            If (String.IsNullOrEmpty(oCS.ToString) = False AndAlso String.IsNullOrEmpty(oCSDW.ToString) = False) Then
                Dim sArrplataforma() As String = oCS.ToString.Split(";")
                Dim sArrDW() As String = oCSDW.ToString.Split(";")
                Dim sPlataforma As String = sArrplataforma(2).ToString
                Dim sDW As String = sArrDW(2).ToString

                If sPlataforma.ToUpper <> sDW.ToUpper Then
                    _UtilizarLinkServer = True
                Else
                    _UtilizarLinkServer = False
                End If
            Else
                _UtilizarLinkServer = False
            End If

            Return _UtilizarLinkServer.Value

        End Get
    End Property

    ''' <summary>
    ''' Gives the prefix placed before DW table names in SQL text. For example, with UserDW "dw",
    ''' the result is "[SAPH_Historico].[dw]" when the linked server is used and "[dw]" when it is
    ''' not.
    ''' </summary>
    Public Shared ReadOnly Property DatabaseFrom() As String
        Get
            If DBControl.UtilizarLinkServer Then
                Return "[SAPH_Historico].[" & DBControl.UserDW & "]"    'Com User SQL
            Else
                Return "[" & DBControl.UserDW & "]"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Describes one named command parameter for ExecuteNonQuery, either with a value or as a typed
    ''' NULL.
    ''' </summary>
    Public Class Parametro
        Public Property Nome() As String
        Public Property Valor() As Object
            Set(ByVal value As Object)
                Me._Valor = value
            End Set
            Get
                Return _Valor
            End Get
        End Property
        ''' <summary>
        ''' Only read when Valor is Nothing. It picks the SQL type sent with the NULL.
        ''' </summary>
        Public Property Tipo() As Type

        ''' <summary>
        ''' Value constructor. Tipo stays unset, so passing Nothing as the value makes SqlParameter
        ''' throw when read.
        ''' </summary>
        Public Sub New(ByVal nome As String, ByVal valor As Object)
            Me.Nome = nome
            Me.Valor = valor
        End Sub

        ''' <summary>
        ''' Typed constructor for a NULL parameter. Valor stays Nothing.
        ''' </summary>
        Public Sub New(ByVal nome As String, ByVal tipo As Type)
            Me.Nome = nome
            Me.Tipo = tipo
        End Sub

        ''' <summary>
        ''' Typed as Object but always returns a SqlParameter. ExecuteNonQuery adds it to the
        ''' command's collection.
        ''' </summary>
        Public ReadOnly Property SqlParameter() As Object
            Get

                If Me.Valor IsNot Nothing Then
                    ' A non-Nothing value lets SqlParameter infer the SQL type from the .NET type
                    ' of the value.
                    Return New SqlParameter(Me.Nome, Me.Valor)

                Else

                    Dim DbType As SqlDbType
                    ' Only Int32, String, Boolean and DateTime map to a SqlDbType. Any other Tipo,
                    ' including an unset one, throws NotImplementedException.
                    Select Case Me.Tipo

                        Case GetType(System.Int32) : DbType = SqlDbType.Int
                        Case GetType(System.String) : DbType = SqlDbType.VarChar
                        Case GetType(System.Boolean) : DbType = SqlDbType.Bit
                        Case GetType(System.DateTime) : DbType = SqlDbType.DateTime
                        Case Else : Throw New NotImplementedException("DBControl: Tipo de parâmetro indefinido.")
                    End Select

                    ' The typed parameter is sent as DBNull.
                    Dim oParam As New SqlParameter(Me.Nome, DbType)
                    oParam.Value = DBNull.Value
                    Return oParam

                End If

            End Get
        End Property

        ''' <summary>
        ''' Backing field for Valor.
        ''' </summary>
        Private _Valor As Object

    End Class

    ''' <summary>
    ''' Returns an already opened connection that the caller owns and must pass to
    ''' ReleaseDBConnection. Producao and any enum value not listed below fall into Case Else and
    ''' use the production string.
    ''' </summary>
    Public Shared Function GetDBConnection(Optional ByVal Database As eDatabases = eDatabases.Producao) As SqlClient.SqlConnection

        If NaoConectarDiretamente Then
            Throw New ApplicationException("Sistema configurado para não se conectar diretamente ao banco de dados. Verifique se a chamada realizada está correta!")
        End If

        Dim sConnectionString As String

        Select Case Database

            Case eDatabases.DataWarehouse

                ' Each database is checked only for a non-blank DataSource before use. A missing
                ' user or password surfaces later, as an Open failure.
                If String.IsNullOrWhiteSpace(oCSDW.DataSource) Then Throw New ApplicationException("Database DW não configurado!")
                sConnectionString = oCSDW.ToString

            Case eDatabases.AutotrackIntegra

                If String.IsNullOrWhiteSpace(oCSATI.DataSource) Then Throw New ApplicationException("Database autotrack não configurado!")
                sConnectionString = oCSATI.ToString

            Case eDatabases.GPS

                If String.IsNullOrWhiteSpace(oCSGPS.DataSource) Then Throw New ApplicationException("Database GPS não configurado!")
                sConnectionString = oCSGPS.ToString

            Case eDatabases.TEL

                If String.IsNullOrWhiteSpace(oCSTEL.DataSource) Then Throw New ApplicationException("Database TEL não configurado!")
                sConnectionString = oCSTEL.ToString

            Case eDatabases.MAT

                If String.IsNullOrWhiteSpace(oCSMAT.DataSource) Then Throw New ApplicationException("Database MAT não configurado!")
                sConnectionString = oCSMAT.ToString

            Case eDatabases.CHK

                If String.IsNullOrWhiteSpace(oCSCHK.DataSource) Then Throw New ApplicationException("Database CHK não configurado!")
                sConnectionString = oCSCHK.ToString

            Case Else

                If String.IsNullOrWhiteSpace(oCS.DataSource) Then Throw New ApplicationException("Database de produção não configurado!")
                sConnectionString = oCS.ToString

        End Select

        Dim oConn As New SqlClient.SqlConnection(sConnectionString)
        ' Open runs here, so connection failures are thrown by this method rather than by the
        ' caller's command.
        oConn.Open()

        Return oConn

    End Function

    ''' <summary>
    ''' ByRef lets this method set the caller's variable to Nothing. A second call with the same
    ''' variable then finds Nothing and does nothing.
    ''' </summary>
    Public Shared Sub ReleaseDBConnection(ByRef Conn As SqlConnection)
        Try

            ' Closes only an open connection. Dispose runs in Finally, so it happens even if Close
            ' throws.
            If (Conn IsNot Nothing) AndAlso (Conn.State = ConnectionState.Open) Then
                Conn.Close()
            End If

        Catch ex As SqlException
            Throw ex
        Finally
            If Conn IsNot Nothing Then
                Conn.Dispose()
            End If
            Conn = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Each call opens a separate connection that the returned transaction keeps. Only
    ''' FinalizaTransacao releases it, so every CriaTransacao needs a matching FinalizaTransacao.
    ''' Any failure, connecting or beginning, is wrapped with the localized DBControl001 message.
    ''' </summary>
    Public Shared Function CriaTransacao(Optional ByVal Database As eDatabases = eDatabases.Producao) As Object
        'Não excluir. Esta função está sendo utilizada em diversos projetos!
        'Verificar em CVS todos os ponteiros desta função antes de fazer qualquer alteração!
        Try

            Return GetDBConnection(Database).BeginTransaction

        Catch ex As Exception
            Throw New ApplicationException(ML.Valor("DBControl001"), ex)
        End Try
    End Function

    ''' <summary>
    ''' Trans is late-bound and is expected to be the transaction from CriaTransacao. Passing
    ''' Nothing does nothing.
    ''' </summary>
    Public Shared Sub FinalizaTransacao(ByVal Trans As Object, ByVal Commit As Boolean)
        'Não excluir. Esta função está sendo utilizada em diversos projetos!
        'Verificar em CVS todos os ponteiros desta função antes de fazer qualquer alteração!

        Try

            If Trans IsNot Nothing Then

                ' The connection is captured before Commit or Rollback, because a SqlTransaction's
                ' Connection becomes Nothing once the transaction has completed. Without this copy
                ' the connection could not be closed afterwards.
                Dim oConn As SqlConnection = Trans.Connection

                Try
                    If Commit Then
                        Trans.Commit()
                    ElseIf oConn IsNot Nothing Then
                        Trans.Rollback()
                    End If
                Finally
                    ' Dispose runs in Finally, so it happens even when Commit or Rollback throws.
                    ' That exception then propagates after the connection has been released.
                    Trans.Dispose()
                    Trans = Nothing

                    Try
                        ' A failure while releasing the connection is ignored. The commit or rollback
                        ' has already been attempted by this point.
                        ReleaseDBConnection(oConn)
                    Catch ex As Exception
                        'Evitando erro na exclusão de uma conexão que nao existe mais no server.
                    End Try
                End Try

            End If

        Catch ex As Exception

            Throw ex

        End Try
    End Sub

    ''' <summary>
    ''' A present value goes through AddWithValue, which infers the SQL type. A missing value adds
    ''' an explicitly typed parameter set to DBNull, because a NULL carries no type of its own. tipo
    ''' can be overridden, for example to SmallInt, but it only affects the NULL case.
    ''' </summary>
    Public Shared Function AdicionaParametro(ByVal params As SqlParameterCollection, ByVal valor As Nullable(Of Integer), _
                                             ByVal nome As String, Optional ByVal tipo As SqlDbType = SqlDbType.Int) As SqlParameter
        If valor.HasValue Then
            Return params.AddWithValue(nome, valor.Value)
        Else
            Dim parametro As SqlParameter = params.Add(nome, tipo)
            parametro.Value = DBNull.Value
            Return parametro
        End If
    End Function

    ''' <summary>
    ''' Same rule for dates: without a value, a DateTime-typed NULL is added.
    ''' </summary>
    Public Shared Function AdicionaParametro(ByVal params As SqlParameterCollection, ByVal valor As Nullable(Of DateTime), _
                                             ByVal nome As String, Optional ByVal tipo As SqlDbType = SqlDbType.DateTime) As SqlParameter
        If valor.HasValue Then
            Return params.AddWithValue(nome, valor.Value)
        Else
            Dim parametro As SqlParameter = params.Add(nome, tipo)
            parametro.Value = DBNull.Value
            Return parametro
        End If
    End Function

    ''' <summary>
    ''' For strings only Nothing counts as missing. Any other string, whatever its contents, is sent
    ''' through AddWithValue.
    ''' </summary>
    Public Shared Function AdicionaParametro(ByVal params As SqlParameterCollection, ByVal valor As String, _
                                             ByVal nome As String, Optional ByVal tipo As SqlDbType = SqlDbType.VarChar) As SqlParameter
        If valor IsNot Nothing Then
            Return params.AddWithValue(nome, valor)
        Else
            Dim parametro As SqlParameter = params.Add(nome, tipo)
            parametro.Value = DBNull.Value
            Return parametro
        End If
    End Function

    ''' <summary>
    ''' Fills and returns a DataTable for a query that must start with SELECT, ignoring case and
    ''' leading whitespace. Other statements are rejected before any connection is opened.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal sSql As String, ByVal nMaxReg As Nullable(Of Integer), Optional ByVal Database As eDatabases = eDatabases.Producao) As DataTable

        Dim oDT As New DataTable
        Dim oApplicationException As ApplicationException = Nothing
        Dim Conn As SqlConnection = Nothing

        sSql = sSql.TrimStart

        If Not sSql.ToUpper.StartsWith("SELECT") Then
            Throw New ApplicationException(ML.Valor("DBControl002") & Environment.NewLine & sSql)
        End If

        Try
            ' A connection failure is wrapped with DBControl003. Query failures later are wrapped
            ' with DBControl004 instead, so callers can tell the two apart.
            Conn = GetDBConnection(Database)
        Catch ex As Exception
            Throw New ApplicationException(ML.Valor("DBControl003"), ex)
        End Try

        Try
            Using Cmd As New SqlCommand
                ' Injects a row limit when nMaxReg is non-zero and the text has no TOP yet. For
                ' example, "select a from t" with 10 becomes "SELECT TOP 10  a from t", because
                ' the first six characters are replaced and the rest is kept.
                If Not sSql.ToUpper.StartsWith("SELECT TOP") And (nMaxReg.HasValue AndAlso nMaxReg.Value <> 0) Then
                    sSql = sSql.Substring(6)
                    sSql = String.Format("SELECT TOP {0} {1}", nMaxReg.Value.ToString, sSql)
                End If

                Cmd.CommandText = sSql
                Cmd.Connection = Conn

                ' Without a row limit, DataWarehouse and TEL queries get CommandTimeout 0, which
                ' makes SqlCommand wait with no time limit. Every other case keeps the default
                ' command timeout.
                If (Not nMaxReg.HasValue Or (nMaxReg.HasValue AndAlso nMaxReg.Value = 0)) AndAlso (Database = eDatabases.DataWarehouse Or Database = eDatabases.TEL) Then
                    Cmd.CommandTimeout = 0
                End If

                Dim Adpt As New SqlDataAdapter(Cmd)
                Adpt.Fill(oDT)
                Adpt.Dispose()
            End Using

        Catch ex As Exception
            ' The error is stored rather than thrown, so the connection below is released before
            ' the exception reaches the caller.
            oApplicationException = New ApplicationException(ML.Valor("DBControl004"), ex)
        End Try

        ReleaseDBConnection(Conn)

        If oApplicationException IsNot Nothing Then Throw oApplicationException

        Return oDT
    End Function

    ''' <summary>
    ''' Runs any statement, with optional Parametro items and an optional timeout in seconds, and
    ''' returns the count reported by ExecuteNonQuery. When CmdTimeout is Nothing the command keeps
    ''' its default timeout.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal sSql As String, Optional ByVal params As List(Of Parametro) = Nothing, Optional ByVal Database As eDatabases = eDatabases.Producao, Optional CmdTimeout As Nullable(Of Integer) = Nothing) As Integer

        Dim oApplicationException As ApplicationException = Nothing
        Dim Conn As SqlConnection = Nothing
        Dim oDT As New DataTable
        Dim Rows As Integer

        sSql = sSql.TrimStart()

        Try
            Conn = GetDBConnection(Database)
        Catch ex As Exception
            Throw New ApplicationException(ML.Valor("DBControl003"), ex)
        End Try

        Try
            Using Cmd As New SqlCommand
                Cmd.CommandText = sSql
                Cmd.Connection = Conn
                If CmdTimeout.HasValue Then
                    Cmd.CommandTimeout = CmdTimeout.Value
                End If

                If (params IsNot Nothing) Then
                    For Each parametro In params
                        ' Each Parametro is converted here, so a NULL with an unmapped Tipo throws
                        ' at this point. That exception is then wrapped as DBControl004.
                        Cmd.Parameters.Add(parametro.SqlParameter)
                    Next
                End If

                Rows = Cmd.ExecuteNonQuery()

            End Using

        Catch ex As Exception
            oApplicationException = New ApplicationException(ML.Valor("DBControl004"), ex)
        End Try

        ReleaseDBConnection(Conn)
        If oApplicationException IsNot Nothing Then Throw oApplicationException

        Return Rows

    End Function


    ''' <summary>
    ''' Unlike ExecuteNonQuery, a failure while running the statement is not thrown. It only returns
    ''' False after releasing the connection. A failure to connect is still thrown, wrapped with
    ''' DBControl003.
    ''' </summary>
    Public Shared Function ExecuteSQL(ByVal sSql As String, Optional ByVal Database As eDatabases = eDatabases.Producao, Optional CmdTimeout As Nullable(Of Integer) = Nothing) As Boolean

        Dim oApplicationException As ApplicationException = Nothing
        Dim Conn As SqlConnection = Nothing
        Dim oDT As New DataTable

        sSql = sSql.TrimStart

        Try
            Conn = GetDBConnection(Database)
        Catch ex As Exception
            Throw New ApplicationException(ML.Valor("DBControl003"), ex)
        End Try

        Try
            Using Cmd As New SqlCommand
                Cmd.CommandText = sSql
                Cmd.Connection = Conn
                If CmdTimeout.HasValue Then
                    Cmd.CommandTimeout = CmdTimeout.Value
                End If
                Cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ReleaseDBConnection(Conn)
            Return False
        End Try

        ReleaseDBConnection(Conn)

        If oApplicationException IsNot Nothing Then Throw oApplicationException

        Return True

    End Function

    ''' <summary>
    ''' SELECT-only, like CarregaDT. It returns the first column of the first row, or Nothing when
    ''' the query returns no rows.
    ''' </summary>
    Public Shared Function ExecuteScalarData(ByVal sSql As String, Optional ByVal Database As eDatabases = eDatabases.Producao) As Object

        Dim oApplicationException As ApplicationException = Nothing
        Dim Conn As SqlConnection = Nothing
        Dim oScalar As Object = Nothing

        sSql = sSql.TrimStart

        If Not sSql.ToUpper.StartsWith("SELECT") Then
            Throw New ApplicationException(ML.Valor("DBControl002"))
        End If

        Try
            Conn = GetDBConnection(Database)
        Catch ex As Exception
            Throw New ApplicationException(ML.Valor("DBControl003"), ex)
        End Try

        Try
            Using Cmd As New SqlCommand
                Cmd.CommandText = sSql
                Cmd.Connection = Conn
                oScalar = Cmd.ExecuteScalar
            End Using
        Catch ex As Exception
            oApplicationException = New ApplicationException(ML.Valor("DBControl004"), ex)
        End Try
        ReleaseDBConnection(Conn)
        If oApplicationException IsNot Nothing Then Throw oApplicationException
        Return oScalar
    End Function

    ''' <summary>
    ''' The table name goes in as a parameter, not spliced into the text. The check matches
    ''' TABLE_NAME in any schema, and INFORMATION_SCHEMA.TABLES also lists views.
    ''' </summary>
    Public Shared Function VerificaExistenciaTabela(ByVal prmNomeTabela As String, Optional ByVal Database As eDatabases = eDatabases.Producao) As Boolean

        Dim oApplicationException As ApplicationException = Nothing
        Dim Conn As SqlConnection = Nothing
        Dim oScalar As Object = Nothing
        Dim sSql As String = "IF EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @NomeTabela) SELECT 1 AS EXISTE ELSE SELECT 0 AS EXISTE"

        Try
            Conn = GetDBConnection(Database)
        Catch ex As Exception
            Throw New ApplicationException(ML.Valor("DBControl003"), ex)
        End Try

        Try
            Using Cmd As New SqlCommand
                Cmd.CommandText = sSql
                Cmd.Connection = Conn
                ' Nothing is replaced by an empty string so the parameter always has a value.
                Cmd.Parameters.AddWithValue("@NomeTabela", If(prmNomeTabela, String.Empty))
                oScalar = Cmd.ExecuteScalar
            End Using
        Catch ex As Exception
            oApplicationException = New ApplicationException(ML.Valor("DBControl004"), ex)
        End Try

        ReleaseDBConnection(Conn)

        If oApplicationException IsNot Nothing Then Throw oApplicationException

        ' The query always returns 1 or 0, which CType turns into True or False.
        Return CType(oScalar, Boolean)

    End Function

    ''' <summary>
    ''' cmb is late-bound and needs Items.Clear and Items.Add. The first column of every row is
    ''' added in reader order.
    ''' </summary>
    Public Shared Sub PopulateCombo(ByVal cmb As Object, ByVal sSql As String, Optional ByVal Database As eDatabases = eDatabases.Producao)

        Dim oDR As SqlDataReader
        Dim oApplicationException As ApplicationException = Nothing
        Dim Conn As SqlConnection

        Try

            Conn = GetDBConnection(Database)

        Catch ex As Exception
            Throw New ApplicationException("Populate Combo: " & ML.Valor("WErroConexaoBD"), ex)
        End Try

        Try

            Dim Cmd As SqlCommand
            Cmd = New SqlCommand(sSql, Conn)
            oDR = Cmd.ExecuteReader
            ' Items are cleared only after the query has started without error, so a failing query
            ' leaves the old items in place.
            cmb.Items.Clear()

            While oDR.Read
                cmb.Items.Add(oDR(0))
            End While

            oDR.Close()
            Cmd.Dispose()
            oDR = Nothing
            Cmd = Nothing
            GC.Collect()
            ReleaseDBConnection(Conn)

        Catch ex As Exception
            oApplicationException = New ApplicationException(ML.Valor("DBControl05"), ex)
        End Try

        ReleaseDBConnection(Conn)
        If oApplicationException IsNot Nothing Then Throw oApplicationException

    End Sub

    ''' <summary>
    ''' Writes to the Application event log under a fixed source name. Any logging failure is
    ''' swallowed, so logging can never interrupt the caller.
    ''' </summary>
    Public Shared Sub EventMsgs(ByVal Mensagem As String, Optional ByVal Tipo As EventLogEntryType = EventLogEntryType.Information)

        Try
            BOUtil.EventMsg(Mensagem, Tipo, BOUtil.eEventID.Indefinido, "Application", "SAPH DB CONTROL")
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Closes the reader only if it exists and is still open, and swallows any error. The caller's
    ''' variable is left as it was.
    ''' </summary>
    Public Shared Sub FechaDataReader(ByRef oDR As SqlClient.SqlDataReader)

        Try
            If oDR IsNot Nothing Then
                If Not oDR.IsClosed Then oDR.Close()
            End If
        Catch ex As Exception
        End Try

    End Sub


End Class
