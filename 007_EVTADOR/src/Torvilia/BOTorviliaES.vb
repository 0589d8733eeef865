' Holds one TORVILIA ES record (its own key, a hospital code, a CNES string and a nullable GUID)
' and sends loading, saving and removal to DBTorviliaES. The instance methods pass Me and an
' optional transaction object. CarregaArray is shared and returns an array instead. Salva and
' Remove check the fields they depend on first, so a missing value raises an ApplicationException
' before any DB call.
Imports EVTADOR.Torvilia

Namespace Torvilia
Public Class BOTorviliaES
    
    ''' <summary>
    ''' Protected Friend lets subclasses and any code in the same assembly write these fields
    ''' directly, without going through the property setters.
    ''' </summary>
    Protected Friend _CodTorviliaES As Integer?
    Protected Friend _CodHospital As Integer?
    Protected Friend _Cnes As String
    Protected Friend _IdESPortaEntrada As Guid?

#Region " Métodos Construtores "
    Public Sub New()
    End Sub

#End Region

#Region " Métodos Auxiliares "

    Public Property Cnes() As String
        Get
            Return _Cnes
        End Get
        Set(ByVal Value As String)
            _Cnes = Value
        End Set
    End Property

    Public Property CodTorviliaES() As System.Nullable(Of Integer)
        Get
            Return _CodTorviliaES
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodTorviliaES = Value
        End Set
    End Property

    Public Property CodHospital() As System.Nullable(Of Integer)
        Get
            Return _CodHospital
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodHospital = Value
        End Set
    End Property

    Public Property IdESPortaEntrada() As System.Nullable(Of Guid)
        Get
            Return _IdESPortaEntrada
        End Get
        Set(ByVal Value As System.Nullable(Of Guid))
            _IdESPortaEntrada = Value
        End Set
    End Property

    ''' <summary>
    ''' Cnes is reset to String.Empty rather than Nothing, and Salva rejects both, because its test
    ''' is IsNullOrWhiteSpace.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodTorviliaES = Nothing
        _CodHospital = Nothing
        _Cnes = String.Empty
        _IdESPortaEntrada = Nothing

    End Sub

#End Region

#Region " Métodos de Carga "


    Public Function Carrega(ByVal CodTorviliaES As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTorviliaES.Carrega(Me, CodTorviliaES, Trans)
    End Function
    Public Function CarregaAK1(ByVal CodHospital As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTorviliaES.CarregaAK1(Me, CodHospital, Trans)
    End Function
    ''' <summary>
    ''' Both the CNES string and the optional GUID are forwarded unchanged, and the Boolean comes
    ''' straight from DBTorviliaES.CarregaAK2.
    ''' </summary>
    Public Function CarregaAK2(ByVal Cnes As String, ByVal IdEsLocal As Guid?, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTorviliaES.CarregaAK2(Me, Cnes, IdEsLocal, Trans)
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaES, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTorviliaES()
        Return DBTorviliaES.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

#End Region

#Region " Metodos de Persistencia "

    ''' <summary>
    ''' The hospital code must be set, and the CNES must hold a non-blank character, so "   " fails.
    ''' Each message starts with the text TeldeRex.ML.Valor returns for that field's key.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodHospital.HasValue Then
            Throw New ApplicationException($"{TeldeRex.ML.Valor("frmTorviliaESsColCod_Hospital")}: Campo obrigatório não preenchido.")
        End If
        If String.IsNullOrWhiteSpace(_Cnes) Then
            Throw New ApplicationException($"{TeldeRex.ML.Valor("frmTorviliaESsColCNES")}: Campo obrigatório não preenchido.")
        End If
        DBTorviliaES.Salva(Me, Trans)
    End Sub
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Only the presence of a key is checked, so an object that was never saved or loaded is
        ' refused here.
        If Not _CodTorviliaES.HasValue Then
            Throw New ApplicationException($"Este {TeldeRex.ML.Valor("TabTORVILIA_ESSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBTorviliaES.Remove(Me, Trans)
    End Sub

#End Region

End Class
End Namespace
