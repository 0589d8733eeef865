' Holds one TORVILIA procedure record: its own key, a Motivo code, the procedure text and a
' nullable EquipeMedicalizada flag. Loading, saving and removal go through DBTorviliaProcedimento.
' The instance methods pass Me and an optional transaction object, and the shared CarregaArray
' returns an array. Salva and Remove validate first, so a missing value raises an
' ApplicationException before any call reaches the DB class.
Imports EVTADOR.Torvilia

Namespace Torvilia
Public Class BOTorviliaProcedimento
    
    ''' <summary>
    ''' Protected Friend exposes these fields to subclasses and to the whole assembly, so values can
    ''' be set without the property setters.
    ''' </summary>
    Protected Friend _CodTorviliaProcedimento As Integer?
    Protected Friend _Motivo As Integer?
    Protected Friend _Procedimento As String
    Protected Friend _EquipeMedicalizada As Boolean?

#Region " Métodos Construtores "
    Public Sub New()
    End Sub

#End Region

#Region " Métodos Auxiliares "

    Public Property CodTorviliaProcedimento As Integer?
        Get
            Return _CodTorviliaProcedimento
        End Get
        Set(value As Integer?)
            _CodTorviliaProcedimento = value
        End Set
    End Property

    Public Property Procedimento As String
        Get
            Return _Procedimento
        End Get
        Set(value As String)
            _Procedimento = value
        End Set
    End Property

    Public Property Motivo As Integer?
        Get
            Return _Motivo
        End Get
        Set(value As Integer?)
            _Motivo = value
        End Set
    End Property

    Public Property EquipeMedicalizada As Boolean?
        Get
            Return _EquipeMedicalizada
        End Get
        Set(value As Boolean?)
            _EquipeMedicalizada = value
        End Set
    End Property

    ''' <summary>
    ''' _EquipeMedicalizada returns to Nothing, not False, so Salva rejects the object until that
    ''' field is set again.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodTorviliaProcedimento = Nothing
        _Motivo = Nothing
        _Procedimento = String.Empty
        _EquipeMedicalizada = Nothing

    End Sub

#End Region

#Region " Métodos de Carga "

    Public Function Carrega(ByVal CodTorviliaProcedimento As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTorviliaProcedimento.Carrega(Me, CodTorviliaProcedimento, Trans)
    End Function
    ''' <summary>
    ''' The alternate key is the pair Motivo plus EquipeMedicalizada. Both are non-nullable here, so
    ''' a lookup always names a concrete number and a concrete True or False.
    ''' </summary>
    Public Function CarregaAK1(ByVal Motivo As Integer, ByVal EquipeMedicalizada As Boolean, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTorviliaProcedimento.CarregaAK1(Me, Motivo, EquipeMedicalizada, Trans)
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaProcedimento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTorviliaProcedimento()
        Return DBTorviliaProcedimento.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

#End Region

#Region " Metodos de Persistencia "

    ''' <summary>
    ''' All three fields are required. False counts as a valid EquipeMedicalizada, because only
    ''' HasValue is tested. A procedure made only of spaces fails. The checks run in field order, so
    ''' the first missing field is the one reported.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _Motivo.HasValue Then
            Throw New ApplicationException($"{TeldeRex.ML.Valor("frmTorviliaProcedimentosColMotivo")}: Campo obrigatório não preenchido.")
        End If
        If String.IsNullOrWhiteSpace(_Procedimento) Then
            Throw New ApplicationException($"{TeldeRex.ML.Valor("frmTorviliaProcedimentosColProcedimento")}: Campo obrigatório não preenchido.")
        End If
        If Not _EquipeMedicalizada.HasValue Then
            Throw New ApplicationException($"{TeldeRex.ML.Valor("frmTorviliaProcedimentosColEquipeMedicalizada")}: Campo obrigatório não preenchido.")
        End If
        DBTorviliaProcedimento.Salva(Me, Trans)
    End Sub
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' The call is refused while no key is set, for example on a new object that has never been
        ' saved or loaded.
        If Not _CodTorviliaProcedimento.HasValue Then
            Throw New ApplicationException($"Este {TeldeRex.ML.Valor("TabTORVILIA_PROCEDIMENTOSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBTorviliaProcedimento.Remove(Me, Trans)
    End Sub

#End Region

End Class
End Namespace
