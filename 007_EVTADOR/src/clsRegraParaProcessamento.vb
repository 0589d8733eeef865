''' <summary>
''' Pairs a BOEscalaRegra with its numeric id and two BOEscalaRegraEntidade slots, RegraPessoa and
''' RegraFuncao, which only callers fill through the setters. The constructor stores the rule and
''' its CodEscalasRegras only when both are present; otherwise Regra stays Nothing and RegraID stays
''' 0. The properties are independent of each other, so setting Regra later does not update RegraID.
''' </summary>
Public Class clsRegraParaProcessamento
    Private _RegraID As Integer
    Private _Regra As EVTADOR.BOEscalaRegra
    Private _RegraPessoa As BOEscalaRegraEntidade
    Private _RegraFuncao As BOEscalaRegraEntidade

    Sub New(ByVal theRegra As EVTADOR.BOEscalaRegra)

        If theRegra IsNot Nothing AndAlso theRegra.CodEscalasRegras IsNot Nothing Then
            _RegraID = theRegra.CodEscalasRegras
            _Regra = theRegra
        End If

    End Sub

    Public Property Regra() As EVTADOR.BOEscalaRegra
        Get
            Return _Regra
        End Get
        Set(ByVal value As EVTADOR.BOEscalaRegra)
            _Regra = value
        End Set
    End Property
    Public Property RegraID() As Integer
        Get
            Return _RegraID
        End Get
        Set(ByVal value As Integer)
            _RegraID = value
        End Set
    End Property

    Public Property RegraPessoa() As BOEscalaRegraEntidade
        Get
            Return _RegraPessoa
        End Get
        Set(ByVal value As BOEscalaRegraEntidade)
            _RegraPessoa = value
        End Set
    End Property

    Public Property RegraFuncao() As BOEscalaRegraEntidade
        Get
            Return _RegraFuncao
        End Get
        Set(ByVal value As BOEscalaRegraEntidade)
            _RegraFuncao = value
        End Set
    End Property


End Class
