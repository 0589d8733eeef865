Imports TeldeRex

''' <summary>
'''Classe de entidade de negócios para tabela tabFaturamento
''' </summary>
<System.Serializable()> _
Public Class BOFaturamento

    ''' <summary>
    ''' New instances target Producao. Each reference getter below copies this value onto the
    ''' related object before loading it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _CodFaturamento As Integer?
    Protected Friend _CodTipoOrcamento As Integer?
    Protected Friend _refCodTipoOrcamento As BOTipoOrcamento
    Protected Friend _CodFormaPagamento As Integer?
    Protected Friend _refCodFormaPagamento As BOFormaPagamento
    Protected Friend _CodChamado As Integer?
    Protected Friend _refCodChamado As BOChamado
    Protected Friend _ValorOrcado As Decimal?
    Protected Friend _ValorAto As Decimal?
    Protected Friend _NumeroNotaFiscal As String
    Protected Friend _NumeroRecibo As String
    Protected Friend _NomeRespPgto As String
    Protected Friend _CPFResp As String
    Protected Friend _CNPJResp As String
    Protected Friend _IEResp As String
    Protected Friend _EndResp As String

    Protected Friend _CidadeResp As String
    Protected Friend _UFResp As String
    Protected Friend _ContatoResp As String
    Protected Friend _DataUltAlt As Date?
    Protected Friend _CodUsuario As Integer?
    Protected Friend _refCodUsuario As BOUsuario
    Protected Friend _Tstamp As Integer?
    Protected Friend _NumeroSolicitacao As String
    Protected Friend _EmailResp As String
    Protected Friend _TelefoneResp As String

    Public SaveAs As Boolean = False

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
    ''' Obtem/Define o valor do campo chave CodFaturamento.
    ''' </summary>
    Property CodFaturamento() As Integer?
        Get
            Return _CodFaturamento
        End Get
        Set(ByVal value As Integer?)
            _CodFaturamento = value
        End Set
    End Property

    ''' <summary>
    ''' Obtem/Define o valor do campo CodTipoOrcamento.
    ''' </summary>
    Property CodTipoOrcamento() As Integer?
        Get
            Return _CodTipoOrcamento
        End Get
        Set(ByVal value As Integer?)
            _CodTipoOrcamento = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem o valor do objeto com de TipoOrcamento.
    ''' </summary>
    ReadOnly Property TipoOrcamento() As BOTipoOrcamento
        Get
            ' The cached object is reloaded when it is missing, when CodTipoOrcamento is empty,
            ' when the cached key is empty, or when the two keys differ. For example, with
            ' CodTipoOrcamento = 5 and a cached CodOrcamento of 3, it reloads through Carrega(5).
            ' With a cached key of 5, it returns the cache without a query.
            Dim bReload As Boolean = False

            If Me._refCodTipoOrcamento Is Nothing Then
                Me._refCodTipoOrcamento = New BOTipoOrcamento
                Me._refCodTipoOrcamento.CurrentDB = _DefaultDB
                bReload = True
            End If

            If bReload = False And Not Me._CodTipoOrcamento.HasValue Then bReload = True
            If bReload = False And Not Me._refCodTipoOrcamento.CodOrcamento.HasValue Then bReload = True

            ' This comparison sits in its own If because VB's And evaluates both operands. Here
            ' .Value is read only after both HasValue checks have passed.
            If bReload = False Then
                If Not Me._refCodTipoOrcamento.CodOrcamento.Value = Me._CodTipoOrcamento.Value Then bReload = True
            End If

            If bReload Then
                    ' With no foreign key, the caller gets a fresh empty object rather than
                    ' Nothing, so the property never returns Nothing.
                    If Not Me._CodTipoOrcamento.HasValue Then
                        Me._refCodTipoOrcamento = New BOTipoOrcamento
                        Me._refCodTipoOrcamento.CurrentDB = _DefaultDB
                    Else
                        ' The existing instance is reused and refilled in place. A change to
                        ' CurrentDB alone does not reach an already matching cache, because it
                        ' only applies on a reload.
                        Me._refCodTipoOrcamento.CurrentDB = _DefaultDB
                        Me._refCodTipoOrcamento.Carrega(Me._CodTipoOrcamento.Value)
                    End If
            End If

            Return Me._refCodTipoOrcamento
        End Get
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo CodFormaPagamento.
    ''' </summary>
    Property CodFormaPagamento() As Integer?
        Get
            Return _CodFormaPagamento
        End Get
        Set(ByVal value As Integer?)
            _CodFormaPagamento = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem o valor do objeto com de FormaPagamento.
    ''' </summary>
    ReadOnly Property FormaPagamento() As BOFormaPagamento
        Get
            ' This follows the same reload rules as TipoOrcamento, matching CodFormaPagamento
            ' against CodFP. Reading the property can run a query.
            Dim bReload As Boolean = False

            If Me._refCodFormaPagamento Is Nothing Then
                Me._refCodFormaPagamento = New BOFormaPagamento
                Me._refCodFormaPagamento.CurrentDB = _DefaultDB
                bReload = True
            End If

            If bReload = False And Not Me._CodFormaPagamento.HasValue Then bReload = True
            If bReload = False And Not Me._refCodFormaPagamento.CodFP.HasValue Then bReload = True

            If bReload = False Then
                If Not Me._refCodFormaPagamento.CodFP.Value = Me._CodFormaPagamento.Value Then bReload = True
            End If

            If bReload Then
                If Not Me._CodFormaPagamento.HasValue Then
                    Me._refCodFormaPagamento = New BOFormaPagamento
                    Me._refCodFormaPagamento.CurrentDB = _DefaultDB
                Else
                    Me._refCodFormaPagamento.CurrentDB = _DefaultDB
                    Me._refCodFormaPagamento.Carrega(Me._CodFormaPagamento.Value)
                End If

            End If
            Return Me._refCodFormaPagamento
        End Get
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo CodChamado.
    ''' </summary>
    Property CodChamado() As Integer?
        Get
            Return _CodChamado
        End Get
        Set(ByVal value As Integer?)
            _CodChamado = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem o valor do objeto com de Chamado.
    ''' </summary>
    ReadOnly Property Chamado() As BOChamado
        Get
            ' This follows the same reload rules, matching CodChamado against the cached call's
            ' CodChamado.
            Dim bReload As Boolean = False

            If Me._refCodChamado Is Nothing Then
                Me._refCodChamado = New BOChamado
                Me._refCodChamado.CurrentDB = _DefaultDB
                bReload = True
            End If

            If bReload = False And Not Me._CodChamado.HasValue Then bReload = True
            If bReload = False And Not Me._refCodChamado.CodChamado.HasValue Then bReload = True

            If bReload = False Then
                If Not Me._refCodChamado.CodChamado.Value = Me._CodChamado.Value Then bReload = True
            End If

            If bReload Then
                If Not Me._CodChamado.HasValue Then
                    Me._refCodChamado = New BOChamado
                    Me._refCodChamado.CurrentDB = _DefaultDB
                Else
                    Me._refCodChamado.CurrentDB = _DefaultDB
                    Me._refCodChamado.Carrega(Me._CodChamado.Value, Nothing, Nothing)
                End If

            End If
            Return Me._refCodChamado
        End Get
    End Property

    ''' <summary>
    ''' Atualiza os números de solicitação em um conjunto de chamados.
    ''' </summary>
    ''' <param name="chamados">Lista de chamados a terem o número de solicitação atualizado</param>
    ''' <param name="valor">Número de solicitação.</param>
    ''' <param name="database">Database no qual a tabela de faturamento será atualizada (produção ou homologação).</param>
    Public Shared Sub AtualizaNrSolicitacao(chamados As List(Of Integer), valor As String, database As eDatabases)
        ' This is shared and acts on every listed call, not on this instance. Fields of this
        ' object are not updated by it.
        Call DBFaturamento.AtualizaNrSolicitacao(chamados, valor, database)
    End Sub

    ''' <summary>
    ''' Obtem/Define o valor do campo ValorOrcado.
    ''' </summary>
    Property ValorOrcado() As Decimal?
        Get
            Return _ValorOrcado
        End Get
        Set(ByVal value As Decimal?)
            _ValorOrcado = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo ValorAto.
    ''' </summary>
    Property ValorAto() As Decimal?
        Get
            Return _ValorAto
        End Get
        Set(ByVal value As Decimal?)
            _ValorAto = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo NumeroNotaFiscal. Campo com tamanho máximo de 20 caractere. Se o tamanho da string for maior que o permitido irá gerar uma exceção.
    ''' </summary>
    Property NumeroNotaFiscal() As String
        Get
            Return _NumeroNotaFiscal
        End Get
        Set(ByVal value As String)
            ' The setter requires a non-Nothing value, because .Length on Nothing throws
            ' NullReferenceException before the size check runs. The same holds for every
            ' length-checked setter in this class.
            If value.Length > 20 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColNUMERONF"), "20", value))
            End If
            _NumeroNotaFiscal = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo NumeroRecibo. Campo com tamanho máximo de 20 caractere. Se o tamanho da string for maior que o permitido irá gerar uma exceção.
    ''' </summary>
    Property NumeroRecibo() As String
        Get
            Return _NumeroRecibo
        End Get
        Set(ByVal value As String)
            If value.Length > 20 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColNUMERORECIBO"), "20", value))
            End If
            _NumeroRecibo = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo NomeRespPgto. Campo com tamanho máximo de 100 caractere. Se o tamanho da string for maior que o permitido irá gerar uma exceção.
    ''' </summary>
    Property NomeRespPgto() As String
        Get
            Return _NomeRespPgto
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColNOMERESPGTO"), "100", value))
            End If
            _NomeRespPgto = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo CPFResp. Campo com tamanho máximo de 11 caractere. Se o tamanho da string for maior que o permitido irá gerar uma exceção.
    ''' </summary>
    Property CPFResp() As String
        Get
            Return _CPFResp
        End Get
        Set(ByVal value As String)
            ' The limit is 11 characters, so a formatted value with separators may exceed it where
            ' bare digits fit.
            If value.Length > 11 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColCPFRESP"), "11", value))
            End If
            _CPFResp = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo CNPJResp. Campo com tamanho máximo de 15 caractere. Se o tamanho da string for maior que o permitido irá gerar uma exceção.
    ''' </summary>
    Property CNPJResp() As String
        Get
            Return _CNPJResp
        End Get
        Set(ByVal value As String)
            If value.Length > 15 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColCNPJRESP"), "15", value))
            End If
            _CNPJResp = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo IEResp. Campo com tamanho máximo de 15 caractere. Se o tamanho da string for maior que o permitido irá gerar uma exceção.
    ''' </summary>
    Property IEResp() As String
        Get
            Return _IEResp
        End Get
        Set(ByVal value As String)
            If value.Length > 15 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColIERESP"), "15", value))
            End If
            _IEResp = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo EndResp. Campo com tamanho máximo de 100 caractere. Se o tamanho da string for maior que o permitido irá gerar uma exceção.
    ''' </summary>
    Property EndResp() As String
        Get
            Return _EndResp
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColENDRESP"), "100", value))
            End If
            _EndResp = value
        End Set
    End Property


    ''' <summary>
    ''' Obtem/Define o valor do campo CidadeResp. Campo com tamanho máximo de 100 caractere.
    ''' </summary>
    Property CidadeResp() As String
        Get
            Return _CidadeResp
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColCIDADERESP"), "100", value))
            End If
            _CidadeResp = value
        End Set
    End Property


    ''' <summary>
    ''' Obtem/Define o valor do campo UFResp. Campo com tamanho máximo de 2 caractere. Se o tamanho da string for maior que o permitido irá gerar uma exceção.
    ''' </summary>
    Property UFResp() As String
        Get
            Return _UFResp
        End Get
        Set(ByVal value As String)
            ' Only two characters are allowed. An empty string passes.
            If value.Length > 2 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColUFRESP"), "2", value))
            End If
            _UFResp = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo ContatoResp. Campo com tamanho máximo de 100 caractere. Se o tamanho da string for maior que o permitido irá gerar uma exceção.
    ''' </summary>
    Property ContatoResp() As String
        Get
            Return _ContatoResp
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColCONTATORESP "), "100", value))
            End If
            _ContatoResp = value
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
    ''' <summary>
    ''' Obtem/Define o valor do campo DataUltAlt.
    ''' </summary>
    Property DataUltAlt() As Date?
        Get
            Return _DataUltAlt
        End Get
        Set(ByVal value As Date?)
            _DataUltAlt = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo CodUsuario.
    ''' </summary>
    Property CodUsuario() As Integer?
        Get
            Return _CodUsuario
        End Get
        Set(ByVal value As Integer?)
            _CodUsuario = value
        End Set
    End Property
    ''' <summary>
    ''' Obtem o valor do objeto com de Usuario.
    ''' </summary>
    ReadOnly Property Usuario() As BOUsuario
        Get
            ' This follows the same reload rules, matching CodUsuario against the cached user's
            ' CodUsuario.
            Dim bReload As Boolean = False

            If Me._refCodUsuario Is Nothing Then
                Me._refCodUsuario = New BOUsuario
                Me._refCodUsuario.CurrentDB = _DefaultDB
                bReload = True
            End If

            If bReload = False And Not Me._CodUsuario.HasValue Then bReload = True
            If bReload = False And Not Me._refCodUsuario.CodUsuario.HasValue Then bReload = True

            If bReload = False Then
                If Not Me._refCodUsuario.CodUsuario.Value = Me._CodUsuario.Value Then bReload = True
            End If

            If bReload Then
                If Not Me._CodUsuario.HasValue Then
                    Me._refCodUsuario = New BOUsuario
                    Me._refCodUsuario.CurrentDB = _DefaultDB
                Else
                    Me._refCodUsuario.CurrentDB = _DefaultDB
                    Me._refCodUsuario.Carrega(Me._CodUsuario.Value)
                End If
            End If


            Return Me._refCodUsuario
        End Get
    End Property
    ''' <summary>
    ''' Obtem/Define o valor do campo NumeroSolicitacao. Campo com tamanho máximo de 20 caractere. Se o tamanho da string for maior que o permitido irá gerar uma exceção.
    ''' </summary>
    Property NumeroSolicitacao() As String
        Get
            Return _NumeroSolicitacao
        End Get
        Set(ByVal value As String)
            If value.Length > 20 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColNUMEROSOLICITACAO"), "20", value))
            End If
            _NumeroSolicitacao = value
        End Set
    End Property

    Property EmailResp() As String
        Get
            Return _EmailResp
        End Get
        Set(ByVal value As String)
            ' EmailResp allows 130 characters and TelefoneResp allows 12, both checked the same
            ' way as the other text fields.
            If value.Length > 130 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColEMAIL_RESP"), "130", value))
            End If
            _EmailResp = value
        End Set
    End Property

    Property TelefoneResp() As String
        Get
            Return _TelefoneResp
        End Get
        Set(ByVal value As String)
            If value.Length > 12 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmChFaturamentoColTELEFONE_RESP"), "12", value))
            End If
            _TelefoneResp = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Função que zera todos os campos do objeto.
    ''' </summary>
    Protected Sub ZeraObjeto()
        ' CurrentDB and SaveAs are left as they are, so a reset object still targets the same
        ' database.
        _CodFaturamento = Nothing
        _CodTipoOrcamento = Nothing
        _refCodTipoOrcamento = Nothing
        _CodFormaPagamento = Nothing
        _refCodFormaPagamento = Nothing
        _CodChamado = Nothing
        _refCodChamado = Nothing
        _ValorOrcado = Nothing
        _ValorAto = Nothing
        _NumeroNotaFiscal = Nothing
        _NumeroRecibo = Nothing
        _NomeRespPgto = Nothing
        _CPFResp = Nothing
        _CNPJResp = Nothing
        _IEResp = Nothing
        _EndResp = Nothing
        _UFResp = Nothing
        _ContatoResp = Nothing
        _DataUltAlt = Nothing
        _CodUsuario = Nothing
        _refCodUsuario = Nothing
        _Tstamp = Nothing
        _NumeroSolicitacao = Nothing
        _CidadeResp = Nothing
        ' TelefoneResp and EmailResp reset to String.Empty while the other text fields reset to
        ' Nothing, so readers of these two get an empty string after a reset.
        _TelefoneResp = String.Empty
        _EmailResp = String.Empty
    End Sub

    ''' <summary>
    ''' Executa uma consulta do registro na tabela tabFaturamento baseando na Chave Primária e popula este objeto.
    ''' </summary>
    ''' <param name="CodFaturamento">Obejto que possem os campos que compoe chave primária da tabela</param>
    ''' <param name="Opcoes">Entidade de negócio de opção de transação onde pode-se informar o numero do 'WITH' </param>
    Public Function Carrega(ByVal CodFaturamento As Integer, ByVal Opcoes As BOOpcoes) As Boolean
        ' This returns the data layer's result, so callers must check it before relying on the
        ' populated fields.
        Return DBFaturamento.Carrega(Me, CodFaturamento, Opcoes)
    End Function

    ''' <summary>
    ''' Executa uma consulta do registro na tabela tabFaturamento baseando no chave de negócio AK1 e popula este objeto.
    ''' </summary>
    ''' <param name="CodChamado">Valor do campo CodChamado utilizado para a consulta</param>
    ''' <param name="Opcoes">Entidade de negócio de opção de transação onde pode-se informar o numero do 'WITH' </param>
    ''' <returns>True se o registro foi encontrado. Caso contrário, False.</returns>
    Public Function CarregaAK1(ByVal CodChamado As Integer, ByVal Opcoes As BOOpcoes) As Boolean
        Return DBFaturamento.CarregaAK1(Me, CodChamado, Opcoes)
    End Function

    ''' <summary>
    ''' Executa uma consulta baseando na chave de negócio AK1 do registro na tabela tabFaturamento.
    ''' </summary>
    ''' <param name="oList">Lista que será populada com o resultado da consulta. Pode ser um DataComboBox ou uma List(Of BOFaturamento)</param>
    ''' <param name="Filtro">Entidade de negócio de Filtro para tabela tabFaturamento</param>
    ''' <param name="Opcoes">Entidade de negócio de opção de transação onde pode-se informar o nome de 'DataBase'</param>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroFaturamento, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0)
        ' This is the exception-list overload with Nothing, so no records are excluded from the
        ' result.
        DBFaturamento.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroFaturamento, ByVal oExceptionList As Object, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0)
        DBFaturamento.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub

    Public Shared Function CarregaDT(ByVal Filtro As FiltroFaturamento, ByVal Opcoes As BOOpcoes, Optional ByVal nMaxReg As Integer = 0) As DataTable
        Return DBFaturamento.CarregaDT(Filtro, Opcoes, nMaxReg)
    End Function

    ''' <summary>
    ''' Salva um registro do objeto na tabela tabFaturamento
    ''' </summary>
    ''' <param name="Opcoes">Entidade de negócio de opção de transação onde pode-se informar o nome de 'DataBase'</param>
    Public Sub Salva(ByVal Opcoes As BOOpcoes)
        ' The three required keys are checked before any database call, so a missing one throws
        ' without touching the table. The check order decides which field is reported first.
        If Not _CodTipoOrcamento.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChFaturamentoColTIPOORCAMENTO")))
        End If
        If Not _CodFormaPagamento.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChFaturamentoColFORMAPAGAMENTO")))
        End If
        If Not _CodChamado.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChFaturamentoColCHAMADO")))
        End If

        Call DBFaturamento.Salva(Me, Opcoes)
    End Sub
    ''' <summary>
    '''  Remove o registro deste objeto na tabela tabFaturamento
    ''' </summary>
    ''' <param name="Opcoes">Entidade de negócio de opção de transação onde pode-se informar o nome de 'DataBase'</param>
    Public Sub Remove(ByVal Opcoes As BOOpcoes)

        ' Both the key and the concurrency Tstamp must be present, meaning the record was loaded
        ' or saved. Either one missing raises the same message.
        If Not _CodFaturamento.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabFaturamentoSingular").ToLower))
        End If

        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabFaturamentoSingular").ToLower))
        End If
        Call DBFaturamento.Remove(Me, Opcoes)
    End Sub

End Class
