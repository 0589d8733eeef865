' Records the timing and outcome of two lookup stages, GTLoc followed by GeoAPI, so a caller can
' log what happened in each. Each stage has a start method that stamps the current time and a
' finish method that stamps the end time and derives success from the response. RegistrarExcecao
' uses whichever timestamps are already set to decide which stage an exception belongs to. For
' that to work, the start and finish methods must be called in order around each stage.
Imports System
Imports System.Data.SqlClient

Public Class ContextoLogGtLoc
#Region "Campos"
    Private _DtHrInicioGtLoc As System.Nullable(Of DateTime)
    Private _DtHrFimGtLoc As System.Nullable(Of DateTime)
    Private _SucessoGtLoc As System.Nullable(Of Boolean)
    Private _ErroGtLoc As String

    Private _DtHrInicioGeoAPI As System.Nullable(Of DateTime)
    Private _DtHrFimGeoAPI As System.Nullable(Of DateTime)
    Private _SucessoGeoAPI As System.Nullable(Of Boolean)
    Private _RetornouEnderecoGeoAPI As System.Nullable(Of Boolean)
    Private _ErroGeoAPI As String

#End Region

#Region "Propriedades"

#Region "GTLOC"

    Public Property DtHrInicioGtLoc As System.Nullable(Of DateTime)
        Get
            Return Me._DtHrInicioGtLoc
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            Me._DtHrInicioGtLoc = value
        End Set
    End Property

    Public Property DtHrFimGtLoc As System.Nullable(Of DateTime)
        Get
            Return Me._DtHrFimGtLoc
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            Me._DtHrFimGtLoc = value
        End Set
    End Property

    Public Property SucessoGtLoc As System.Nullable(Of Boolean)
        Get
            Return Me._SucessoGtLoc
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            Me._SucessoGtLoc = value
        End Set
    End Property

    Public Property ErroGtLoc As String
        Get
            Return Me._ErroGtLoc
        End Get
        Set(ByVal value As String)
            Me._ErroGtLoc = value
        End Set
    End Property

#End Region

#Region "GEOAPI"

    Public Property DtHrInicioGeoAPI As System.Nullable(Of DateTime)
        Get
            Return Me._DtHrInicioGeoAPI
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            Me._DtHrInicioGeoAPI = value
        End Set
    End Property

    Public Property DtHrFimGeoAPI As System.Nullable(Of DateTime)
        Get
            Return Me._DtHrFimGeoAPI
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            Me._DtHrFimGeoAPI = value
        End Set
    End Property

    Public Property SucessoGeoAPI As System.Nullable(Of Boolean)
        Get
            Return Me._SucessoGeoAPI
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            Me._SucessoGeoAPI = value
        End Set
    End Property

    Public Property RetornouEnderecoGeoAPI As System.Nullable(Of Boolean)
        Get
            Return Me._RetornouEnderecoGeoAPI
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            Me._RetornouEnderecoGeoAPI = value
        End Set
    End Property

    Public Property ErroGeoAPI As String
        Get
            Return Me._ErroGeoAPI
        End Get
        Set(ByVal value As String)
            Me._ErroGeoAPI = value
        End Set
    End Property

#End Region

#End Region

#Region "Métodos"

#Region "GTLOC"

    Public Sub IniciarGtLoc()
        Me.DtHrInicioGtLoc = DateTime.Now
    End Sub

    ''' <summary>
    ''' A response counts as a success only when its Erro is Nothing, and Erro is copied either way.
    ''' A Nothing response is a failure with a fixed message.
    ''' </summary>
    Public Sub FinalizarGtLoc(resposta As GtLocResposta)

        Me.DtHrFimGtLoc = DateTime.Now
        If resposta IsNot Nothing Then
            Me.SucessoGtLoc = resposta.Erro Is Nothing
            Me.ErroGtLoc = resposta.Erro
        Else
            Me.SucessoGtLoc = False
            Me.ErroGtLoc = "Resposta GTLoc é Nothing"
        End If
    End Sub

#End Region

#Region "GEOAPI"

    Public Sub IniciarGeoAPI()
        Me.DtHrInicioGeoAPI = DateTime.Now()
    End Sub

    ''' <summary>
    ''' Any non-Nothing response counts as a success, even without an address.
    ''' RetornouEnderecoGeoAPI separately records whether Logradouro has text, and ErroGeoAPI is set
    ''' only on failure.
    ''' </summary>
    Public Sub FinalizarGeoAPI(endereco As GeocoderRespostaReversa)
        Me.DtHrFimGeoAPI = DateTime.Now()

        If endereco IsNot Nothing Then
            Me.SucessoGeoAPI = True
            Me.RetornouEnderecoGeoAPI = Not String.IsNullOrEmpty(endereco.Logradouro)
        Else
            Me.SucessoGeoAPI = False
            Me.ErroGeoAPI = "GeoAPI retornou Nothing"
        End If
    End Sub

#End Region

#End Region

#Region "Métodos Excessão"

    Public Sub RegistrarExcecao(ex As Exception)

        ' If GeoAPI started but has no end, the exception is charged to GeoAPI. If GeoAPI already
        ' finished, nothing is recorded. Otherwise GTLoc is charged: its end is stamped only if it
        ' started and is still open, and its error and success flag are always overwritten.
        If Me.DtHrInicioGeoAPI.HasValue Then
            If Not Me.DtHrFimGeoAPI.HasValue Then
                'Exceção ocorreu dentro do bloco da GeoAPI
                Me.DtHrFimGeoAPI = DateTime.Now()
                Me.ErroGeoAPI = ex.Message
                Me.SucessoGeoAPI = False
            End If

        ElseIf Not Me.DtHrInicioGeoAPI.HasValue Then
            'Se não tem inicio na GeoAPI, então exeção ocorreu dentro no bloco do GTLoc
            If Me.DtHrInicioGtLoc.HasValue Then
                If Not Me.DtHrFimGtLoc.HasValue Then
                    Me.DtHrFimGtLoc = DateTime.Now()
                End If
            End If

            ' For example, an exception after FinalizarGtLoc succeeded but before IniciarGeoAPI
            ' changes SucessoGtLoc from True to False and replaces ErroGtLoc with the exception
            ' message.
            Me.ErroGtLoc = ex.Message
            Me.SucessoGtLoc = False
        End If
    End Sub

#End Region


End Class
