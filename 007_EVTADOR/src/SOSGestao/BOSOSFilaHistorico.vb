' Holds one history record with Fila, Intervalo, Datahora and Media values and hands loading,
' listing, saving and removal to DBSOSFilaHistorico. The optional Trans object is passed through
' unchanged. The shared methods return data without needing an instance, while Carrega, Salva and
' Remove act on the current object. Salva checks the required fields before anything reaches the
' data layer.
Imports System


Namespace SOSGestao
<Serializable()> _
Public Class BOSOSFilaHistorico

    ''' <summary>
    ''' Set to eDatabases.TEL by the constructor and exposed through CurrentDB. ZeraObjeto does not
    ''' change it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases

    ''' <summary>
    ''' Protected Friend lets other classes in the same assembly, and derived classes, read and
    ''' write these backing fields directly without going through the properties.
    ''' </summary>
    Protected Friend _CodSosFilaHistorico As Integer?
    Protected Friend _Fila As Integer?
    Protected Friend _Intervalo As Integer?
    Protected Friend _Datahora As DateTime?
    Protected Friend _Media As Decimal?

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    Public Property CodSosFilaHistorico() As Integer?
        Get
            Return _CodSosFilaHistorico
        End Get
        Set(ByVal Value As Integer?)
            _CodSosFilaHistorico = Value
        End Set
    End Property
    Public Property Fila() As Integer?
        Get
            Return _Fila
        End Get
        Set(ByVal Value As Integer?)
            _Fila = Value
        End Set
    End Property
    Public Property Intervalo() As Integer?
        Get
            Return _Intervalo
        End Get
        Set(ByVal Value As Integer?)
            _Intervalo = Value
        End Set
    End Property
    Public Property Datahora() As DateTime?
        Get
            Return _Datahora
        End Get
        Set(ByVal Value As DateTime?)
            _Datahora = Value
        End Set
    End Property
    Public Property Media() As Decimal?
        Get
            Return _Media
        End Get
        Set(ByVal Value As Decimal?)
            _Media = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets every data field back to Nothing so the instance can be reused, and keeps the selected
    ''' database.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodSosFilaHistorico = Nothing
        _Fila = Nothing
        _Intervalo = Nothing
        _Datahora = Nothing
        _Media = Nothing
    End Sub

    Sub New()
        _DefaultDB = eDatabases.TEL
    End Sub

    ''' <summary>
    ''' Fills this instance from the record with the given key. The Boolean result is whatever
    ''' DBSOSFilaHistorico.Carrega returns.
    ''' </summary>
    Public Function Carrega(ByVal CodSosFilaHistorico As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBSOSFilaHistorico.Carrega(Me, CodSosFilaHistorico, Trans)
    End Function

    Public Shared Function HorarioMaisRecente(ByVal Filtro As FiltroSOSFilaHistorico, Optional ByVal Trans As Object = Nothing) As DateTime?
        Return DBSOSFilaHistorico.HorarioMaisRecente(Filtro, Trans)
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroSOSFilaHistorico, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOSOSFilaHistorico()
        Return DBSOSFilaHistorico.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Fila, Intervalo, Datahora and Media are required and are checked in that order, so only the
    ''' first missing one is reported. CodSosFilaHistorico may be empty. For example, with Fila set
    ''' and Intervalo Nothing, the Intervalo message is thrown and nothing is written.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _Fila.HasValue Then
            Throw New ApplicationException("Fila: Campo obrigatório não preenchido.")
        End If
        If Not _Intervalo.HasValue Then
            Throw New ApplicationException("Intervalo: Campo obrigatório não preenchido.")
        End If
        If Not _Datahora.HasValue Then
            Throw New ApplicationException("Datahora: Campo obrigatório não preenchido.")
        End If
        If Not _Media.HasValue Then
            Throw New ApplicationException("Media: Campo obrigatório não preenchido.")
        End If

        DBSOSFilaHistorico.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        DBSOSFilaHistorico.Remove(Me, Trans)
    End Sub

End Class

End Namespace
