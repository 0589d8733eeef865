' Holds one row pairing a gravity value with a complexity Guid. Loading, listing, saving and
' removing are forwarded to the shared DBTorviliaComplexidadeGravidade methods, passing the object
' itself and the optional Trans object. Salva requires both Gravidade and IdComplexidade before
' handing the object on. Remove requires the key CodTorviliaComplexidadeGravidade.
Imports TeldeRex

Namespace Torvilia
Public Class BOTorviliaComplexidadeGravidade

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Dimensionamento dos membros da classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Friend _CodTorviliaComplexidadeGravidade As Integer?
    ''' <summary>
    ''' Nullable, so Salva can tell an unset gravity from a gravity of 0. Only HasValue is checked,
    ''' so 0 or a negative number passes.
    ''' </summary>
    Protected Friend _Gravidade As Integer?
    Protected Friend _IdComplexidade As Guid?

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Propriedades Publicas da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Property IdComplexidade As Guid?
        Get
            Return _IdComplexidade
        End Get
        Set(value As Guid?)
            _IdComplexidade = value
        End Set
    End Property

    Public Property CodTorviliaComplexidadeGravidade As Integer?
        Get
            Return _CodTorviliaComplexidadeGravidade
        End Get
        Set(value As Integer?)
            _CodTorviliaComplexidadeGravidade = value
        End Set
    End Property

    Public Property Gravidade As Integer?
        Get
            Return _Gravidade
        End Get
        Set(value As Integer?)
            _Gravidade = value
        End Set
    End Property


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Métodos Protegidos da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Protected Sub ZeraObjeto()

        ' Clears all three fields to Nothing. Afterwards both Salva and Remove throw until values
        ' are set again.
        _CodTorviliaComplexidadeGravidade = Nothing
        _Gravidade = Nothing
        _IdComplexidade = Nothing

    End Sub

    Public Function Carrega(CodTorviliaComplexidadeGravidade As Integer, Optional Trans As Object = Nothing) As Boolean
        Return DBTorviliaComplexidadeGravidade.Carrega(Me, CodTorviliaComplexidadeGravidade, Trans)
    End Function

    ''' <summary>
    ''' Alternate lookup by Gravidade. It takes a plain Integer rather than the nullable type the
    ''' property uses.
    ''' </summary>
    Public Function CarregaAK1(Gravidade As Integer, Optional Trans As Object = Nothing) As Boolean
        Return DBTorviliaComplexidadeGravidade.CarregaAK1(Me, Gravidade, Trans)
    End Function
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Definição de Métodos Publicos da Classe
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Shared Function CarregaArray(Filtro As FiltroTorviliaComplexidadeGravidade, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOTorviliaComplexidadeGravidade()
        ' Forwards the filter, nMaxReg (default 0) and Trans untouched and returns whatever array
        ' comes back.
        Return DBTorviliaComplexidadeGravidade.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(Optional Trans As Object = Nothing)
        ' Gravidade is checked before IdComplexidade, so when both are missing only the gravity
        ' label appears in the message.
        If Not _Gravidade.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaComplexidadeGravidadesColGravidade")))
        If Not _IdComplexidade.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaComplexidadeGravidadesColId_Complexidade")))
        DBTorviliaComplexidadeGravidade.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional Trans As Object = Nothing)
        ' Throws before any database call when the key is Nothing.
        If Not _CodTorviliaComplexidadeGravidade.HasValue Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabTORVILIA_COMPLEXIDADES_GRAVIDADESSingular")))
        DBTorviliaComplexidadeGravidade.Remove(Me, Trans)
    End Sub

End Class
End Namespace
