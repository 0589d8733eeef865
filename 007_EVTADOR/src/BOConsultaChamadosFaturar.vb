''' <summary>
''' Runs ConsultaChamadoFaturar by passing the filter, the options and MaxReg (default 0) straight
''' to DBConsultaChamadosFaturar, then returns that DataTable unchanged. The nested
''' BOOpcoesChamadosFaturar extends BOOpcoes with one Boolean, ExibirResponsavel, which starts as
''' False. This class only carries that setting to the data layer.
''' </summary>
Public Class BOConsultaChamadosFaturar
#Region "Metodos Estaticos"
#Region "Consulta a partir do historico dos chamados a faturar"
    Public Shared Function ConsultaChamadoFaturar(ByVal Filtro As FiltroConsultaChamadoFaturar, _
                                        ByVal Opcoes As BOOpcoesChamadosFaturar, _
                                        Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBConsultaChamadosFaturar.ConsultaChamadoFaturar(Filtro, Opcoes, MaxReg)
    End Function
#End Region
#End Region

#Region "Classes Extras"
    Public Class BOOpcoesChamadosFaturar
        Inherits BOOpcoes
#Region "Declarações"
        Private _ExibirResponsavel As Boolean
#End Region
#Region "Construtor"
        Public Sub New()
        End Sub
#End Region
#Region "Propriedades"
#Region "ExibirResponsavel"
        Public Property ExibirResponsavel() As Boolean
            Get
                Return _ExibirResponsavel
            End Get
            Set(ByVal value As Boolean)
                _ExibirResponsavel = value
            End Set
        End Property
#End Region
#End Region
    End Class
#End Region
End Class
