Imports TeldeRex

''' <summary>
'''Classe de entidade de negócios para tabela tabFormaPagamento
''' </summary>
<System.Serializable()> _
Public Class BOFormaPagamento

    ''' <summary>
    ''' New instances target Producao. BOFaturamento.FormaPagamento overwrites this with its own
    ''' database before loading.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _Ativo As Boolean?
    Protected Friend _CodFP As Integer?
    Protected Friend _Nome As String
    Protected Friend _Tstamp As Integer?

#Region "    Properties Publicas"

    ''' <summary>
    ''' Define o banco no qual será executado as querys
    ''' </summary>
    Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    ''' <summary>
    ''' Obtem/Define o valor do campo Ativo.
    ''' </summary>
    Property Ativo() As Boolean?
        Get
            Return _Ativo
        End Get
        Set(ByVal value As Boolean?)
            _Ativo = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo chave CodFP.
    ''' </summary>
    Property CodFP() As Integer?
        Get
            Return _CodFP
        End Get
        Set(ByVal value As Integer?)
            _CodFP = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo Nome. Campo com tamanho máximo de 100 caractere. Se o tamanho da string for maior que o permitido irá gerar uma exceção.
    ''' </summary>
    Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            ' The setter requires a non-Nothing value, because .Length on Nothing throws before
            ' the 100-character check.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmFormaPagamentoesColNOME"), "100", value))
            End If
            _Nome = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo de controle de concorrência Tstamp.
    ''' </summary>
    Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Integer?)
            _Tstamp = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Função que zera todos os campos do objeto.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodFP = Nothing
        ' Nome resets to String.Empty, so a reset object fails Salva until a name is assigned.
        _Nome = String.Empty
        _Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' Executa uma consulta do registro na tabela tabFormaPagamento baseando na Chave Primária e popula este objeto.
    ''' </summary>
    ''' <param name="CodFP">Obejto que possem os campos que compoe chave primária da tabela</param>
    ''' <param name="Trans">Transação que está sendo utilizado. Caso não esteja usando nenhuma transação este campo pode ser Nothing ou omitido.</param>
    Public Function Carrega(ByVal CodFP As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBFormaPagamento.Carrega(Me, CodFP, Trans)
    End Function
    ''' <summary>
    ''' Executa uma consulta baseando na chave de negócio AK1 do registro na tabela tabFormaPagamento.
    ''' </summary>
    ''' <param name="FiltroNome">Valor do campo Nome utilizado para a consulta</param>
    ''' <param name="Trans">Transação que está sendo utilizado. Caso não esteja usando nenhuma transação este campo pode ser Nothing ou omitido.</param>
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return CBool(DBFormaPagamento.CarregaAK1(Me, FiltroNome, Trans))
    End Function
    ''' <summary>
    ''' Executa uma consulta baseando na chave de negócio AK1 do registro na tabela tabFormaPagamento.
    ''' </summary>
    ''' <param name="oList">Lista que será populada com o resultado da consulta. Pode ser um DataListControl ou uma List(Of BOFormaPagamento)</param>
    ''' <param name="Filtro">Entidade de negócio de Filtro para tabela tabFormaPagamento</param>
    ''' <param name="Trans">Transação que está sendo utilizado. Caso não esteja usando nenhuma transação este campo pode ser Nothing ou omitido.</param>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroFormaPagamento, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBFormaPagamento.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroFormaPagamento, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBFormaPagamento.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Salva um registro do objeto na tabela tabFormaPagamento
    ''' </summary>
    ''' <param name="Trans">Transação que está sendo utilizado. Caso não esteja usando nenhuma transação este campo pode ser Nothing ou omitido.</param>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Ativo must be explicitly True or False. CodFP is not required here.
        If Not _Ativo.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmFormaPagamentoColATIVO")))
        End If
        ' VB string equality treats Nothing as equal to String.Empty, so this rejects both an
        ' unset and an empty name. A name of spaces passes.
        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmFormaPagamentoColNOME")))
        End If

        Call DBFormaPagamento.Salva(Me, Trans)
    End Sub
    ''' <summary>
    '''  Remove o registro deste objeto na tabela tabFormaPagamento
    ''' </summary>
    ''' <param name="Trans">Transação que está sendo utilizado. Caso não esteja usando nenhuma transação este campo pode ser Nothing ou omitido.</param>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        ' Removal needs both the key and the concurrency Tstamp, which only a loaded or saved
        ' record carries.
        If Not _CodFP.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabFormaPagamentoSingular").ToLower))
        End If

        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabFormaPagamentoSingular").ToLower))
        End If
        Call DBFormaPagamento.Remove(Me, Trans)
    End Sub

End Class
