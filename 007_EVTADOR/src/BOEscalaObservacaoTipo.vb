' Holds an observation type: a code, a description of up to 1000 characters and a severity text of
' up to 100 characters. Loading, listing, saving and removal are forwarded to
' DBEscalaObservacaoTipo along with the optional transaction object. BOEscalaObservacao loads one
' of these by code through Carrega when its type is read.
Imports TeldeRex

Public Class BOEscalaObservacaoTipo
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

#Region " Declaração de Campos "


    Protected Friend _CodObservacaoTipo As Integer?

    Protected Friend _Descricao As String

    Protected Friend _Severidade As String

#End Region

#Region " Métodos estáticos "

    Public Shared Function CarregaArray(ByVal Filtro As EVTADOR.FiltroEscalaObservacaoTipo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaObservacaoTipo()
        Return DBEscalaObservacaoTipo.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

#End Region

#Region " Propriedades de Banco de Dados "

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

#End Region

#Region " Propriedades "

    Public Property CodObservacaoTipo() As Integer?
        Get
            Return _CodObservacaoTipo
        End Get
        Set(ByVal value As Integer?)
            _CodObservacaoTipo = value
        End Set
    End Property
    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            ' The check runs before assignment, so an oversized description leaves the previous
            ' value in place.
            If value.Length > 1000 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasObservacoesTiposColDESCRICAO"), "1000", value))
            End If
            _Descricao = value
        End Set
    End Property
    Public Property Severidade() As String
        Get
            Return _Severidade
        End Get
        Set(ByVal value As String)
            ' Severity has the tighter 100-character limit, and like the description it is checked
            ' before the field changes.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasObservacoesTiposColSEVERIDADE"), "100", value))
            End If
            _Severidade = value
        End Set
    End Property

#End Region

#Region " Construtores "

#End Region

#Region " Métodos de Instância "

    ''' <summary>
    ''' Resets the code to Nothing and both texts to empty strings. CurrentDB is kept.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodObservacaoTipo = Nothing
        _Descricao = String.Empty
        _Severidade = String.Empty

    End Sub

#Region " Métodos de Acesso a Dados "

    Public Function Carrega(ByVal CodObservacaoTipo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEscalaObservacaoTipo.Carrega(Me, CodObservacaoTipo, Trans)
    End Function

    ''' <summary>
    ''' Saving needs both texts but not the code. Nothing counts as empty in these VB string
    ''' comparisons.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If _Descricao = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasObservacoesTiposColDESCRICAO")))
        If _Severidade = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasObservacoesTiposColSEVERIDADE")))
        DBEscalaObservacaoTipo.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Removal is refused while no code is set.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If _CodObservacaoTipo Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabESCALAS_OBSERVACOES_TIPOSSingular").ToLower))
        DBEscalaObservacaoTipo.Remove(Me, Trans)
    End Sub

#End Region

#End Region
End Class
