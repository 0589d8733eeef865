' Groups plain filter holders whose public fields are set directly by callers. Most fields are
' nullable so they can stay unset. The three user-link filters at the end add a Friend EhVazio
' property that is True only when none of their three codes is set.
Namespace SAPHGestao

    ''' <summary>
    ''' Report filter. Scalar criteria are nullable, and Motivos is an array that stays Nothing
    ''' until assigned.
    ''' </summary>
    Public Class FiltroConsultaRelatorio
        Public CodServico As Integer?
        Public CodCidade As Integer?
        Public CodEquipe As Integer?
        Public CodRegiao As Integer?
        Public CodTS As Integer?
        Public EquipeMedicalizada As Boolean?
        Public Gravidade As Integer?
        ''' <summary>
        ''' GravidadeNula is a separate nullable flag kept alongside the nullable Gravidade value.
        ''' </summary>
        Public GravidadeNula As Boolean?
        Public Mes As Date?
        Public Motivos() As Integer
        Public SexoFeminino As Boolean?
    End Class

    ''' <summary>
    ''' Bulletin filter. This is the only class here with an explicit field default.
    ''' </summary>
    Public Class FiltroConsultaBoletim
        Public CodChamado As Integer?
        Public CodCidade As Integer?
        Public CodRegiao As Integer?
        Public NomePaciente As String
        Public Mes As Date?
        ''' <summary>
        ''' This field defaults to False, so a new filter does not restrict by ApenasEncerrados
        ''' unless a caller sets it.
        ''' </summary>
        Public ApenasEncerrados As Boolean = False
        Public ListaCodRegioes As List(Of Integer)
    End Class

    Public Class FiltroSAPHGestaoLog
        Public CodGestaoLog As Integer?
        Public Operacao As Integer?
        Public CodUsuario As Integer?
        Public Login As String
        Public Instalacao As String
        Public DatahoraI As Date?
        Public DatahoraF As Date?
    End Class

    Public Class FiltroSAPHGestaoAcesso
        Public CodGestaoAcesso As Integer?
        Public CodGestaoAutorizacao As Integer?
        Public CodUsuario As Integer?
        Public FCMRegistration As String
        Public Identificador As String
        Public Instalacao As String
        Public UltimoLogin As Date?
        Public UltimoLoginI As Date?
        Public UltimoLoginF As Date?
    End Class

    ''' <summary>
    ''' The four Exibir flags are non-nullable Booleans, so each one is False until it is set. The
    ''' list fields stay Nothing until they are assigned.
    ''' </summary>
    Public Class FiltroSAPHGestaoEquipe
        Public Nome As String
        Public ExibirInativas As Boolean
        Public ExibirDisponiveis As Boolean
        Public ExibirEmMissao As Boolean
        Public ExibirEmFA As Boolean
        Public ListaMotivos As List(Of eMotivo)
        Public ListaCodTipoEquipe As List(Of Integer)
        Public CodCidade As Integer?
        Public CodRegiao As Integer?
        Public CodServico As Integer?
        Public ListaCidades As List(Of Integer)
        Public ListaRegioes As List(Of Integer)
        Public ListaServicos As List(Of Integer)
    End Class

    Public Class FiltroSAPHGestaoAutorizacao
        Public CodGestaoAutorizacao As Integer?
        Public CodUsuario As Integer?
        Public CodUsuarioAutorizador As Integer?
        Public Datahora As Date?
        Public DatahoraI As Date?
        Public DatahoraF As Date?
        Public DatahoraAutorizacao As Date?
        Public DatahoraAutorizacaoI As Date?
        Public DatahoraAutorizacaoF As Date?
        Public DetalhesAutorizacao As String
        Public Instalacao As String
        Public Situacao As Integer?
    End Class

    Public Class FiltroSAPHGestaoFilaHistorico
        Public Fila As Integer?
        Public Intervalo As Integer?
        Public CodSAPHGestaoFilaHistorico As Integer?
        Public Datahora As Date?
        Public DatahoraI As Date?
        Public DatahoraF As Date?
    End Class

    Public Class FiltroSAPHGestaoUsuarioCidade
        Public CodUsuario As Integer?
        Public CodUsuarioCidade As Integer?
        Public CodCidade As Integer?

        ''' <summary>
        ''' Friend limits this check to the same assembly.
        ''' </summary>
        Friend ReadOnly Property EhVazio() As Boolean
            Get
                ' For example, setting only CodCidade to 5 makes this False, and a freshly created
                ' filter returns True.
                Return Me.CodUsuario Is Nothing AndAlso Me.CodUsuarioCidade Is Nothing AndAlso Me.CodCidade Is Nothing
            End Get
        End Property
    End Class

    Public Class FiltroSAPHGestaoUsuarioServico
        Public CodUsuario As Integer?
        Public CodUsuarioServico As Integer?
        Public CodServico As Integer?

        Friend ReadOnly Property EhVazio() As Boolean
            Get
                ' This is the same all-Nothing test as the city filter, applied to the service
                ' codes.
                Return Me.CodUsuario Is Nothing AndAlso Me.CodUsuarioServico Is Nothing AndAlso Me.CodServico Is Nothing
            End Get
        End Property
    End Class

    Public Class FiltroSAPHGestaoUsuarioRegiao
        Public CodUsuario As Integer?
        Public CodUsuarioRegiao As Integer?
        Public CodRegiao As Integer?

        Friend ReadOnly Property EhVazio() As Boolean
            Get
                ' This is the same all-Nothing test, applied to the region codes.
                Return Me.CodUsuario Is Nothing AndAlso Me.CodUsuarioRegiao Is Nothing AndAlso Me.CodRegiao Is Nothing
            End Get
        End Property
    End Class
End Namespace
