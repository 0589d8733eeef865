' Keeps this step's IEtapaDecisao Ordem value in a private field, with a plain getter and setter
' that apply no range checks.
Imports EVTADOR.SuporteOperacoes.Eventos

Namespace SuporteOperacoes.Decisao.Etapas

    Partial Public Class EtapaAtualizaInfoEquipes
        Implements IEtapaDecisao

        Private _Ordem As Integer

        Public Property Ordem As Integer Implements IEtapaDecisao.Ordem
            Get
                Return _Ordem
            End Get
            Set(value As Integer)
                _Ordem = value
            End Set
        End Property

    End Class

End Namespace
