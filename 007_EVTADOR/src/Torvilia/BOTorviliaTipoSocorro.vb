' Holds one row linking an emergency-type code to a target. Loading, listing, saving and removing
' are forwarded to the shared DBTorviliaTipoSocorro methods with the optional Trans object. The
' three Shared list loaders pass a caller-supplied oList and one Guid straight on, without needing
' an instance. Salva checks CodTS and the target count before handing the object on, and Remove
' needs the key.
Imports TeldeRex

Namespace Torvilia
''' <summary>
''' Maps an emergency type CodTS to exactly one of a specialty, a habilitation or a habilitation
''' group, the same rule as BOTorviliaCid10.
''' </summary>
Public Class BOTorviliaTipoSocorro

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Dimensionamento dos membros da classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Friend _CodTorviliaTipoSocorro As Integer?
    ''' <summary>
    ''' Stored as Integer?, though CarregaAK1 receives it as a String named CodTs.
    ''' </summary>
    Protected Friend _CodTS As Integer?
    ''' <summary>
    ''' Salva counts how many of these three Guids have a value.
    ''' </summary>
    Protected Friend _IdEspecialidade As Guid?
    Protected Friend _IdHabilitacao As Guid?
    Protected Friend _IdHabilitacaoGrupo As Guid?

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Propriedades Publicas da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Property CodTorviliaServicoTipoSocorro As Integer?
        Get
            ' The public name CodTorviliaServicoTipoSocorro differs from this field and from
            ' Carrega's parameter name, but all refer to the key that Remove checks.
            Return _CodTorviliaTipoSocorro
        End Get
        Set(value As Integer?)
            _CodTorviliaTipoSocorro = value
        End Set
    End Property

    Public Property CodTS As Integer?
        Get
            Return _CodTS
        End Get
        Set(value As Integer?)
            _CodTS = value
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


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Métodos Protegidos da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Protected Sub ZeraObjeto()

        ' Resets all five fields, so Salva throws at the CodTS check, the first one it runs.
        _CodTorviliaTipoSocorro = Nothing
        _CodTS = Nothing
        _IdEspecialidade = Nothing
        _IdHabilitacao = Nothing
        _IdHabilitacaoGrupo = Nothing

    End Sub

    Public Function Carrega(CodTorviliaTipoSocorro As Integer, Optional Trans As Object = Nothing) As Boolean
        ' Loads by the key that the CodTorviliaServicoTipoSocorro property exposes. Returns the
        ' Boolean from DBTorviliaTipoSocorro.Carrega.
        Return DBTorviliaTipoSocorro.Carrega(Me, CodTorviliaTipoSocorro, Trans)
    End Function

    Public Function CarregaAK1(CodTs As String, Optional Trans As Object = Nothing) As Boolean
        ' Alternate lookup. The String parameter is passed on unchanged.
        Return DBTorviliaTipoSocorro.CarregaAK1(Me, CodTs, Trans)
    End Function

    Public Shared Sub CarregaListaIdEspecialidade(oList As Object, IdEspecialidade As Guid, Optional Trans As Object = Nothing)
        ' Each list loader only relays oList, the Guid and Trans, so the contents of oList are
        ' left entirely to DBTorviliaTipoSocorro.
        DBTorviliaTipoSocorro.CarregaListaIdEspecialidade(oList, IdEspecialidade, Trans)
    End Sub
    Public Shared Sub CarregaListaIdHabilitacao(oList As Object, IdHabilitacao As Guid, Optional Trans As Object = Nothing)
        DBTorviliaTipoSocorro.CarregaListaIdHabilitacao(oList, IdHabilitacao, Trans)
    End Sub
    Public Shared Sub CarregaListaIdHabilitacaoGrupo(oList As Object, IdHabilitacaoGrupo As Guid, Optional Trans As Object = Nothing)
        DBTorviliaTipoSocorro.CarregaListaIdHabilitacaoGrupo(oList, IdHabilitacaoGrupo, Trans)
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Métodos Publicos da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Shared Function CarregaArray(Filtro As FiltroTorviliaTipoSocorro, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOTorviliaTipoSocorro()
        ' Relays the filter, nMaxReg (default 0) and Trans, and returns the array unchanged.
        Return DBTorviliaTipoSocorro.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(Optional Trans As Object = Nothing)
        ' CodTS is checked first, so a record missing both CodTS and every target reports only the
        ' CodTS label.
        If Not _CodTS.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaServicoTipoSocorrosColCod_TS")))

        ' Exactly one Guid must be set. Habilitação alone gives 0+1+0 = 1 and passes. All three
        ' give 3 and throw, as does none with 0.
        If IIf(_IdEspecialidade.HasValue, 1, 0) + IIf(_IdHabilitacao.HasValue, 1, 0) + IIf(_IdHabilitacaoGrupo.HasValue, 1, 0) <> 1 Then Throw New ApplicationException("É necessário que exista ou uma especialidade, ou uma habilitação ou um grupo de haabilitação informado.")

        ' Reached only when CodTS is set and exactly one target is present.
        DBTorviliaTipoSocorro.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional Trans As Object = Nothing)
        ' Checks the field behind CodTorviliaServicoTipoSocorro. A record whose key is Nothing
        ' throws before DBTorviliaTipoSocorro.Remove runs.
        If Not _CodTorviliaTipoSocorro.HasValue Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabTORVILIA_SERVICOS_TIPOS_SOCORROSingular")))
        DBTorviliaTipoSocorro.Remove(Me, Trans)
    End Sub

End Class
End Namespace
