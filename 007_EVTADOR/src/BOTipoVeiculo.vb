' Holds a vehicle type with code, name and timestamp, checking the name length on assignment and
' delegating loads, lists, saves and removals to DBTipoVeiculo. CurrentDB defaults to Producao and
' is set by referencing objects before they load a type. Salva requires a name, and Remove
' requires a row identified by both code and timestamp.
Imports SyleNia
Imports TeldeRex
Imports SAPHHBO

<Serializable()> _
Public Class BOTipoVeiculo

    ''' <summary>
    ''' Database selector exposed through CurrentDB; BOTipoVeiculoTipoEquipe copies its own value
    ''' here before creating or loading a type.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Property CurrentDB() As eDatabases
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
        Get
            Return _DefaultDB
        End Get
    End Property

    Protected Friend _CodTipoVeiculo As Nullable(Of Int32)
    Property CodTipoVeiculo() As Nullable(Of Int32)
        Get
            Return _CodTipoVeiculo
        End Get
        Set(ByVal vData As Nullable(Of Int32))
            _CodTipoVeiculo = vData
        End Set
    End Property

    Protected Friend _Nome As String
    Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal vData As String)
            ' Names over 30 characters throw and leave _Nome unchanged.
            If vData.Length > 30 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmTiposVeiculoColNOME"), "30", vData))
            End If
            _Nome = vData
        End Set
    End Property

    Protected Friend _Tstamp As Nullable(Of Int32)
    Property Tstamp() As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get
        Set(ByVal vData As Nullable(Of Int32))
            _Tstamp = vData
        End Set
    End Property

    ''' <summary>
    ''' Sets the name to String.Empty, which Salva rejects until a real name is assigned.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodTipoVeiculo = Nothing ' Int32
        _Nome = String.Empty
        _Tstamp = Nothing ' Int32
    End Sub

    Public Function Carrega(ByVal CodTVTE As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBTipoVeiculo.Carrega(Me, CodTVTE, Trans)
    End Function

    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaAK1 = DBTipoVeiculo.CarregaAK1(Me, FiltroNome, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTipoVeiculo, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Delegates to the exception-list variant with Nothing as the exception list, forwarding
        ' the caller's UseDB.
        DBTipoVeiculo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoVeiculo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        ' This variant has no UseDB parameter and passes eDatabases.Producao regardless of
        ' CurrentDB.
        DBTipoVeiculo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroTipoVeiculo, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTipoVeiculo()
        CarregaArray = DBTipoVeiculo.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' VB treats Nothing as equal to String.Empty here, so an unset name is rejected as well.
        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTiposVeiculoColNOME")))
        End If
        DBTipoVeiculo.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Code and timestamp are both required and report the same message, so only a saved or
        ' loaded type can be removed.
        If _CodTipoVeiculo Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabTIPOS_VEICULOSSingular").ToLower))
        End If
        If _Tstamp Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabTIPOS_VEICULOSSingular").ToLower))
        End If
        DBTipoVeiculo.Remove(Me, Trans)
    End Sub

'#CUSTOM_CODE_AREA_BEGIN:BOTipoVeiculo:Implements

'#CUSTOM_CODE_AREA_END

End Class
