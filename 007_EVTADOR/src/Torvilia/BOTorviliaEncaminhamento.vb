' Holds one referral record for a patient and a decision, with timestamps, an error count and a
' message. Loading, listing, saving and removing are forwarded to the shared
' DBTorviliaEncaminhamento methods along with the optional Trans object. Unlike its sibling
' classes, it also carries a database selector, CurrentDB, which defaults to eDatabases.Producao,
' and CarregaArray takes its own UseDB argument. Before handing the object on, Salva checks five
' required fields and that at most one target Guid is set. Remove needs the key.
Imports TeldeRex

Namespace Torvilia
Public Class BOTorviliaEncaminhamento

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Dimensionamento dos membros da classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    ''' <summary>
    ''' Public field rather than a property, so callers read and set it directly. It starts as
    ''' False.
    ''' </summary>
    Public SaveAs As Boolean = False

    ''' <summary>
    ''' Salva requires this field along with CodDecisao, CodPaciente, Erros and HorarioRegistro. The
    ''' other data fields may stay Nothing.
    ''' </summary>
    Protected Friend _Acao As Integer?
    ''' <summary>
    ''' Plain String, so Nothing means unset. The Cnes setter caps its length at 7.
    ''' </summary>
    Protected Friend _Cnes As String
    Protected Friend _CodTorviliaEncaminhamento As Integer?
    Protected Friend _CodDecisao As Integer?
    Protected Friend _CodHospital As Integer?
    Protected Friend _CodPaciente As Integer?
    ''' <summary>
    ''' Required by Salva, so a record with no errors must hold 0, not Nothing.
    ''' </summary>
    Protected Friend _Erros As Integer?
    Protected Friend _HorarioRegistro As DateTime?
    ''' <summary>
    ''' Not required by Salva, unlike HorarioRegistro.
    ''' </summary>
    Protected Friend _HorarioSincronismo As DateTime?
    Protected Friend _IdEspecialidade As Guid?
    Protected Friend _IdHabilitacao As Guid?
    Protected Friend _IdHabilitacaoGrupo As Guid?
    Protected Friend _IdEncaminhamento As Guid?
    ''' <summary>
    ''' Free text with no length check, unlike Cnes.
    ''' </summary>
    Protected Friend _Mensagem As String


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Propriedades Publicas da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Property CurrentDB As eDatabases
        Get
            ' CurrentDB reads and writes _DefaultDB. The names differ, but it is the same value,
            ' starting at eDatabases.Producao.
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property Acao As Integer?
        Get
            Return _Acao
        End Get
        Set(value As Integer?)
            _Acao = value
        End Set
    End Property

    Public Overloads Property Cnes As String
        Get
            Return _Cnes
        End Get
        Set(value As String)
            ' Nothing and strings of up to 7 characters are accepted. For example, "1234567"
            ' passes, while an 8-character value throws before the assignment, so _Cnes keeps its
            ' previous value.
            If value IsNot Nothing AndAlso value.Length > 7 Then
                Throw New ApplicationException(String.Format("CNES só pode aceitar valores de até 7 caracteres. O valor '{0}' não é válido.", value))
            End If
            _Cnes = value
        End Set
    End Property

    Public Property CodTorviliaEncaminhamento As Integer?
        Get
            Return _CodTorviliaEncaminhamento
        End Get
        Set(value As Integer?)
            _CodTorviliaEncaminhamento = value
        End Set
    End Property

    Public Property CodDecisao As Integer?
        Get
            Return _CodDecisao
        End Get
        Set(value As Integer?)
            _CodDecisao = value
        End Set
    End Property

    Public Property CodHospital As Integer?
        Get
            Return _CodHospital
        End Get
        Set(value As Integer?)
            _CodHospital = value
        End Set
    End Property

    Public Property CodPaciente As Integer?
        Get
            Return _CodPaciente
        End Get
        Set(value As Integer?)
            _CodPaciente = value
        End Set
    End Property

    Public Property Erros As Integer?
        Get
            Return _Erros
        End Get
        Set(value As Integer?)
            _Erros = value
        End Set
    End Property

    Public Property HorarioRegistro As DateTime?
        Get
            Return _HorarioRegistro
        End Get
        Set(value As DateTime?)
            _HorarioRegistro = value
        End Set
    End Property

    Public Property HorarioSincronismo As DateTime?
        Get
            Return _HorarioSincronismo
        End Get
        Set(value As DateTime?)
            _HorarioSincronismo = value
        End Set
    End Property

    Public Property IdEspecialidade As Guid?
        Get
            Return _IdEspecialidade
        End Get
        Set(value As Guid?)
            _IdEspecialidade = value
        End Set
    End Property

    Public Property IdHabilitacao As Guid?
        Get
            Return _IdHabilitacao
        End Get
        Set(value As Guid?)
            _IdHabilitacao = value
        End Set
    End Property

    Public Property IdHabilitacaoGrupo As Guid?
        Get
            Return _IdHabilitacaoGrupo
        End Get
        Set(value As Guid?)
            _IdHabilitacaoGrupo = value
        End Set
    End Property

    Public Property IdEncaminhamento As Guid?
        Get
            Return _IdEncaminhamento
        End Get
        Set(value As Guid?)
            _IdEncaminhamento = value
        End Set
    End Property

    Public Property Mensagem As String
        Get
            Return _Mensagem
        End Get
        Set(value As String)
            _Mensagem = value
        End Set
    End Property


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Métodos Protegidos da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Protected Sub ZeraObjeto()

        ' Resets every data field but leaves _DefaultDB and SaveAs untouched, so the chosen
        ' database survives a reset.
        _Acao = Nothing
        _Cnes = Nothing
        _CodTorviliaEncaminhamento = Nothing
        _CodDecisao = Nothing
        _CodHospital = Nothing
        _CodPaciente = Nothing
        _Erros = Nothing
        _HorarioRegistro = Nothing
        _HorarioSincronismo = Nothing
        _IdEspecialidade = Nothing
        _IdHabilitacao = Nothing
        _IdHabilitacaoGrupo = Nothing
        _IdEncaminhamento = Nothing
        _Mensagem = Nothing

    End Sub

    Public Function Carrega(CodTorviliaEncaminhamento As Integer, Optional Trans As Object = Nothing) As Boolean
        ' Instance loads take no database argument. Only CarregaArray accepts UseDB.
        Return DBTorviliaEncaminhamento.Carrega(Me, CodTorviliaEncaminhamento, Trans)
    End Function

    Public Function CarregaAK1(CodPaciente As String, Optional Trans As Object = Nothing) As Boolean
        ' Alternate lookup by CodPaciente. It is given as a String, although the stored
        ' CodPaciente is Integer?.
        Return DBTorviliaEncaminhamento.CarregaAK1(Me, CodPaciente, Trans)
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Métodos Publicos da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Shared Function CarregaArray(Filtro As FiltroTorviliaEncaminhamento, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As BOTorviliaEncaminhamento()
        ' UseDB defaults to eDatabases.Producao, the same as _DefaultDB's initial value. It is
        ' passed on together with the filter, nMaxReg and Trans.
        Return DBTorviliaEncaminhamento.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Sub Salva(Optional Trans As Object = Nothing)
        ' The five required fields are checked one by one in this order. The first missing one
        ' ends Salva, and its label from ML.Valor appears in the message.
        If Not _CodDecisao.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaEncaminhamentoColCod_Decisao")))
        If Not _CodPaciente.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaEncaminhamentoColCod_Paciente")))
        If Not _Acao.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaEncaminhamentoColAcao")))
        If Not _Erros.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaEncaminhamentoColErros")))
        ' The caller must set HorarioRegistro, because Salva does not fill it in.
        If Not _HorarioRegistro.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaEncaminhamentoColHorario_Registro")))

        ' At most one may be set, unlike BOTorviliaCid10 and BOTorviliaTipoSocorro, which need
        ' exactly one. For example, none set gives 0 and passes, while especialidade plus grupo
        ' gives 1+0+1 = 2 and throws.
        If IIf(_IdEspecialidade.HasValue, 1, 0) + IIf(_IdHabilitacao.HasValue, 1, 0) + IIf(_IdHabilitacaoGrupo.HasValue, 1, 0) > 1 Then Throw New ApplicationException("É necessário que exista apenas ou uma especialidade, ou uma habilitação ou um grupo de habilitação informado.")

        ' Runs only after all six checks pass.
        DBTorviliaEncaminhamento.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional Trans As Object = Nothing)
        ' Removal requires the key, so a referral whose key is Nothing throws here.
        If Not _CodTorviliaEncaminhamento.HasValue Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabTORVILIA_ENCAMINHAMENTOSSingular")))
        DBTorviliaEncaminhamento.Remove(Me, Trans)
    End Sub

End Class
End Namespace
