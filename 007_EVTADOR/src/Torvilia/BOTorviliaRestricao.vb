Namespace Torvilia
''' <summary>
''' Restriction record tied to a team and an event.
''' </summary>
Public Class BOTorviliaRestricao
#Region " Princípio de Localização de Dados "
    ''' <summary>
    ''' New instances point at the production database until CurrentDB is changed.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    ''' <summary>
    ''' Get and Set go straight to _DefaultDB with no check on the value.
    ''' </summary>
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property
    Public SaveAs As Boolean = False
#End Region
    ''' <summary>
    ''' Required by Salva, which checks it third.
    ''' </summary>
    Protected Friend _Acao As System.Nullable(Of Integer)
    ''' <summary>
    ''' Key of the stored record; Remove throws while it is Nothing.
    ''' </summary>
    Protected Friend _CodTorviliaRestricao As System.Nullable(Of Integer)
    ''' <summary>
    ''' Together with CodEvento, forms the alternate key used by CarregaAK1. Salva checks it first.
    ''' </summary>
    Protected Friend _CodEquipe As System.Nullable(Of Integer)
    Protected Friend _CodEvento As System.Nullable(Of Integer)
    ''' <summary>
    ''' Optional; Salva does not check it.
    ''' </summary>
    Protected Friend _CodEventoRemocao As System.Nullable(Of Integer)
    ''' <summary>
    ''' Required, but only its presence is checked, so 0 is accepted.
    ''' </summary>
    Protected Friend _Erros As System.Nullable(Of Integer)
    ''' <summary>
    ''' Required; Salva checks it last.
    ''' </summary>
    Protected Friend _HorarioRegistro As System.Nullable(Of Date)
    Protected Friend _HorarioSincronismo As System.Nullable(Of Date)
    ''' <summary>
    ''' Optional Guid. ZeraObjeto does not include this field in its reset.
    ''' </summary>
    Protected Friend _IdRestricao As System.Nullable(Of Guid)
    Protected Friend _Mensagem As String
#Region " Métodos Construtores "
    ''' <summary>
    ''' Field initializers still run here, so a new instance starts with CurrentDB set to Producao,
    ''' SaveAs set to False and every other field Nothing.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region
#Region " Métodos Auxiliares "
    Public Property Acao() As System.Nullable(Of Integer)
        Get
            Return _Acao
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Acao = Value
        End Set
    End Property
    Public Property CodTorviliaRestricao() As System.Nullable(Of Integer)
        Get
            Return _CodTorviliaRestricao
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodTorviliaRestricao = Value
        End Set
    End Property
    Public Property CodEquipe() As System.Nullable(Of Integer)
        Get
            Return _CodEquipe
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodEquipe = Value
        End Set
    End Property
    Public Property CodEvento() As System.Nullable(Of Integer)
        Get
            Return _CodEvento
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodEvento = Value
        End Set
    End Property
    Public Property CodEventoRemocao() As System.Nullable(Of Integer)
        Get
            Return _CodEventoRemocao
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodEventoRemocao = Value
        End Set
    End Property
    Public Property Erros() As System.Nullable(Of Integer)
        Get
            Return _Erros
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Erros = Value
        End Set
    End Property
    Public Property HorarioRegistro() As System.Nullable(Of Date)
        Get
            Return _HorarioRegistro
        End Get
        Set(ByVal Value As System.Nullable(Of Date))
            _HorarioRegistro = Value
        End Set
    End Property
    Public Property HorarioSincronismo() As System.Nullable(Of Date)
        Get
            Return _HorarioSincronismo
        End Get
        Set(ByVal Value As System.Nullable(Of Date))
            _HorarioSincronismo = Value
        End Set
    End Property
    Public Property IdRestricao() As System.Nullable(Of Guid)
        Get
            Return _IdRestricao
        End Get
        Set(ByVal Value As System.Nullable(Of Guid))
            _IdRestricao = Value
        End Set
    End Property
    Public Property Mensagem() As String
        Get
            Return _Mensagem
        End Get
        Set(ByVal Value As String)
            _Mensagem = Value
        End Set
    End Property
