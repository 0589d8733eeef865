Imports System.Data.SqlClient


Public Class FiltroEvento
    ''' <summary>
    ''' Backing fields for UEP and EEC. Both are Nothing until a caller assigns an instance, so code
    ''' reading UEP or EEC must allow for Nothing.
    ''' </summary>
    Private _uep As UltimoEventoPaciente
    Private _eec As EventosEquipeChamado
    Public CodDecisao As Nullable(Of Integer)
    Public CodDecisaoI As Nullable(Of Integer)
    Public CodDecisaoF As Nullable(Of Integer)
    Public CodEquipe As Nullable(Of Integer)
    Public CodEquipeI As Nullable(Of Integer)
    Public CodEquipeF As Nullable(Of Integer)
    Public CodEvento As Nullable(Of Integer)
    Public CodEventoI As Nullable(Of Integer)
    Public CodEventoF As Nullable(Of Integer)
    Public CodEventoMenorQue As Nullable(Of Integer)
    Public CodUsuario As Nullable(Of Integer)
    Public CodUsuarioI As Nullable(Of Integer)
    Public CodUsuarioF As Nullable(Of Integer)
    ''' <summary>
    ''' Combustivel is a nullable Single, so it holds fractional values, unlike the integer Odometro
    ''' triple below.
    ''' </summary>
    Public Combustivel As Nullable(Of Single)
    Public CombustivelI As Nullable(Of Single)
    Public CombustivelF As Nullable(Of Single)
    Public Confirmado As Nullable(Of Date)
    Public ConfirmadoI As Nullable(Of Date)
    Public ConfirmadoF As Nullable(Of Date)
    Public Datahora As Nullable(Of Date)
    Public DatahoraI As Nullable(Of Date)
    Public DatahoraF As Nullable(Of Date)
    Public Descricao As String
    Public ErroRecebido As Nullable(Of Integer)
    Public ErroRecebidoI As Nullable(Of Integer)
    Public ErroRecebidoF As Nullable(Of Integer)
    Public Evento As Nullable(Of Integer)
    Public EventoI As Nullable(Of Integer)
    Public EventoF As Nullable(Of Integer)
    Public Odometro As Nullable(Of Integer)
    Public OdometroI As Nullable(Of Integer)
    Public OdometroF As Nullable(Of Integer)
    Public Timestamp As Nullable(Of Integer)
    Public CodChamado As Nullable(Of Integer)
    Public CodPaciente As Nullable(Of Integer)
    ''' <summary>
    ''' Its two fields are plain Integer, so a new instance starts with both at 0 and cannot mark a
    ''' value as unset the way the outer class's nullable members can.
    ''' </summary>
    Public Class UltimoEventoPaciente
        Public codpaciente As Integer
        Public codequipe As Integer
    End Class
    Public Property UEP As UltimoEventoPaciente
        Get
            Return _uep
        End Get
        Set(value As UltimoEventoPaciente)
            _uep = value
        End Set
    End Property
    ''' <summary>
    ''' Same shape as UltimoEventoPaciente: two plain Integer fields that start at 0 in a new
    ''' instance.
    ''' </summary>
    Public Class EventosEquipeChamado
        Public codchamado As Integer
        Public codequipe As Integer
    End Class
    Public Property EEC As EventosEquipeChamado
        Get
            Return _eec
        End Get
        Set(value As EventosEquipeChamado)
            _eec = value
        End Set
    End Property
    Public SituacaoEquipe As Nullable(Of Integer)
    Public UltimoEventoEquipe As Nullable(Of Integer)
    'Parametro de tela
    Public MissionID As System.Nullable(Of Integer)
    ''' <summary>
    ''' ForaDeMissao is a non-nullable Boolean with an explicit False default, so unlike
    ''' ErroRecebidoNull and the other flags it has no unset state.
    ''' </summary>
    Public ForaDeMissao As Boolean = False
    Public ErroRecebidoNull As Nullable(Of Boolean)

    ''' <summary>
    ''' sListaCodEquipe and sListaCodDecisao are Strings rather than collections, alongside the
    ''' CodEquipe and CodDecisao triples.
    ''' </summary>
    Public sListaCodEquipe As String
    Public sListaCodDecisao As String

    Public OrigemEvento As Nullable(Of Integer)

    Public MetodoEnvioSmartphone As Nullable(Of Integer)
    Public SucessoEnvioSmartphone As Nullable(Of Boolean)
    Public DatahoraBanco As Nullable(Of Date)
    Public DatahoraBancoI As Nullable(Of Date)
    Public DatahoraBancoF As Nullable(Of Date)
    Public DatahoraEnvioSmartphone As Nullable(Of Date)
    Public DatahoraEnvioSmartphoneI As Nullable(Of Date)
    Public DatahoraEnvioSmartphoneF As Nullable(Of Date)
    Public DatahoraRecebimentoSmartphone As Nullable(Of Date)
    Public DatahoraRecebimentoSmartphoneI As Nullable(Of Date)
    Public DatahoraRecebimentoSmartphoneF As Nullable(Of Date)

    Public SemEventosAtuaisDasEquipes As Nullable(Of Boolean)
    Public SemAlertas As Nullable(Of Boolean)
    Public ExisteEventoGPS As Nullable(Of Boolean)
End Class
