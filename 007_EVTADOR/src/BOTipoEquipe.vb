''' <summary>
''' Team type. CurrentDB tells DBTipoEquipe which database Carrega, Salva and Remove use; the
''' list methods always read Producao.
''' </summary>
Public Class BOTipoEquipe

    ''' <summary>
    ''' Each instance defaults to Producao. The value is stored only on this object and handed over
    ''' with Me.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    ''' <summary>
    ''' The five Boolean? flags treat Nothing as distinct from False, although in VB an If on
    ''' Nothing takes the False branch.
    ''' </summary>
    Protected Friend _Ambulatorial As Boolean?
    Protected Friend _Apoio As Boolean?
    Protected Friend _Ativo As Boolean?
    Protected Friend _CodTipoEquipe As Integer?
    Protected Friend _Medicalizada As Boolean?
    Protected Friend _Nome As String
    ''' <summary>
    ''' PCNES is a plain String that starts as Nothing. No format or length is checked here.
    ''' </summary>
    Protected Friend _PCNES As String
    Protected Friend _Tstamp As Integer?

#Region "Propriedades"

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    Public Property Ambulatorial() As Boolean?
        Get
            Return _Ambulatorial
        End Get
        Set(ByVal Value As Boolean?)
            _Ambulatorial = Value
        End Set
    End Property

    Public Property Apoio() As Boolean?
        Get
            Return _Apoio
        End Get
        Set(ByVal Value As Boolean?)
            _Apoio = Value
        End Set
    End Property

    Public Property Ativo() As Boolean?
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As Boolean?)
            _Ativo = Value
        End Set
    End Property

    Public Property CodTipoEquipe() As Integer?
        Get
            Return _CodTipoEquipe
        End Get
        Set(ByVal Value As Integer?)
            _CodTipoEquipe = Value
        End Set
    End Property

    Public Property Medicalizada() As Boolean?
        Get
            Return _Medicalizada
        End Get
        Set(ByVal Value As Boolean?)
            _Medicalizada = Value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            _Nome = Value
        End Set
    End Property

    Public Property PCNES() As String
        Get
            Return _PCNES
        End Get
        Set(ByVal Value As String)
            _PCNES = Value
        End Set
    End Property

    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Integer?)
            _Tstamp = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The code argument selects the row, not the CodTipoEquipe property. The Boolean result is
    ''' DBTipoEquipe.Carrega's own.
    ''' </summary>
    Public Function Carrega(ByVal CodTipoEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTipoEquipe.Carrega(Me, CodTipoEquipe, Trans)
    End Function

    ''' <summary>
    ''' BOTipoCliente.CarregaArray takes a UseDB parameter, but this method has none, so the caller
    ''' cannot pick a database for the list. nMaxReg defaults to 0 and is passed on unchanged.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTipoEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTipoEquipe()
        Return DBTipoEquipe.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Me is passed, so DBTipoEquipe.Salva receives the fields as they are at call time, CurrentDB
    ''' included.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        DBTipoEquipe.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Remove takes no key argument, so the row can be found only from this object's fields.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        DBTipoEquipe.Remove(Me, Trans)
    End Sub

End Class
