' Base type for every report in this program: it holds the report's name and code, chart settings,
' aggregation mode, the list of enabled filters and the list of tab pages. Derived constructors
' call this constructor, then append to MeusFiltros and MinhasTabPage, and each Filtrar property
' answers by testing membership in that list. TipoClienteRelatorio decides whether a report works
' by client type or by CID, and that choice also selects the name NomeDoControle returns.
' VerificaTipoSocorroCID resolves the same choice from a stored parameter, picking the parameter
' by decision type.
Imports SAPHPBO
Imports System.Linq
Imports System.Windows.Forms.DataVisualization.Charting

Public MustInherit Class Relatorio

    ''' <summary>
    ''' Sets only Nome and Tipo. Relatorio210, 221 and 410 assign Nome again after this call, so the
    ''' name they pass through is replaced.
    ''' </summary>
    Public Sub New(nome As String, cod As Integer)
        Me.Nome = nome
        Me.Tipo = cod
    End Sub
#Region "variaveis"
    'Variaveis Publicas
    Protected WithEvents Worker As New System.ComponentModel.BackgroundWorker
    Public sFiltroServicos As String = ""

    'Variaveis Privadas
    Private _nomeControleCID As String = "CID"
    Private _nomeControlePadrao As String = "Tipos de Socorro"
    ''' <summary>
    ''' Defaults that CampoAgragador and CampoValor return until a caller assigns other names.
    ''' </summary>
    Private _CampoAgragador As String = "Descrição"
    Private _CampoValor As String = "Valor"

    Private _nome As String
    Private _tipo As Integer
    ''' <summary>
    ''' A report shows its chart unless MostraGrafico is set to False, and its aggregation stays
    ''' TOTAL unless TipoAgregacao is changed.
    ''' </summary>
    Private _MostraGrafico As Boolean = True
    Private _tipoAgregacao As Agregacoes = Agregacoes.TOTAL

    ''' <summary>
    ''' _TipoDecisao starts at Nenhuma. _TipoSocorroCID starts empty, and the TipoSocorroCID getter
    ''' tests it before it turns to the parameter lookup.
    ''' </summary>
    Private _TipoDecisao As eTipoDecisaoSaphReports = eTipoDecisaoSaphReports.Nenhuma
    Private _TipoSocorroCID As TipoClientesRelatorio? = Nothing

    ''' <summary>
    ''' The default of TipoSocorro makes NomeDoControle return the default control name, and it also
    ''' lets FiltrarTiposSocorro be True.
    ''' </summary>
    Private _tipoClienteRelatorio As TipoClientesRelatorio = TipoClientesRelatorio.TipoSocorro
    Private _ConsultaPorFiltroTipoEquipe As Boolean

#End Region

#Region "Properties"

    Public Property TipoClientes As Object
    ''' <summary>
    ''' Nivel and Profundidade both start at 0, and HasInnerData compares them.
    ''' </summary>
    Public Property Nivel As Integer = 0
    Public Property DisplayName As String
    Public Property Profundidade As Integer = 0

    Public Property Grafico As New Grafico

    ''' <summary>
    ''' The filters this report enables. The Filtrar properties only test membership, so the order
    ''' of entries and any duplicates make no difference to them.
    ''' </summary>
    Public Property MeusFiltros As New List(Of Filtros)
    Public Property NomeAliasTabelaLigacaoouChamado As String
    Public Property ConsultaDadosOrigem As Boolean = True
    Public Property CalculaNumeroDiasSelecionados As Boolean = False
    Public Property CalculaNumeroMesesSelecionados As Boolean = False

    Public Property MinhasTabPage As New List(Of eTabPage)

    Public Property CampoAgragador As String
        Get
            Return _CampoAgragador
        End Get
        Set(value As String)
            _CampoAgragador = value
        End Set
    End Property

    Public Property CampoValor As String
        Get
            Return _CampoValor
        End Get
        Set(value As String)
            _CampoValor = value
        End Set
    End Property

    Public ReadOnly Property NomeDoControle As String
        Get
            ' IIf returns Object, which is converted to String on return. With
            ' TipoClienteRelatorio set to CID the result is "CID"; otherwise it is "Tipos de
            ' Socorro".
            Return IIf(TipoClienteRelatorio = TipoClientesRelatorio.TipoSocorro, _nomeControlePadrao, _nomeControleCID)
        End Get
    End Property

    Public Property Nome As String
        Get
            Return _nome
        End Get
        Set(ByVal value As String)
            _nome = value
        End Set
    End Property

    Public Property Tipo As Integer
        Get
            Return _tipo
        End Get
        Set(ByVal value As Integer)
            _tipo = value
        End Set
    End Property

    Public Property MostraGrafico As Boolean
        Get
            Return _MostraGrafico
        End Get
        Set(ByVal value As Boolean)
            _MostraGrafico = value
        End Set
    End Property

    Public ReadOnly Property HasInnerData() As Boolean
        Get
            ' True while the current level is below the configured depth. With Profundidade 1, a
            ' report at Nivel 0 has inner data and one at Nivel 1 does not. With both at their
            ' default of 0 the result is False.
            Return Nivel < Profundidade
        End Get
    End Property

    Public Property TipoAgregacao() As Agregacoes
        Get
            Return _tipoAgregacao
        End Get
        Set(ByVal Value As Agregacoes)
            _tipoAgregacao = Value
        End Set
    End Property

    Public Property TipoDecisao() As eTipoDecisaoSaphReports
        Get
            Return _TipoDecisao
        End Get
        Set(ByVal Value As eTipoDecisaoSaphReports)
            _TipoDecisao = Value
        End Set
    End Property

    Public ReadOnly Property TipoSocorroCID() As TipoClientesRelatorio?
        Get
            If Not _TipoSocorroCID.HasValue Then
                ' Assigning to the property's own name inside Get sets the getter's return value,
                ' here the result of the shared lookup for the current TipoDecisao. That result is
                ' not written to _TipoSocorroCID, so the lookup runs again on every read.
                TipoSocorroCID = VerificaTipoSocorroCID(Me.TipoDecisao)
            End If
        End Get
    End Property

    Public Property TipoClienteRelatorio As TipoClientesRelatorio
        Get
            Return _tipoClienteRelatorio
        End Get
        Set(value As TipoClientesRelatorio)
            _tipoClienteRelatorio = value
        End Set
    End Property

    Public ReadOnly Property FiltrarLocais As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.Local)
        End Get
    End Property

    Public ReadOnly Property FiltrarTiposSocorro As Boolean
        Get
            ' And evaluates both sides. The filter counts only when it is listed and the report
            ' works by client type, so a CID report returns False even with Filtros.TipoSocorro in
            ' MeusFiltros.
            Return MeusFiltros.Contains(Filtros.TipoSocorro) And TipoClienteRelatorio = TipoClientesRelatorio.TipoSocorro
        End Get
    End Property

    Public ReadOnly Property FiltrarSexo As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.Sexo)
        End Get
    End Property

    Public ReadOnly Property FiltrarFaixasEtarias As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.FaixaEtaria)
        End Get
    End Property
    Public ReadOnly Property FiltrarMargemConfianca As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.MargemDeConfianca)
        End Get
    End Property
    Public ReadOnly Property FiltrarFaixasDeTempo As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.FaixaDeTempo)
        End Get
    End Property
    Public ReadOnly Property FiltrarHoras As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.Horas)
        End Get
    End Property
    Public ReadOnly Property FiltrarTurnos As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.Turno)
        End Get
    End Property

    Public ReadOnly Property FiltrarHospitais As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.Hospital)
        End Get
    End Property

    Public ReadOnly Property FiltrarEquipes As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.Equipes)
        End Get
    End Property
    Public ReadOnly Property FiltrarServicos As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.Servicos)
        End Get
    End Property
    Public ReadOnly Property FiltrarDiaSemana As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.DiasdaSemana)
        End Get
    End Property

    Public ReadOnly Property FiltrarTipoEquipe() As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.TipoEquipe)
        End Get
    End Property

    ''' <summary>
    ''' A plain flag, separate from FiltrarTipoEquipe: it defaults to False and is not derived from
    ''' MeusFiltros.
    ''' </summary>
    Public Property ConsultaPorFiltroTipoEquipe As Boolean
        Get
            Return _ConsultaPorFiltroTipoEquipe
        End Get
        Set(value As Boolean)
            _ConsultaPorFiltroTipoEquipe = value
        End Set
    End Property

    Public ReadOnly Property FiltrarIntervaloDatas As Boolean
        Get
            Return MeusFiltros.Contains(Filtros.IntervaloDatas)
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Instance counterpart of the shared overload, keyed on this report's TipoDecisao. A True bit
    ''' gives TipoSocorro, a False or empty bit gives CID, and a parameter that fails to load gives
    ''' Nothing. Nenhuma matches no branch, so Resultado keeps its initial Nothing.
    ''' </summary>
    Private Function VerificaTipoSocorroCID() As TipoClientesRelatorio?

        Dim Resultado As TipoClientesRelatorio?
        Dim o As New BOParametro

        If TipoDecisao = eTipoDecisaoSaphReports.Primeira Then
            If o.CarregaAK1(eParametros.DiagPrimeiraDecisao, Nothing, Nothing) Then
                If o.ValorBit.HasValue AndAlso o.ValorBit.Value Then
                    Resultado = TipoClientesRelatorio.TipoSocorro
                Else
                    Resultado = TipoClientesRelatorio.CID
                End If
            Else
                Resultado = Nothing
            End If

        ElseIf TipoDecisao = eTipoDecisaoSaphReports.Segunda Then
            o = New BOParametro
            If o.CarregaAK1(eParametros.DiagDemaisSocorros, Nothing, Nothing) Then
                If o.ValorBit.HasValue AndAlso o.ValorBit.Value Then
                    Resultado = TipoClientesRelatorio.TipoSocorro
                Else
                    Resultado = TipoClientesRelatorio.CID
                End If
            Else
                Resultado = Nothing
            End If

        ElseIf TipoDecisao = eTipoDecisaoSaphReports.Transporte Then
            o = New BOParametro
            If o.CarregaAK1(eParametros.DiagTransportes, Nothing, Nothing) Then
                If o.ValorBit.HasValue AndAlso o.ValorBit.Value Then
                    Resultado = TipoClientesRelatorio.TipoSocorro
                Else
                    Resultado = TipoClientesRelatorio.CID
                End If
            Else
                Resultado = Nothing
            End If
        End If

        Return Resultado
    End Function

    ''' <summary>
    ''' Maps a decision type to a stored parameter: Primeira reads DiagPrimeiraDecisao, Segunda
    ''' reads DiagDemaisSocorros and Transporte reads DiagTransportes. For these three, a True bit
    ''' gives TipoSocorro, a False or empty bit gives CID, and a failed load gives Nothing.
    ''' </summary>
    Public Shared Function VerificaTipoSocorroCID(TpDecisao As eTipoDecisaoSaphReports) As TipoClientesRelatorio?

        Dim Resultado As TipoClientesRelatorio?
        Dim o As New BOParametro

        If TpDecisao = eTipoDecisaoSaphReports.Primeira Then
            If o.CarregaAK1(eParametros.DiagPrimeiraDecisao, Nothing, Nothing) Then
                If o.ValorBit.HasValue AndAlso o.ValorBit.Value Then
                    Resultado = TipoClientesRelatorio.TipoSocorro
                Else
                    Resultado = TipoClientesRelatorio.CID
                End If
            Else
                Resultado = Nothing
            End If

        ElseIf TpDecisao = eTipoDecisaoSaphReports.Segunda Then
            o = New BOParametro
            If o.CarregaAK1(eParametros.DiagDemaisSocorros, Nothing, Nothing) Then
                If o.ValorBit.HasValue AndAlso o.ValorBit.Value Then
                    Resultado = TipoClientesRelatorio.TipoSocorro
                Else
                    Resultado = TipoClientesRelatorio.CID
                End If
            Else
                Resultado = Nothing
            End If

        ElseIf TpDecisao = eTipoDecisaoSaphReports.Transporte Then
            o = New BOParametro
            If o.CarregaAK1(eParametros.DiagTransportes, Nothing, Nothing) Then
                If o.ValorBit.HasValue AndAlso o.ValorBit.Value Then
                    Resultado = TipoClientesRelatorio.TipoSocorro
                Else
                    Resultado = TipoClientesRelatorio.CID
                End If
            Else
                Resultado = Nothing
            End If
        ElseIf TpDecisao = eTipoDecisaoSaphReports.Nenhuma Then
            o = New BOParametro
            If o.CarregaAK1(eParametros.DiagDemaisSocorros, Nothing, Nothing) Then
                If o.ValorBit.HasValue AndAlso Not o.ValorBit.Value Then
                    Resultado = TipoClientesRelatorio.CID
                Else
                    Resultado = TipoClientesRelatorio.TipoSocorro
                End If
            Else
                ' The transport parameter is read only when DiagDemaisSocorros fails to load. If
                ' this load fails too, Resultado stays Nothing.
                o = New BOParametro
                If o.CarregaAK1(eParametros.DiagTransportes, Nothing, Nothing) Then
                    If o.ValorBit.HasValue AndAlso Not o.ValorBit.Value Then
                        Resultado = TipoClientesRelatorio.CID
                    Else
                        Resultado = TipoClientesRelatorio.TipoSocorro
                    End If
                End If
            End If
        End If

        Return Resultado
    End Function

    ''' <summary>
    ''' Builds a new list on each call, holding every Filtros value except LocalOpcional in enum
    ''' order, so a caller can change it without affecting other callers.
    ''' </summary>
    Public Shared Function ListaAllFiltros() As List(Of Filtros)
        Return New List(Of Filtros) From {Filtros.Sexo, _
                     Filtros.MargemDeConfianca, _
                     Filtros.FaixaEtaria, _
                     Filtros.FaixaDeTempo, _
                     Filtros.Local, _
                     Filtros.TipoSocorro, _
                     Filtros.Horas, _
                     Filtros.Turno, _
                     Filtros.Hospital, _
                     Filtros.DiasdaSemana, _
                     Filtros.Servicos, _
                     Filtros.TipoEquipe, _
                     Filtros.Equipes, _
                     Filtros.IntervaloDatas}
    End Function


    Public Enum Agregacoes
        TOTAL
        MEDIA
        NENHUMA
    End Enum

    Public Enum Filtros
        Sexo
        MargemDeConfianca
        FaixaEtaria
        FaixaDeTempo
        Local
        ''' <summary>
        ''' No Filtrar property tests this value, and ListaAllFiltros leaves it out. Only the APH
        ''' secondary and regulation constructors add it, and only for particular codes.
        ''' </summary>
        LocalOpcional
        TipoSocorro
        Horas
        Turno
        Hospital
        DiasdaSemana
        Servicos
        TipoEquipe
        Equipes
        IntervaloDatas
    End Enum


    ''' <summary>
    ''' Result type of VerificaTipoSocorroCID, and the value that chooses between the two names
    ''' NomeDoControle returns.
    ''' </summary>
    Public Enum TipoClientesRelatorio
        CID
        TipoSocorro
    End Enum

    ''' <summary>
    ''' Values that derived constructors append to MinhasTabPage; Relatorio210, 221 and 410 each add
    ''' all three.
    ''' </summary>
    Public Enum eTabPage
        Analise
        Dados
        DadosOrigem
    End Enum

End Class
