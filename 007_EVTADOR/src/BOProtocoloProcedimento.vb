''' <summary>
''' Procedure of a care protocol. All reads and writes go through DBProtocoloProcedimento, which
''' takes its connection and transaction from Opcoes.
''' </summary>
Public Class BOProtocoloProcedimento

    Protected Friend _CodConduta As Integer?
    Protected Friend _CodProcedimentoTipo As Integer?
    Protected Friend _CodProtocoloProcedimento As Integer?
    Protected Friend _Observacoes As String
    ''' <summary>
    ''' Stored and returned as given; no code in this class reads or changes it.
    ''' </summary>
    Protected Friend _Tstamp As Integer?

#Region "Propriedades"

    Public Property CodConduta() As Integer?
        Get
            Return _CodConduta
        End Get
        Set(ByVal Value As Integer?)
            _CodConduta = Value
        End Set
    End Property

    Public Property CodProcedimentoTipo() As Integer?
        Get
            Return _CodProcedimentoTipo
        End Get
        Set(ByVal Value As Integer?)
            _CodProcedimentoTipo = Value
        End Set
    End Property

    Public Property CodProtocoloProcedimento() As Integer?
        Get
            Return _CodProtocoloProcedimento
        End Get
        Set(ByVal Value As Integer?)
            _CodProtocoloProcedimento = Value
        End Set
    End Property

    Public Property Observacoes() As String
        Get
            Return _Observacoes
        End Get
        Set(ByVal Value As String)
            _Observacoes = Value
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
    ''' The argument hides the property of the same name. An Opcoes of Nothing is passed on as is,
    ''' and DBProtocoloProcedimento decides what that means.
    ''' </summary>
    Public Function Carrega(ByVal CodProtocoloProcedimento As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBProtocoloProcedimento.Carrega(Me, CodProtocoloProcedimento, Opcoes)
    End Function

    ''' <summary>
    ''' Opcoes comes before the row limit here, so a positional call gives Opcoes second. A MaxReg
    ''' of 0 is passed on unchanged.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroProtocoloProcedimento, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOProtocoloProcedimento()
        Return DBProtocoloProcedimento.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Passes Me with no check on any field. BOProtocoloProcedimentoRemocao.Salva, by contrast,
    ''' requires its key first.
    ''' </summary>
    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        DBProtocoloProcedimento.Salva(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' Likewise, no key check is made here before the data layer is called.
    ''' </summary>
    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        DBProtocoloProcedimento.Remove(Me, Opcoes)
    End Sub

End Class
