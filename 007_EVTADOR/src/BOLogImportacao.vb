' Holds one import log record: the file name, the month and year it covers, the user and time, and
' the counts of rows read, included, updated, deleted, in error and in total. Loading by key, by
' alternate key, or as lists, arrays and DataTables is delegated to DBLogImportacao, as are saving
' and deleting; this class only validates. NomeArquivo rejects names over 60 characters on
' assignment. Salva refuses to write until every required field is filled, so a log is built
' completely before a single Salva call.
Option Explicit On
Option Strict On

Imports SAPHPBO
Imports TeldeRex

''' <summary>
'''	BOLogImportacao - Classe de negócios para a tabela LOG_IMPORTACAO
''' </summary>
Public Class BOLogImportacao

#Region " Declarações de Variáveis "
    ''' <summary>
    ''' Primary key; Remove requires it, while Salva does not check it.
    ''' </summary>
    Protected Friend _Cod As Integer?
    Protected Friend _CodSingular As Integer?
    Protected Friend _CodUnidade As Integer?
    Protected Friend _CodUsuario As Integer?
    ''' <summary>
    ''' Salva requires neither this field nor CodUsuario; every other data field must be filled.
    ''' </summary>
    Protected Friend _DataHora As Date?
    Protected Friend _MesAno As Date?
    Protected Friend _NomeArquivo As String
    Protected Friend _QtdeAtualizados As Integer?
    Protected Friend _QtdeErro As Integer?
    Protected Friend _QtdeExcluidos As Integer?
    Protected Friend _QtdeIncluidos As Integer?
    Protected Friend _QtdeLidos As Integer?
    Protected Friend _QtdeTotal As Integer?
#End Region

#Region " Propriedades "
    Public Property Cod As Integer?
        Get
            Return _Cod
        End Get
        Set(value As Integer?)
            _Cod = value
        End Set
    End Property

    Public Property CodSingular As Integer?
        Get
            Return _CodSingular
        End Get
        Set(value As Integer?)
            _CodSingular = value
        End Set
    End Property

    Public Property CodUnidade As Integer?
        Get
            Return _CodUnidade
        End Get
        Set(value As Integer?)
            _CodUnidade = value
        End Set
    End Property

    Public Property CodUsuario As Integer?
        Get
            Return _CodUsuario
        End Get
        Set(value As Integer?)
            _CodUsuario = value
        End Set
    End Property

    Public Property DataHora As Date?
        Get
            Return _DataHora
        End Get
        Set(value As Date?)
            _DataHora = value
        End Set
    End Property

    Public Property MesAno As Date?
        Get
            Return _MesAno
        End Get
        Set(value As Date?)
            _MesAno = value
        End Set
    End Property

    ''' <summary>
    ''' The limit is 60 characters: a 60-character name is kept, and a 61-character one throws with
    ''' the rejected value in the message.
    ''' </summary>
    Public Property NomeArquivo As String
        Get
            Return _NomeArquivo
        End Get
        Set(value As String)
            If value.Length > 60 Then
                Throw New ApplicationException(String.Format("O nome do arquivo só pode aceitar valores de até 60 caracteres. O valor '{0}' não é válido.", value))
            End If
            _NomeArquivo = value
        End Set
    End Property

    Public Property QtdeAtualizados As Integer?
        Get
            Return _QtdeAtualizados
        End Get
        Set(value As Integer?)
            _QtdeAtualizados = value
        End Set
    End Property

    Public Property QtdeErro As Integer?
        Get
            Return _QtdeErro
        End Get
        Set(value As Integer?)
            _QtdeErro = value
        End Set
    End Property

    Public Property QtdeExcluidos As Integer?
        Get
            Return _QtdeExcluidos
        End Get
        Set(value As Integer?)
            _QtdeExcluidos = value
        End Set
    End Property

    Public Property QtdeIncluidos As Integer?
        Get
            Return _QtdeIncluidos
        End Get
        Set(value As Integer?)
            _QtdeIncluidos = value
        End Set
    End Property

    Public Property QtdeLidos As Integer?
        Get
            Return _QtdeLidos
        End Get
        Set(value As Integer?)
            _QtdeLidos = value
        End Set
    End Property

    Public Property QtdeTotal As Integer?
        Get
            Return _QtdeTotal
        End Get
        Set(value As Integer?)
            _QtdeTotal = value
        End Set
    End Property
#End Region

#Region " Zera Objeto "
    ''' <summary>
    ''' Resets every field. The file name becomes an empty string rather than Nothing, and Salva
    ''' treats that as missing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Cod = Nothing
        _CodSingular = Nothing
        _CodUnidade = Nothing
        _CodUsuario = Nothing
        _DataHora = Nothing
        _MesAno = Nothing
        _NomeArquivo = String.Empty
        _QtdeAtualizados = Nothing
        _QtdeErro = Nothing
        _QtdeExcluidos = Nothing
        _QtdeIncluidos = Nothing
        _QtdeLidos = Nothing
        _QtdeTotal = Nothing
    End Sub
#End Region

