' Holds one DispositivosSemEquipe record, keyed by a nullable code and also found by IMEI, with a
' description, a date-time and a nullable integer Tstamp. The properties store values as given,
' with no length or format checks. DBDispositivosSemEquipe performs every load, array read, save
' and delete on this instance's Protected Friend fields. Salva and Remove enforce their required
' fields before delegating.
Imports TeldeRex
Imports System.Collections.Generic
Imports SAPHPBO.Enumeradores


Public Class BODispositivosSemEquipe

#Region " Protected Vars "

    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodDispositivosSemEquipe As Nullable(Of Integer)
    Protected Friend _IMEI As String
    Protected Friend _Descricao As String
    Protected Friend _DataHora As Nullable(Of Date)
    Protected Friend _Tstamp As Nullable(Of Integer)
#End Region

#Region " Public Properties "

    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
    Public Property CodDispositivosSemEquipe As Nullable(Of Integer)
        Get
            Return _CodDispositivosSemEquipe
        End Get
        Set(value As Nullable(Of Integer))
            _CodDispositivosSemEquipe = value
        End Set
    End Property
    Public Property Descricao As String
        Get
            Return _Descricao
        End Get
        Set(value As String)
            _Descricao = value
        End Set
    End Property

    Public Property IMEI As String
        Get
            Return _IMEI
        End Get
        Set(value As String)
            _IMEI = value
        End Set
    End Property
    Public Property DataHora As Nullable(Of Date)
        Get
            Return _DataHora
        End Get
        Set(value As Nullable(Of Date))
            _DataHora = value
        End Set
    End Property
    Public Property Tstamp As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(value As Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property
#End Region

#Region " Protected Methods "

    ''' <summary>
    ''' Resets to an empty record: the strings become String.Empty rather than Nothing, and the
    ''' nullable fields lose their values.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodDispositivosSemEquipe = Nothing
        _IMEI = String.Empty
        _Descricao = String.Empty
        _DataHora = Nothing
        _Tstamp = Nothing
    End Sub

#End Region

#Region "Public Methods"


    Public Function Carrega(ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBDispositivosSemEquipe.Carrega(Me, Cod, Trans)
    End Function

    ''' <summary>
    ''' Looks the record up by IMEI instead of by code and returns DBDispositivosSemEquipe's Boolean
    ''' result.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroIMEI As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBDispositivosSemEquipe.CarregaAK1(Me, FiltroIMEI, Trans)
    End Function

    ''' <summary>
    ''' Unlike BODireitoPerfil.CarregaArray, this method has no database parameter; nMaxReg and
    ''' Trans are forwarded as given.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroDispositivosSemEquipe, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BODispositivosSemEquipe()
        Return DBDispositivosSemEquipe.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' IsNullOrEmpty rejects both a Nothing IMEI and an empty one, but an IMEI made only of
        ' spaces passes. A missing DataHora is rejected next. Both messages are built from the
        ' table's singular label.
        If String.IsNullOrEmpty(_IMEI) Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular")))
        If Not _DataHora.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular")))
        DBDispositivosSemEquipe.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Without a code there is no stored record to delete, so the call stops before it reaches
        ' DBDispositivosSemEquipe.
        If Not _CodDispositivosSemEquipe.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabDISPOSITIVOS_SEM_EQUIPESingular").ToLower))
        DBDispositivosSemEquipe.Remove(Me, Trans)
    End Sub

#End Region

End Class
