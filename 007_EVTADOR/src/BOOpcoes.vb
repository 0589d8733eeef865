' Carries the connection, transaction and table-name context that the data-access routines share
' for one operation. A caller opens with InicializaConnection, which either fetches its own
' connection from DBControl or borrows the connection of a transaction passed in. The caller may
' then start a local transaction, run commands through the Executa helpers, commit or roll back,
' and close with FinalizaConnection. bTExterna records whether the transaction belongs to an
' outside caller; commit, rollback and release leave such a transaction alone unless told
' otherwise. The ExceptionIn methods turn failures into localized ApplicationExceptions naming the
' current table, and they roll back a local transaction.
Imports System.Data.SqlClient
Imports TeldeRex

Public Class BOOpcoes

#Region "Declarações Internas" '///////////////////////////////////////////////////////////////////

    ''' <summary>
    ''' Chooses the masculine or feminine variant of each gendered message key used in
    ''' ThrowException.
    ''' </summary>
    Public GeneroTabela As eGenero = eGenero.Masculino
    ''' <summary>
    ''' Late-bound transaction. When it is set before InicializaConnection, it is treated as
    ''' external and its connection is reused.
    ''' </summary>
    Public Trans As Object = Nothing
    ''' <summary>
    ''' Read in InicializaConnection, so it must be set (or InicializaMAT used) before the
    ''' connection is opened.
    ''' </summary>
    Public UseDB As eDatabases = eDatabases.Producao

    Private Conn As SqlConnection = Nothing
    ''' <summary>
    ''' True when Trans came from outside. IniciaTransacao, CommitTransacao, RollbackTransacao and
    ''' FinalizaConnection(True) consult it.
    ''' </summary>
    Public bTExterna As Boolean

    ''' <summary>
    ''' Localization keys of the columns named in the duplicate-key message.
    ''' </summary>
    Private _Controle As String
    Private _Controle2 As String

    '//  Stack para controlar o nome das tabelas
    Private _Stack As New Stack(Of String)

#End Region

#Region "Metodos Internos" '//////////////////////////////////////////////////////////////////////

    Public Sub New()
    End Sub

    Public Sub New(ByVal oTrans As Object)
        Me.Trans = oTrans
    End Sub

    ''' <summary>
    ''' Each call pushes a table name that a matching FinalizaConnection pops, so nested operations
    ''' report the innermost table. The push happens before connecting so that a connection error
    ''' can name the table.
    ''' </summary>
    Public Sub InicializaConnection(ByVal Tabela As String, Optional ByVal Genero As eGenero = eGenero.Masculino)
        GeneroTabela = Genero
        _Stack.Push(Tabela)
        If Trans Is Nothing Then
            Me.bTExterna = False
            Try
                Conn = DBControl.GetDBConnection(Me.UseDB)
            Catch ex As Exception
                Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), _Stack.Peek), ex)
            End Try
        Else
            Me.bTExterna = True
            Conn = CType(Trans.Connection, SqlConnection)
        End If
    End Sub

    ''' <summary>
    ''' Pops before releasing, so any ExceptionIn call must come before this; otherwise _Stack.Peek
    ''' throws on an empty stack. By default the connection is released only when Trans is Nothing,
    ''' which after IniciaTransacao stays false until commit or rollback. With CheckExterna the test
    ''' becomes ownership (bTExterna) instead.
    ''' </summary>
    Public Sub FinalizaConnection(Optional ByVal CheckExterna As Boolean = False)
        _Stack.Pop()
        Dim bRet As Boolean

        If CheckExterna Then
            bRet = Not bTExterna
        Else
            bRet = Trans Is Nothing
        End If

        If bRet Then
            DBControl.ReleaseDBConnection(Conn)
        End If
    End Sub

    Public Function ExecutaDataReader(ByVal oCmd As SqlCommand, ByVal Query As String) As SqlDataReader
        oCmd.CommandText = Query
        oCmd.Connection = Conn
        ' The command joins the transaction only when one exists; otherwise it runs on the bare
        ' connection.
        If Me.Trans IsNot Nothing Then
            oCmd.Transaction = CType(Me.Trans, SqlTransaction)
        End If
        Return oCmd.ExecuteReader()
    End Function

    Public Function ExecutaDataAdapter(ByVal oCmd As SqlCommand, ByVal Query As String) As DataTable
        Dim dt As New DataTable()

        oCmd.CommandText = Query
        oCmd.Connection = Conn
        If Me.Trans IsNot Nothing Then
            oCmd.Transaction = CType(Me.Trans, SqlTransaction)
        End If
        ' Fill uses the command's connection and transaction as set above.
        Dim oDataAdapter As New SqlDataAdapter(oCmd)
        oDataAdapter.Fill(dt)
        oDataAdapter.Dispose()

        Return dt
    End Function

    Public Function ExecutaNonQuery(ByVal oCmd As SqlCommand, ByVal Query As String) As Integer
        oCmd.Connection = Conn
        ' Assigned unconditionally; a Nothing Trans casts to Nothing, which leaves the command
        ' outside any transaction.
        oCmd.Transaction = CType(Me.Trans, SqlTransaction)
        oCmd.CommandText = Query
        Return oCmd.ExecuteNonQuery()
    End Function

    Public Sub IniciaTransacao()
        ' An external transaction is reused as it is. A local one is begun on Conn and stored in
        ' Trans.
        If Not bTExterna Then
            Trans = Conn.BeginTransaction()
        End If
    End Sub

    Public Sub CommitTransacao(Optional ByVal FinalizarExterna As Boolean = False)
        ' With an external transaction this does nothing unless FinalizarExterna is True.
        ' Afterwards Trans is Nothing and bTExterna is False, so FinalizaConnection releases the
        ' connection by default.
        If Not bTExterna Or FinalizarExterna Then
            Trans.Commit()
            Trans.Dispose()
            Trans = Nothing
            bTExterna = False
        End If
    End Sub

    Public Sub RollbackTransacao(Optional ByVal FinalizarExterna As Boolean = False)
        If Trans IsNot Nothing Then
            If Not bTExterna Or FinalizarExterna Then
                ' A SqlTransaction that has already been committed or rolled back reports a
                ' Nothing Connection. In that case Rollback is skipped, but the object is still
                ' disposed.
                If Trans.Connection IsNot Nothing Then Trans.Rollback()
                Trans.Dispose()
                Trans = Nothing
                bTExterna = False
            End If
        End If
    End Sub

    Public Function ExceptionInExclusao(ByVal ex As Exception, ByVal MetodoException As eMetodoDaException) As ApplicationException
        Return ThrowException(ex, MetodoException)
    End Function

    Public Function ExceptionInExclusao(ByVal ex As Exception, ByVal MetodoException As eMetodoDaException, ByVal Controle As String) As ApplicationException
        _Controle = Controle
        Return ThrowException(ex, MetodoException)
    End Function

    Public Function ExceptionInSalva(ByVal ex As Exception, ByVal MetodoException As eMetodoDaException, ByVal Controle As String) As ApplicationException
        _Controle = Controle
        Return ThrowException(ex, MetodoException)
    End Function

    Public Function ExceptionInSalva(ByVal ex As Exception, ByVal MetodoException As eMetodoDaException, ByVal Controle As String, ByVal Controle2 As String) As ApplicationException
        _Controle = Controle
        _Controle2 = Controle2
        Return ThrowException(ex, MetodoException)
    End Function

    Public Function ExceptionInExecuteNonQuery(ByVal ex As Exception, ByVal MetodoException As eMetodoDaException) As ApplicationException
        Return ThrowException(ex, MetodoException)
    End Function

    Public Function ExceptionInConsulta(ByVal ex As Exception, ByVal MetodoException As eMetodoDaException) As ApplicationException
        Return ThrowException(ex, MetodoException)
    End Function

    Private Function ThrowException(ByVal ex As Exception, ByVal Tipo As eMetodoDaException) As ApplicationException
        Dim oEx As ApplicationException = Nothing

        ' SQL error numbers take priority. Other exceptions, and SQL numbers not listed, fall
        ' through to a message chosen by Tipo.
        If TypeOf ex Is SqlException Then

            Select Case CType(ex, SqlException).Number

                Case DBControl.SQL_POSSUI_DEPENDENCIAS
                    '//  Código de erro 547 -- erro de dependência (Foreign Key)
                    If Me.GeneroTabela = eGenero.Masculino Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaM"),
                                                                     _Stack.Peek), ex)
                    Else
                        oEx = New ApplicationException(String.Format(ML.Valor("WErroDependenciaF"),
                                                                     _Stack.Peek), ex)
                    End If

                Case DBControl.SQL_CHAVE_DUPLICADA, DBControl.SQL_CHAVE_INDICE_DUPLICADA
                    '//  Dupla ou maior da chave primária

                    Dim sMsg As String = String.Empty

                    If Me.GeneroTabela = eGenero.Masculino Then
                        sMsg = ML.Valor("WErroJaCadastradoM")
                    Else
                        sMsg = ML.Valor("WErroJaCadastradoF")
                    End If

                    ' With both column keys set, the detail reads '<WNaoPodeHaverRepeticaoEntre
                    ' text> <Controle text>,<Controle2 text>.'; otherwise only the first column is
                    ' listed. The whole detail fills the second placeholder of the duplicate
                    ' message.
                    If Not String.IsNullOrEmpty(_Controle2) Then
                        oEx = New ApplicationException( _
                                        String.Format(sMsg, _
                                            _Stack.Peek, _
                                            String.Format("{0} {1},{2}.", _
                                                    ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor(_Controle), ML.Valor(_Controle2))), ex)
                    Else
                        oEx = New ApplicationException( _
                                        String.Format(sMsg, _
                                            _Stack.Peek, _
                                            String.Format("{0} {1}.", _
                                                    ML.Valor("WNaoPodeHaverRepeticaoEntre"), ML.Valor(_Controle))), ex)
                    End If
                    Exit Select

            End Select
        End If

        If oEx Is Nothing Then

            Select Case Tipo

                Case eMetodoDaException.Exclusao
                    If Me.GeneroTabela = eGenero.Masculino Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDo"),
                                                                     _Stack.Peek), ex)
                    Else
                        oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteRemocaoDa"),
                                                                     _Stack.Peek), ex)
                    End If

                Case eMetodoDaException.Manutencao
                    If Me.GeneroTabela = eGenero.Masculino Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDo"),
                                                                     _Stack.Peek), ex)
                    Else
                        oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteGravacaoDa"),
                                                                     _Stack.Peek), ex)
                    End If

                Case eMetodoDaException.ExecuteNonQuery
                    If Me.GeneroTabela = eGenero.Masculino Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoM"),
                                                                     _Stack.Peek), ex)
                    Else
                        oEx = New ApplicationException(String.Format(ML.Valor("WDadoAlteradoF"),
                                                                     _Stack.Peek), ex)
                    End If

                Case eMetodoDaException.UtilizarLinkServer
                    ' This message is fixed text with no placeholder, so the table name is not
                    ' used.
                    oEx = New ApplicationException(String.Format("Problemas ao executar o comando (SET XACT_ABORT ON)",
                                                                 _Stack.Peek), ex)

                Case eMetodoDaException.Consulta
                    If Me.GeneroTabela = eGenero.Masculino Then
                        oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDo"),
                                                                     _Stack.Peek), ex)
                    Else
                        oEx = New ApplicationException(String.Format(ML.Valor("WErroDuranteCargaDa"),
                                                                     _Stack.Peek), ex)
                    End If


            End Select
        End If


        ' Called without FinalizarExterna, so only a local transaction is rolled back here and an
        ' external one is left to its owner. The exception is returned rather than thrown, so
        ' callers throw it.
        RollbackTransacao()

        Return oEx
    End Function

    ''' <summary>
    ''' Returns an instance aimed at the MAT database with no transaction; its connection is
    ''' obtained when InicializaConnection runs.
    ''' </summary>
    Public Shared Function InicializaMAT() As BOOpcoes
        Dim Ret As New BOOpcoes()
        Ret.UseDB = eDatabases.MAT
        Return Ret
    End Function

#End Region

End Class
