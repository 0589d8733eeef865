' Builds one display row from a referral result, an optional entry door, a CNES establishment and
' a hospital. The constructor computes every text value once, and the read-only properties then
' return those stored values. When a door is given, the door's last-referral and capacity times
' replace the referral's, and the door name is appended to the establishment name. Latitude and
' Longitude are parsed from the establishment on every read and are not cached. Hospital is marked
' IgnoreDataMember, so data-contract serialization leaves it out.
Imports System.Runtime.Serialization

Namespace Torvilia
Public Class LinhaExibicao

    Private _complexidade As String
    Private _faixasEtarias As String
    Private _estabelecimentoSaudeComPorta As String
    ''' <summary>
    ''' When this is Nothing, DistanciaKm gives an empty string.
    ''' </summary>
    Private _distancia As Integer?
    Private _horarioCapacidade As DateTime?
    Private _municipio As String
    Private _situacao As String
    Private _ultimoEncaminhamento As DateTime?
    Private _hospital As BOHospital
    Private _referencia As RedeAssistencial.Modelo.Referencia.V1.ReferenciaPacienteCompletoVO
    Private _habilitacao As String
    Private _es As Cnes.Modelo.V1.EstabelecimentoSaude
    Private _porta As RedeAssistencial.Modelo.Referencia.V1.ESPortaDestinoVO

    ''' <summary>
    ''' The CNES API writes the coordinates with a point, whatever the culture.
    ''' </summary>
    Public ReadOnly Property Latitude As Double
        Get
            ' This parses on every call. A text that is not a number under invariant rules throws,
            ' and Nothing throws ArgumentNullException; for example, "-23.55" gives -23.55.
            Return Double.Parse(ES.Latitude, Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property
    Public ReadOnly Property Longitude As Double
        Get
            Return Double.Parse(ES.Longitude, Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    Public ReadOnly Property Cnes As String
        Get
            ' This comes from the referral's pact detail, not from ES, so it is the same for the
            ' establishment row and for every door row of one referral.
            Return Referencia.PactuacaoDetalhe.Cnes
        End Get
    End Property

    Public ReadOnly Property Complexidade As String
        Get
            Return _complexidade
        End Get
    End Property

    Public ReadOnly Property FaixasEtarias As String
        Get
            Return _faixasEtarias
        End Get
    End Property

    Public ReadOnly Property DistanciaKm As String
        Get
            If _distancia.HasValue Then
                ' For example, a distance of 12 gives "12 Km".
                Return $"{_distancia.Value} Km"
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property EstabelecimentoSaudeComPorta As String
        Get
            Return _estabelecimentoSaudeComPorta
        End Get
    End Property

    Public ReadOnly Property Habilitacao As String
        Get
            Return _habilitacao
        End Get
    End Property
    Public ReadOnly Property HorarioCapacidade As DateTime?
        Get
            Return _horarioCapacidade
        End Get
    End Property

    Public ReadOnly Property Municipio As String
        Get
            Return _municipio
        End Get
    End Property

    Public ReadOnly Property Situacao As String
        Get
            Return _situacao
        End Get
    End Property

    Public ReadOnly Property Distancia As Integer?
        Get
            Return _distancia
        End Get
    End Property
    Public ReadOnly Property UltimoEncaminhamento As DateTime?
        Get
            Return _ultimoEncaminhamento
        End Get
    End Property

    <IgnoreDataMember>
    Public ReadOnly Property Hospital As BOHospital
        Get
            Return _hospital
        End Get

    End Property

    Public ReadOnly Property Referencia() As RedeAssistencial.Modelo.Referencia.V1.ReferenciaPacienteCompletoVO
        Get
            Return _referencia
        End Get
    End Property
    Public ReadOnly Property ES As Cnes.Modelo.V1.EstabelecimentoSaude
        Get
            Return _es
        End Get
    End Property

    Public ReadOnly Property Porta As RedeAssistencial.Modelo.Referencia.V1.ESPortaDestinoVO
        Get
            Return _porta
        End Get
    End Property

    ''' <summary>
    ''' ref and es are dereferenced here, as are ref.PactuacaoDetalhe and ref.FaixasEtarias, so none
    ''' of them may be Nothing. porta may be Nothing, which gives the establishment's own row, and
    ''' hos is only stored.
    ''' </summary>
    Public Sub New(ByVal ref As RedeAssistencial.Modelo.Referencia.V1.ReferenciaPacienteCompletoVO, ByVal porta As RedeAssistencial.Modelo.Referencia.V1.ESPortaDestinoVO, ByVal es As Cnes.Modelo.V1.EstabelecimentoSaude, ByVal hos As BOHospital)
        _es = es
        _porta = porta
        ' A row without a door takes both times from the referral. A door row takes them from the
        ' door, so rows of one referral can sort differently by capacity time.
        If _porta Is Nothing Then
            _ultimoEncaminhamento = ref.UltimoEncaminhamento
            _horarioCapacidade = ref.HorarioCapacidade
        Else
            _ultimoEncaminhamento = _porta.UltimoEncaminhamento
            _horarioCapacidade = _porta.HorarioCapacidade
        End If

        ' A missing complexity becomes an empty string rather than Nothing.
        If Not ref.Complexidade Is Nothing Then _complexidade = ref.Complexidade.Nome Else _complexidade = String.Empty

        _distancia = ref.PactuacaoDetalhe.Distancia

        _estabelecimentoSaudeComPorta = ref.NomeES
        ' For example, establishment name A and door name B give "A-B".
        If Not porta Is Nothing Then _estabelecimentoSaudeComPorta = $"{_estabelecimentoSaudeComPorta}-{porta.Nome}"

        ' The age-band names are joined with CRLF so that each one shows on its own line; an empty
        ' list gives an empty string.
        _faixasEtarias = String.Join(vbCrLf, ref.FaixasEtarias.Select(Function(x) x.Nome))
        _hospital = hos
        _municipio = es.Municipio
        _referencia = ref

        ' A missing level, or any value other than Restrito or Bloqueado, shows as "Operacional".
        Select Case ref.NivelRestricao.GetValueOrDefault(0)
            Case RedeAssistencial.Modelo.Restricao.V1.Restricao.NiveisRestricao.Restrito
                _situacao = "Restrito"
            Case RedeAssistencial.Modelo.Restricao.V1.Restricao.NiveisRestricao.Bloqueado
                _situacao = "Bloqueado"
            Case Else
                _situacao = "Operacional"
        End Select

        ' The label is chosen by priority: the qualification first, then the qualification group,
        ' then the specialty. For the first two, a non-blank Apelido wins over Descricao. When all
        ' three are Nothing, _habilitacao stays Nothing, unlike _complexidade.
        If Not ref.Habilitacao Is Nothing Then
            If Not String.IsNullOrWhiteSpace(ref.Habilitacao.Apelido) Then
                _habilitacao = ref.Habilitacao.Apelido
            Else
                _habilitacao = ref.Habilitacao.Descricao
            End If
        Else
            If Not ref.HabilitacaoGrupo Is Nothing Then
                If Not String.IsNullOrWhiteSpace(ref.HabilitacaoGrupo.Apelido) Then
                    _habilitacao = ref.HabilitacaoGrupo.Apelido
                Else
                    _habilitacao = ref.HabilitacaoGrupo.Descricao
                End If
            Else
                If Not ref.Especialidade Is Nothing Then
                    _habilitacao = ref.Especialidade.Nome
                End If
            End If
        End If

    End Sub

End Class

End Namespace
