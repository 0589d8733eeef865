Imports System.Data.SqlClient

Public Class FiltroEquipe
    'Endereço
    Public CellPhone As String
    Public CodBase As Integer?
    Public CodBaseI As Integer?
    Public CodBaseF As Integer?
    Public CodCentral As Integer?
    Public CodCentralI As Integer?
    Public CodCentralF As Integer?
    ''' <summary>
    ''' CodBairro through CodPais are single nullable integers with no I/F variants, unlike the
    ''' neighbouring code triples.
    ''' </summary>
    Public CodBairro As Nullable(Of Integer)
    Public CodCidade As Nullable(Of Integer)
    Public CodEstado As Nullable(Of Integer)
    Public CodPais As Nullable(Of Integer)
    Public CodEquipe As Nullable(Of Integer)
    Public CodEquipeI As Nullable(Of Integer)
    Public CodEquipeF As Nullable(Of Integer)
    Public CodEvento As Nullable(Of Integer)
    Public CodEventoI As Nullable(Of Integer)
    Public CodEventoF As Nullable(Of Integer)
    Public CodTipoEquipe As Nullable(Of Integer)
    Public CodTipoEquipeI As Nullable(Of Integer)
    Public CodTipoEquipeF As Nullable(Of Integer)
    Public CodVeiculo As Nullable(Of Integer)
    Public CodVeiculoI As Nullable(Of Integer)
    Public CodVeiculoF As Nullable(Of Integer)
    Public CodEventoSelecao As Nullable(Of Integer)
    Public CodEventoSelecaoI As Nullable(Of Integer)
    Public CodEventoSelecaoF As Nullable(Of Integer)
    Public GcmRegistrationId As String
    Public FcmRegistrationId As String
    Public MissionID As Nullable(Of Integer)
    Public MissionIDI As Nullable(Of Integer)
    Public MissionIDF As Nullable(Of Integer)
    Public Nome As String
    Public Situacao As Nullable(Of Integer)
    Public SituacaoI As Nullable(Of Integer)
    Public SituacaoF As Nullable(Of Integer)

    Public URL As String

    Public DescricaoEvento As String

    Public GPSId As String
    Public GPSIP As String

    ''' <summary>
    ''' Lists appear in two forms. ListaCodCidade, ListaCodRegiao and ListaMotivos are List(Of
    ''' Integer) and stay Nothing until a list is assigned. ListaCodEquipe, ListaCodTipoEquipe and
    ''' ListaCodTipoServico are plain Strings.
    ''' </summary>
    Public ListaCodCidade As List(Of Integer)
    Public ListaCodRegiao As List(Of Integer)
    Public ListaCodEquipe As String
    Public ListaCodTipoEquipe As String
    Public ListaCodTipoServico As String

    Public ListaMotivos As List(Of Integer)

    Public Cnes As String
    Public CodRegiao As Integer?
    Public Timestamp As Nullable(Of Integer)
    Public CodPessoa As Nullable(Of Integer)
    Public CodChamado As Nullable(Of Integer)
    Public CodPaciente As Nullable(Of Integer)
    ''' <summary>
    ''' FullName and the other Boolean options below are nullable, giving three states, so setting
    ''' False is not the same as leaving them unset.
    ''' </summary>
    Public FullName As Nullable(Of Boolean)
    Public PlacaVeiculo As String
    Public EquipeResponsavel As Nullable(Of Boolean)
    Public EmQualquerMissao As Nullable(Of Boolean)
    ''' <summary>
    ''' EmMissaoChamado, EmMissaoPaciente and EmMissaoPacienteMesmoSeDisponivel are nullable
    ''' integers, unlike the nullable Boolean EmQualquerMissao above them.
    ''' </summary>
    Public EmMissaoChamado As Nullable(Of Integer)
    Public EmMissaoPaciente As Nullable(Of Integer)
    Public EmMissaoPacienteMesmoSeDisponivel As Nullable(Of Integer)
    Public UltimoEvento As Nullable(Of Integer)
    Public CodServicoApoio As Nullable(Of Integer)
    Public CodServicoApoioI As Nullable(Of Integer)
    Public CodServicoApoioF As Nullable(Of Integer)
    Public ServicosDisponiveis As String
    Public ExibirEmMissao As Nullable(Of Boolean)
    Public ExibirEmFA As Nullable(Of Boolean)
    Public ExibirDisponiveis As Nullable(Of Boolean)
    Public ExibirInativas As Nullable(Of Boolean)
    Public ExibirTipoMedicalizadasCHK1 As Nullable(Of Boolean)
    Public ExibirTipoAmbulatoriaisCHK2 As Nullable(Of Boolean)
    Public ExibirTipoApoioCHK3 As Nullable(Of Boolean)
    Public ExibirTipoBasicasCHK4 As Nullable(Of Boolean)
    ''' <summary>
    ''' NumeroHorasAvaliar is a nullable Double, so it can hold fractional values, unlike the
    ''' integer members around it.
    ''' </summary>
    Public NumeroHorasAvaliar As Nullable(Of Double)
    Public ProblemasIntegrantes As Nullable(Of Boolean)
    Public SaphMovelSistema As Nullable(Of Integer)
    Public Terceirizada As Nullable(Of Boolean)
End Class