#End Region
#Region " Métodos Privados "
    ''' <summary>
    ''' Mensagem is reset to Nothing, not to an empty string, so code reading Mensagem must allow
    ''' Nothing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        ' Sets each listed field to Nothing. _IdRestricao, _DefaultDB and SaveAs are not in the
        ' list and keep their current values.
        _Acao = Nothing
        _CodTorviliaRestricao = Nothing
        _CodEquipe = Nothing
        _CodEvento = Nothing
        _CodEventoRemocao = Nothing
        _Erros = Nothing
        _HorarioRegistro = Nothing
        _HorarioSincronismo = Nothing
        _Mensagem = Nothing
    End Sub
#End Region
#Region " Métodos de Carga "
    ''' <summary>
    ''' Delegates to DBTorviliaRestricao with Me as the object to fill and returns its Boolean;
    ''' Trans is passed through unchanged.
    ''' </summary>
    Public Function Carrega(ByVal CodTorviliaRestricao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTorviliaRestricao.Carrega(Me, CodTorviliaRestricao, Trans)
    End Function
    ''' <summary>
    ''' Looks up by the pair CodEquipe and CodEvento.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodEquipe As Integer, ByVal CodEvento As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTorviliaRestricao.CarregaAK1(Me, CodEquipe, CodEvento, Trans)
    End Function
    ''' <summary>
    ''' Shared, so it does not read any instance's CurrentDB. The database comes only from UseDB,
    ''' which defaults to Producao whatever an object's CurrentDB holds.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaRestricao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTorviliaRestricao()
        Return DBTorviliaRestricao.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function
#End Region
#Region " Metodos de Persistencia "
    ''' <summary>
    ''' Five fields are required: CodEquipe, CodEvento, Acao, Erros and HorarioRegistro. Erros only
    ''' needs a value, so zero passes. CodEventoRemocao, HorarioSincronismo, IdRestricao and
    ''' Mensagem are optional. Checks run in this order and throw on the first missing field.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Labels come from TeldeRex.ML.Valor. If CodEquipe and Acao are both missing, only the
        ' CodEquipe message is raised.
        If Not _CodEquipe.HasValue Then Throw New ApplicationException($"{TeldeRex.ML.Valor("frmTorviliaRestricaoColCod_Paciente")}: Campo obrigatório não preenchido.")
        If Not _CodEvento.HasValue Then Throw New ApplicationException($"{TeldeRex.ML.Valor("frmTorviliaRestricaoColCod_Evento")}: Campo obrigatório não preenchido.")
        If Not _Acao.HasValue Then Throw New ApplicationException($"{TeldeRex.ML.Valor("frmTorviliaRestricaoColAcao")}: Campo obrigatório não preenchido.")
        If Not _Erros.HasValue Then Throw New ApplicationException($"{TeldeRex.ML.Valor("frmTorviliaRestricaoColErros")}: Campo obrigatório não preenchido.")
        If Not _HorarioRegistro.HasValue Then Throw New ApplicationException($"{TeldeRex.ML.Valor("frmTorviliaRestricaoColHorario_Registro")}: Campo obrigatório não preenchido.")
        ' Only reached once all five required fields hold values.
        DBTorviliaRestricao.Salva(Me, Trans)
    End Sub
    ''' <summary>
    ''' Needs the key of a saved record.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' A record built in memory and never saved has no key, so this throws before any database
        ' call.
        If Not _CodTorviliaRestricao.HasValue Then Throw New ApplicationException($"Este {TeldeRex.ML.Valor("TabTORVILIA_RESTRICOESSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
        ' Delegates removal to DBTorviliaRestricao with Me and the caller's Trans.
        DBTorviliaRestricao.Remove(Me, Trans)
    End Sub
#End Region
End Class
End Namespace
