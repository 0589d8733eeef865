' Holds one row of a query for calls and their billing data, with call, patient and
' payment-responsible fields kept as separate properties. The shared Consulta returns an array of
' these rows by passing the filter, row limit and database straight to
' DBChamadosGeracaoBoletos.Consulta, which builds and fills them. Apart from that call, the class
' holds no logic: each property only stores and returns its backing field.
Imports SAPHPBO.Enumeradores
Imports SAPHPBO.Constantes.Bases

Public Class BOChamadosGeracaoBoletos
    
    ''' <summary>
    ''' A shared text constant, reachable from any caller as BOChamadosGeracaoBoletos.BOLETO_GERADO
    ''' without an instance.
    ''' </summary>
    Public Const BOLETO_GERADO As String = "Boleto Gerado"

    
    ''' <summary>
    ''' Properties whose names begin with Chamado_ carry data of the call, Paciente_ of the patient,
    ''' and Faturamento_ of the billing request and its responsible party.
    ''' </summary>
    Private _Chamado_Cod_Chamado As Integer
    Public Property Chamado_Cod_Chamado() As Integer
        Get
            Return _Chamado_Cod_Chamado
        End Get
        Set(ByVal Value As Integer)
            _Chamado_Cod_Chamado = Value
        End Set
    End Property
    
    ''' <summary>
    ''' A Date value, so an unset row reads as Date.MinValue rather than Nothing.
    ''' </summary>
    Private _Chamado_Hora_Inicio As Date
    Public Property Chamado_Hora_Inicio() As Date
        Get
            Return _Chamado_Hora_Inicio
        End Get
        Set(ByVal Value As Date)
            _Chamado_Hora_Inicio = Value
        End Set
    End Property
    
    Private _Paciente_NomePaciente As String
    Public Property Paciente_NomePaciente() As String
        Get
            Return _Paciente_NomePaciente
        End Get
        Set(ByVal Value As String)
            _Paciente_NomePaciente = Value
        End Set
    End Property
    
    Private _Paciente_Tipo_Cliente As String
    Public Property Paciente_Tipo_Cliente() As String
        Get
            Return _Paciente_Tipo_Cliente
        End Get
        Set(ByVal Value As String)
            _Paciente_Tipo_Cliente = Value
        End Set
    End Property
    
    Private _Faturamento_NumeroSolicitacao As String
    Public Property Faturamento_NumeroSolicitacao() As String
        Get
            Return _Faturamento_NumeroSolicitacao
        End Get
        Set(ByVal Value As String)
            _Faturamento_NumeroSolicitacao = Value
        End Set
    End Property
    
    Private _Faturamento_NomeResPgto As String
    Public Property Faturamento_NomeResPgto() As String
        Get
            Return _Faturamento_NomeResPgto
        End Get
        Set(ByVal Value As String)
            _Faturamento_NomeResPgto = Value
        End Set
    End Property
    
    Private _Faturamento_CpfResp As String
    Public Property Faturamento_CpfResp() As String
        Get
            Return _Faturamento_CpfResp
        End Get
        Set(ByVal Value As String)
            _Faturamento_CpfResp = Value
        End Set
    End Property
    
    Private _Faturamento_EndResp As String
    Public Property Faturamento_EndResp() As String
        Get
            Return _Faturamento_EndResp
        End Get
        Set(ByVal Value As String)
            _Faturamento_EndResp = Value
        End Set
    End Property
    
    Private _Faturamento_CidadeResp As String
    Public Property Faturamento_CidadeResp() As String
        Get
            Return _Faturamento_CidadeResp
        End Get
        Set(ByVal Value As String)
            _Faturamento_CidadeResp = Value
        End Set
    End Property
    
    Private _Faturamento_UfResp As String
    Public Property Faturamento_UfResp() As String
        Get
            Return _Faturamento_UfResp
        End Get
        Set(ByVal Value As String)
            _Faturamento_UfResp = Value
        End Set
    End Property
    
    Private _Faturamento_Email_Resp As String
    Public Property Faturamento_Email_Resp() As String
        Get
            Return _Faturamento_Email_Resp
        End Get
        Set(ByVal Value As String)
            _Faturamento_Email_Resp = Value
        End Set
    End Property
    
    Private _Faturamento_ContatoResp As String
    Public Property Faturamento_ContatoResp() As String
        Get
            Return _Faturamento_ContatoResp
        End Get
        Set(ByVal Value As String)
            _Faturamento_ContatoResp = Value
        End Set
    End Property
    
    Private _Faturamento_IeResp As String
    Public Property Faturamento_IeResp() As String
        Get
            Return _Faturamento_IeResp
        End Get
        Set(ByVal Value As String)
            _Faturamento_IeResp = Value
        End Set
    End Property
    
    Private _Faturamento_Telefone_Resp As String
    Public Property Faturamento_Telefone_Resp() As String
        Get
            Return _Faturamento_Telefone_Resp
        End Get
        Set(ByVal Value As String)
            _Faturamento_Telefone_Resp = Value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so Nothing means no value was given, which stays distinct from a paid amount of
    ''' zero.
    ''' </summary>
    Private _Faturamento_ValorPagoAto As Nullable(Of Decimal)
    Public Property Faturamento_ValorPagoAto() As Nullable(Of Decimal)
        Get
            Return _Faturamento_ValorPagoAto
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            _Faturamento_ValorPagoAto = Value
        End Set
    End Property


    ''' <summary>
    ''' nMaxReg defaults to 0 and database to Producao, and both are forwarded unchanged, so their
    ''' meaning is set entirely by DBChamadosGeracaoBoletos.Consulta.
    ''' </summary>
    Public Shared Function Consulta(
                        ByVal Filtro As FiltroChamadosGeracaoBoletos, 
                        Optional ByVal nMaxReg As Integer = 0, 
                        Optional ByVal database As eDatabases = eDatabases.Producao
                    ) As BOChamadosGeracaoBoletos()
        Return DBChamadosGeracaoBoletos.Consulta(Filtro, nMaxReg, database)
    End Function


End Class