#Region " Carrega "
    ''' <summary>
    '''	Carrega um(a) LOG_IMPORTACAO através da chave primária.
    ''' </summary>
    Public Function Carrega(Cod As Integer, Optional Trans As Object = Nothing) As Boolean
        Carrega = DBLogImportacao.Carrega(Me, Cod, Trans)
    End Function

    ''' <summary>
    ''' Only the singular and unit codes come from the arguments. DataHora and MesAno are read from
    ''' this instance's current properties, so they must be set before calling. The result is
    ''' converted with CBool.
    ''' </summary>
    Public Function CarregaAK1(CodSingular As Integer?, CodUnidade As Integer?, Optional Trans As Object = Nothing) As Boolean
        Return CBool(DBLogImportacao.CarregaAK1(Me, CodSingular, CodUnidade, DataHora, MesAno, Trans))
    End Function

    ''' <summary>
    ''' Delegates to the exception-list variant, with Nothing for the exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroLogImportacao, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
        DBLogImportacao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroLogImportacao, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)
        DBLogImportacao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaArray(Filtro As FiltroLogImportacao, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOLogImportacao()
        Return DBLogImportacao.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
#End Region

#Region " Carrega DT "
    ''' <summary>
    ''' Carrega um DataTable com a listagem de Mes/Ano, para preencher a lista da tela de relatório de log de importação.
    ''' </summary>
    ''' <param name="Trans">Transação ativa</param>
    ''' <returns>DataTable da consulta</returns>
    Public Overloads Shared Function CarregaDTComboMesAno(Optional Trans As Object = Nothing) As DataTable
        CarregaDTComboMesAno = DBLogImportacao.CarregaDTComboMesAno(Trans)
    End Function

    ''' <summary>
    '''	Carrega um DataTable com a listagem de LOG_IMPORTACAO. 
    ''' </summary>
    ''' <param name="Filtro">Filtro para leitura de LogImportacaos</param>
    Public Overloads Shared Function CarregaDT(Filtro As FiltroLogImportacao, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As DataTable
        CarregaDT = DBLogImportacao.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Takes the same filter and row limit as CarregaDT but calls
    ''' DBLogImportacao.CarregaDTConsulta, a separate query in the data layer.
    ''' </summary>
    Public Overloads Shared Function CarregaDTConsulta(Filtro As FiltroLogImportacao, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As DataTable
        CarregaDTConsulta = DBLogImportacao.CarregaDTConsulta(Filtro, nMaxReg, Trans)
    End Function
#End Region

#Region " Salva "
    ''' <summary>
    '''	Salva as informações do(a) log importacao no banco de dados (INSERT ou UPDATE).
    ''' </summary>
    Public Sub Salva(Optional Trans As Object = Nothing)
        ' Required fields are checked in a fixed order, and the first missing one throws with
        ' fixed Portuguese text naming the field.
        If Not _CodSingular.HasValue Then
            Throw New ApplicationException("Cod Singular: Campo obrigatório não preenchido.")
        End If
        If Not _CodUnidade.HasValue Then
            Throw New ApplicationException("Cod Unidade: Campo obrigatório não preenchido.")
        End If
        If Not _MesAno.HasValue Then
            Throw New ApplicationException("Mes Ano: Campo obrigatório não preenchido.")
        End If
        ' In Visual Basic, = treats Nothing and an empty string as equal, so this rejects both a
        ' name that was never set and the empty string left by ZeraObjeto.
        If _NomeArquivo = String.Empty Then
            Throw New ApplicationException("Nome Arquivo: Campo obrigatório não preenchido.")
        End If
        ' All six counters must be present, but zero is accepted, and no check ties QtdeTotal to
        ' the other counts.
        If Not _QtdeAtualizados.HasValue Then
            Throw New ApplicationException("Qtde Atualizados: Campo obrigatório não preenchido.")
        End If
        If Not _QtdeErro.HasValue Then
            Throw New ApplicationException("Qtde Erro: Campo obrigatório não preenchido.")
        End If
        If Not _QtdeExcluidos.HasValue Then
            Throw New ApplicationException("Qtde Excluidos: Campo obrigatório não preenchido.")
        End If
        If Not _QtdeIncluidos.HasValue Then
            Throw New ApplicationException("Qtde Incluidos: Campo obrigatório não preenchido.")
        End If
        If Not _QtdeLidos.HasValue Then
            Throw New ApplicationException("Qtde Lidos: Campo obrigatório não preenchido.")
        End If
        If Not _QtdeTotal.HasValue Then
            Throw New ApplicationException("Qtde Total: Campo obrigatório não preenchido.")
        End If
        DBLogImportacao.Salva(Me, Trans)
    End Sub
#End Region

#Region " Remove "
    ''' <summary>
    '''	Remove um(a) logimportacao do banco de dados.
    ''' </summary>
    Public Sub Remove(Optional Trans As Object = Nothing)
        ' Only Cod is checked before deleting; this table has no timestamp field to require.
        If Not _Cod.HasValue Then
            Throw New ApplicationException("Este logimportacao ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBLogImportacao.Remove(Me, Trans)
    End Sub
#End Region

End Class
