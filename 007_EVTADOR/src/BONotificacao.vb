' Holds one notification record (client code, notification code, text and timestamp) and passes
' loading, listing, saving and removal to DBNotificacao, which fills and reads the protected
' fields. Length limits are enforced in the property setters, required fields in Salva, and key
' presence in Remove. Each check throws an ApplicationException with a localized message from
' ML.Valor.
Imports TeldeRex

Public Class BONotificacao

#Region "Declarações Internas" '///////////////////////////////////////////////////////////////////

    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodCliente As String
    Protected Friend _CodNotificacao As Integer?
    Protected Friend _Notificacao As String
    Protected Friend _Tstamp As Integer?

#End Region

#Region "Propriedades" '//////////////////////////////////////////////////////////////////////////

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal UseDB As eDatabases)
            _DefaultDB = UseDB
        End Set
    End Property

    Public Property CodNotificacao As Integer?
        Get
            Return _CodNotificacao
        End Get
        Set(value As Integer?)
            _CodNotificacao = value
        End Set
    End Property

    Public Property Notificacao As String
        Get
            Return _Notificacao
        End Get
        Set(value As String)
            ' The setter reads value.Length, so it expects a non-Nothing string. A 101-character
            ' text throws and a 100-character text is accepted. Assigning _Notificacao directly
            ' bypasses this check.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmNotificacoesColNotificacoes"), "100", value))
            End If

            _Notificacao = value
        End Set
    End Property

    Public Property Tstamp As Integer?
        Get
            Return _Tstamp
        End Get
        Set(value As Integer?)
            _Tstamp = value
        End Set
    End Property

    Public Property CodCliente As String
        Get
            Return _CodCliente
        End Get
        Set(value As String)
            ' Same rule with a 25-character limit: 25 characters pass, and 26 throw with the
            ' rejected value in the message.
            If value.Length > 25 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmNotificacaosColCodCliente"), "25", value))
            End If

            _CodCliente = value
        End Set
    End Property

#End Region

#Region "Metodos Internos" '//////////////////////////////////////////////////////////////////////

    Protected Sub ZeraObjeto()
        _CodNotificacao = Nothing
        ' The strings are reset to String.Empty, which Salva rejects, so a cleared object must be
        ' filled before it is saved.
        _Notificacao = String.Empty
        _Tstamp = Nothing
        _CodCliente = String.Empty
    End Sub

    Public Function Carrega(ByVal CodNotificacao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBNotificacao.Carrega(Me, CodNotificacao, Trans)
    End Function

    Public Function CarregaAK1(ByVal CodCliente As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBNotificacao.CarregaAK1(Me, CodCliente, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroNotificacao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        ' Forwards to the exception variant with Nothing as the exception list and passes UseDB
        ' through.
        DBNotificacao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroNotificacao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' Unlike CarregaListaAK1, this overload has no UseDB parameter and always reads
        ' eDatabases.Producao.
        DBNotificacao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)
    End Sub

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' VB's = treats Nothing and String.Empty as equal for strings, so an unset field fails
        ' here just as an empty one does.
        If _Notificacao = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmNotificacaosColNotificacao")))
        End If
        If _CodCliente = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmNotificacaosColCodCliente")))
        End If
        DBNotificacao.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional Trans As Object = Nothing)
        ' Both keys must be present. If either is missing, the same message is thrown and no
        ' database call is made.
        If Not _CodNotificacao.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabNotificacaoSSingular").ToLower()))
        End If

        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabNotificacaoSSingular").ToLower()))
        End If

        DBNotificacao.Remove(Me, Trans)
    End Sub

#End Region

End Class
