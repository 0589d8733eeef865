' Holds one generation status record: a numeric code and a description of up to 1000 characters.
' Every load, save, delete and list request goes to DBEscalaGeracaoStatu, with this object and the
' optional transaction object passed along unchanged. CurrentDB starts at eDatabases.Producao and
' only stores the value it is given.
Imports TeldeRex

Public Class BOEscalaGeracaoStatu
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

#Region " Declaração de Campos "


    Protected Friend _CodStatusGeracao As Integer?

    Protected Friend _Descricao As String

#End Region

#Region " Métodos estáticos "

    ''' <summary>
    ''' Returns whatever array DBEscalaGeracaoStatu builds for the filter. nMaxReg and Trans are
    ''' passed on as given, defaulting to 0 and Nothing.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As EVTADOR.FiltroEscalaGeracaoStatu, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaGeracaoStatu()
        Return DBEscalaGeracaoStatu.CarregaArray(Filtro, nMaxReg, Trans)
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

    Public Property CodStatusGeracao() As Integer?
        Get
            Return _CodStatusGeracao
        End Get
        Set(ByVal value As Integer?)
            _CodStatusGeracao = value
        End Set
    End Property
    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            ' Longer text is rejected before assignment, so the field never holds more than 1000
            ' characters. The exception message is formatted with the column label, the limit and
            ' the rejected value.
            If value.Length > 1000 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasGeracoesStatusColDESCRICAO"), "1000", value))
            End If
            _Descricao = value
        End Set
    End Property

#End Region

#Region " Construtores "

#End Region

#Region " Métodos de Instância "

    ''' <summary>
    ''' Sets the code back to Nothing and the description to an empty string, and leaves CurrentDB
    ''' as it was.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodStatusGeracao = Nothing
        _Descricao = String.Empty

    End Sub

#Region " Métodos de Acesso a Dados "

    Public Function Carrega(ByVal CodStatusGeracao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEscalaGeracaoStatu.Carrega(Me, CodStatusGeracao, Trans)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' The code is not generated here, so a save is refused until the caller has set
        ' CodStatusGeracao.
        If _CodStatusGeracao Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasGeracoesStatusColCOD_STATUS_GERACAO")))
        DBEscalaGeracaoStatu.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Removal is refused while the object has no code.
        If _CodStatusGeracao Is Nothing Then Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabESCALAS_GERACAO_STATUSSingular").ToLower))
        DBEscalaGeracaoStatu.Remove(Me, Trans)
    End Sub

#End Region

#End Region
End Class
