Imports EVTADOR.SAPHTelemedicina
Namespace SAPHGestao
''' <summary>
''' Objeto de negócio - SAPH_GESTAO_FILA_HISTORICO.
''' </summary>
<Serializable()> _
Public Class BOSAPHGestaoFilaHistorico

    ' Banco de dados default
    Protected Friend _DefaultDB As eDatabases = eDatabases.TEL

#Region "Atributos internos"
    ''' <summary>
    ''' CodSaphGestaoFilaHistorico is the only field Salva does not require.
    ''' </summary>
    Protected Friend _CodSaphGestaoFilaHistorico As Nullable(Of Integer)
    Protected Friend _Fila As Nullable(Of Integer)
    Protected Friend _Intervalo As Nullable(Of Integer)
    Protected Friend _Datahora As Nullable(Of Date)
    Protected Friend _Media As Nullable(Of Decimal)
#End Region

#Region "Propriedades Públicas"
    ''' <summary>
    ''' Starts as eDatabases.TEL, unlike BOSAPHGestaoAutorizacao, which starts as
    ''' eDatabases.Producao.
    ''' </summary>
    Public Property [CurrentDB]() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal valor As eDatabases)
            _DefaultDB = valor
        End Set
    End Property

    Public Property [CodSaphGestaoFilaHistorico]() As Nullable(Of Integer)
        Get
            Return _CodSaphGestaoFilaHistorico
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodSaphGestaoFilaHistorico = value
        End Set
    End Property

    Public Property [Fila]() As Nullable(Of Integer)
        Get
            Return _Fila
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Fila = value
        End Set
    End Property

    Public Property [Intervalo]() As Nullable(Of Integer)
        Get
            Return _Intervalo
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Intervalo = value
        End Set
    End Property

    Public Property [Datahora]() As Nullable(Of Date)
        Get
            Return _Datahora
        End Get
        Set(ByVal value As Nullable(Of Date))
            _Datahora = value
        End Set
    End Property

    Public Property [Media]() As Nullable(Of Decimal)
        Get
            Return _Media
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            _Media = value
        End Set
    End Property


#End Region

#Region "Construtor"
    Public Sub New()

    End Sub
#End Region

#Region "Métodos/Funções - Privados"
    ''' <summary>
    ''' After this reset every required field is Nothing, so Salva throws on Fila first.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._CodSaphGestaoFilaHistorico = Nothing
        Me._Fila = Nothing
        Me._Intervalo = Nothing
        Me._Datahora = Nothing
        Me._Media = Nothing

    End Sub

#End Region

#Region "Métodos/Funções - Públicos"

    ''' <summary>
    ''' Carrega um registro da tabela SAPH_GESTAO_FILA_HISTORICO.
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Function Carrega(ByVal CodSaphGestaoFilaHistorico As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Passes Me so the data layer fills this instance; the Boolean is returned unchanged.
        Return DBSAPHGestaoFilaHistorico.Carrega(Me, CodSaphGestaoFilaHistorico, Trans)
    End Function

    ''' <summary>
    ''' Método de leitura do horário mais recente.
    ''' </summary>
    ''' <param name="Filtro">Filtro a ser utilizado para extrair a lista do banco de dados.</param>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    ''' <remarks>Retorna o horário.</remarks>
    Public Overloads Shared Function HorarioMaisRecente(ByVal Filtro As FiltroSAPHGestaoFilaHistorico, Optional ByVal Trans As Object = Nothing) As Nullable(Of Date)
        ' Returns Nullable(Of Date), so callers must handle Nothing.
        Return DBSAPHGestaoFilaHistorico.HorarioMaisRecente(Filtro, Trans)

    End Function

    ''' <summary>
    ''' Método de carregamento de uma lista de objetos de fila historico.
    ''' </summary>
    ''' <param name="Filtro">Filtro a ser utilizado para extrair a lista do banco de dados.</param>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    ''' <remarks>Retorna uma array de objetos do tipo BOSAPHGestaoFilaHistorico.</remarks>
    Public Overloads Shared Function CarregaArray(ByVal Filtro As FiltroSAPHGestaoFilaHistorico, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOSAPHGestaoFilaHistorico()
        ' Filtro, nMaxReg and Trans are forwarded as given; the data layer decides what the
        ' default nMaxReg of 0 means.
        Return DBSAPHGestaoFilaHistorico.CarregaArray(Filtro, nMaxReg, Trans)

    End Function

    ''' <summary>
    ''' Salva o registro da tabela SAPH_GESTAO_FILA_HISTORICO.
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Valida os atributos NOT NULL
        If Not _Fila.HasValue Then
            ' Checks run in the order Fila, Intervalo, Datahora, Media and stop at the first
            ' missing one. HasValue is only False for Nothing, so a Fila of 0 or a Media of 0.0
            ' passes.
            Throw New System.ApplicationException("Fila: Campo obrigatório não preenchido.")
        End If
        If Not _Intervalo.HasValue Then
            Throw New System.ApplicationException("Intervalo: Campo obrigatório não preenchido.")
        End If
        If Not _Datahora.HasValue Then
            Throw New System.ApplicationException("Datahora: Campo obrigatório não preenchido.")
        End If
        If Not _Media.HasValue Then
            Throw New System.ApplicationException("Media: Campo obrigatório não preenchido.")
        End If
        ' Reached only when all four checks pass, so a rejected record never reaches the database.
        DBSAPHGestaoFilaHistorico.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Método de remoção de um objeto do tipo BOSAPHGestaoFilaHistorico.
    ''' </summary>
    ''' <param name="Trans">Ponteiro da transação de banco de dados utilizada.</param>
    Public Overloads Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' No field is checked before the object is handed to the data layer.
        DBSAPHGestaoFilaHistorico.Remove(Me, Trans)
    End Sub

#End Region

End Class
End Namespace
