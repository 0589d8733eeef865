' Holds one record with a code, a name of up to 50 characters and a timestamp, and delegates every
' load, list fill, save and removal to DBEspecialidade after checking lengths and required values
' locally. A caller loads by key with Carrega or by name with CarregaAK1, edits Nome, then calls
' Salva. Remove needs both the code and the timestamp to be set.
Imports TeldeRex

Public Class BOEspecialidade
    ''' <summary>
    ''' Only the CurrentDB setter changes this. None of the instance loaders here take a database
    ''' argument.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property


    Protected Friend _CodEspecialidade As Nullable(Of Integer)
    Public Property CodEspecialidade() As Nullable(Of Integer)
        Get
            Return _CodEspecialidade
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodEspecialidade = value
        End Set
    End Property


    Protected Friend _Nome As String
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            ' Passing Nothing makes Length throw NullReferenceException. A name of exactly 50
            ' characters is still accepted.
            If value.Length > 50 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEspecialidadesColNOME"), "50", value))
            End If

            _Nome = value
        End Set
    End Property


    Protected Friend _Tstamp As Nullable(Of Integer)
    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves _DefaultDB untouched, so a reset object keeps its database choice.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodEspecialidade = Nothing
        _Nome = String.Empty
        _Tstamp = Nothing
    End Sub
    Public Function Carrega(ByVal CodEspecialidade As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEspecialidade.Carrega(Me, CodEspecialidade, Trans)
    End Function
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEspecialidade.CarregaAK1(Me, FiltroNome, Trans)
    End Function

    ''' <summary>
    ''' Forwards to the exception-list routine with Nothing, so both list fillers share one database
    ''' call.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroEspecialidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBEspecialidade.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEspecialidade, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBEspecialidade.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' This is the only shared loader in this class that forwards a database choice; the list
    ''' fillers pass none.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEspecialidade, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOEspecialidade()
        Return DBEspecialidade.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Nothing also fails this test, because VB string equality treats Nothing as empty.
        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEspecialidadesColNOME")))
        End If


        DBEspecialidade.Salva(Me, Trans)
    End Sub
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' The same message is raised for a missing code and for a missing timestamp, so the caller
        ' cannot tell which one was absent.
        If Not _CodEspecialidade.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabESPECIALIDADESSingular").ToLower))
        End If

        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabESPECIALIDADESSingular").ToLower))
        End If


        DBEspecialidade.Remove(Me, Trans)
    End Sub

End Class
