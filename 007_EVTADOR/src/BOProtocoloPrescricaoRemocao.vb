' Holds one record keyed by a nullable integer protocol-prescription code, with a nullable
' date-time and Tstamp, and routes all persistence through DBProtocoloPrescricaoRemocao.
' Single-record methods pass Me, so the data-access class works on the Protected Friend fields
' directly. Salva and Remove both require the key first. The shared RemoveAll requires at least
' one date-time member in its filter, so a bulk delete always has a date criterion.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class BOProtocoloPrescricaoRemocao
    '==============================================================================
    'Atributos para otimização
    '==============================================================================
    Protected Friend _Clone As BOProtocoloPrescricaoRemocao
    '==============================================================================
    'Atributos estruturais para o banco de dados...
    '==============================================================================
    Protected Friend _CodProtocoloPrescricao As Nullable(Of Int32)
    Protected Friend _Datahora As Nullable(Of Datetime)
    Protected Friend _Tstamp As Nullable(Of Int32)
    '==============================================================================
    'Construtores...
    '==============================================================================
    Public Sub New()

    End Sub
    '==============================================================================
    'Propriedades públicas...
    '==============================================================================
    Public Property CodProtocoloPrescricao() As Nullable(Of Int32)
        Get
            Return _CodProtocoloPrescricao
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodProtocoloPrescricao = Value
        End Set
    End Property
    Public Property Datahora() As Nullable(Of Datetime)
        Get
            Return _Datahora
        End Get
        Set(ByVal Value As Nullable(Of Datetime))
            _Datahora = Value
        End Set
    End Property
    Public Property Tstamp() As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Tstamp = Value
        End Set
    End Property
    '==============================================================================
    'Métodos públicos...
    '==============================================================================
    Protected Sub ZeraObjeto()
        _CodProtocoloPrescricao = Nothing
        _Datahora = Nothing
        _Tstamp = Nothing
        _Clone = Nothing
    End Sub

    ''' <summary>
    ''' Loads by the key passed in, not the one already held in _CodProtocoloPrescricao, and returns
    ''' the data-access Boolean as is.
    ''' </summary>
    Public Function Carrega(ByVal CodProtocoloPrescricao As Int32, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBProtocoloPrescricaoRemocao.Carrega(Me, CodProtocoloPrescricao, Opcoes)
    End Function

    ''' <summary>
    ''' The filter, options and MaxReg (default 0) are handed on untouched; the returned array comes
    ''' straight from the data-access class.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroProtocoloPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOProtocoloPrescricaoRemocao()
        Return DBProtocoloPrescricaoRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroProtocoloPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBProtocoloPrescricaoRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' The key is the only field checked before saving, so Datahora and Tstamp may still be
        ' unset.
        If Not _CodProtocoloPrescricao.HasValue Then Throw New ApplicationException("Cod Protocolo Prescricao: Campo obrigatório não preenchido.")
        DBProtocoloPrescricaoRemocao.Salva(Me, Opcoes)
    End Sub
    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Only the presence of the key is tested, so any set key, whether loaded or assigned by
        ' hand, passes on to the data-access Remove.
        If Not _CodProtocoloPrescricao.HasValue Then Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
        DBProtocoloPrescricaoRemocao.Remove(Me, Opcoes)
    End Sub

    Public Shared Sub RemoveAll(ByVal Filtro As FiltroProtocoloPrescricaoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Fails only if Datahora, DatahoraI and DatahoraF are all unset: a filter carrying just
        ' DatahoraF proceeds, an empty one throws. Filtro has to be non-Nothing, because its
        ' members are read directly.
        If (Not Filtro.Datahora.HasValue) AndAlso (Not Filtro.DatahoraI.HasValue) AndAlso (Not Filtro.DatahoraF.HasValue) Then Throw New ApplicationException("Data hora é um filtro obrigatório.")
        DBProtocoloPrescricaoRemocao.RemoveAll(Filtro, Opcoes)
    End Sub
End Class
