' Holds one favourite-procedure record as nullable fields: the link between a protocol procedure
' and a user, a favourite flag and a Tstamp. Loading, listing, saving and removing are all handed
' to DBProcedimentoFavorito, and the instance methods pass this object in as the target.
' ProtocoloProcedimento lazily builds and caches the referenced BOProtocoloProcedimento from
' CodProtocoloProcedimento, and reloads it when the key changes. Salva and Remove check their
' required fields before any database call, and ZeraObjeto returns every field to Nothing.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Public Class BOProcedimentoFavorito

    #Region " Declarações "

        ''' <summary>
        ''' Apart from its declaration, the only use in this class is being cleared by ZeraObjeto.
        ''' </summary>
        Protected Friend _Clone As BOProcedimentoFavorito

        Protected Friend _CodProcedimentoFavorito As Integer?
        Protected Friend _CodProtocoloProcedimento As Integer?
            ''' <summary>
            ''' Cache behind the ProtocoloProcedimento property, compared against
            ''' _CodProtocoloProcedimento on every read.
            ''' </summary>
            Protected Friend _refCodProtocoloProcedimento As BOProtocoloProcedimento
        Protected Friend _CodUsuario As Integer?
        Protected Friend _Favorito As Boolean?
        ''' <summary>
        ''' Remove refuses to run while this is Nothing.
        ''' </summary>
        Protected Friend _Tstamp As Integer?

               #End Region

    #Region " Construtores "

        #End Region

    #Region " Propriedades Públicas "

        Public Property CodProcedimentoFavorito() As Integer?
        Get
            Return _CodProcedimentoFavorito
        End Get
        Set(ByVal Value As Integer?)
            _CodProcedimentoFavorito = Value
        End Set
    End Property

    Public Property CodProtocoloProcedimento() As Integer?
        Get
            Return _CodProtocoloProcedimento
        End Get
        Set(ByVal Value As Integer?)
               _CodProtocoloProcedimento = Value
        End Set
    End Property

    ''' <summary>
    ''' The cached object is rebuilt when there is no cache, when there is no key, when the cached
    ''' object has no key of its own, or when the two keys differ. For example, with a cached key of
    ''' 5 and _CodProtocoloProcedimento set to 7, the comparison sets Carrega and the same instance
    ''' is reloaded with Carrega(7). With no key set, every read returns a fresh, empty
    ''' BOProtocoloProcedimento.
    ''' </summary>
    Public ReadOnly Property ProtocoloProcedimento() As BOProtocoloProcedimento
        Get
            Dim Carrega As Boolean = False
            If (_refCodProtocoloProcedimento Is Nothing) Then
                _refCodProtocoloProcedimento = New BOProtocoloProcedimento
                Carrega = True
            End If
            If (Not Carrega) Then
                If (Not _CodProtocoloProcedimento.HasValue) Then
                    Carrega = True
                End If
            End If
            If (Not Carrega) Then
                If (Not _refCodProtocoloProcedimento.CodProtocoloProcedimento.HasValue) Then
                    Carrega = True
                End If
            End If
            If (Not Carrega) Then
                If _refCodProtocoloProcedimento.CodProtocoloProcedimento.Value <> _CodProtocoloProcedimento.Value Then
                    Carrega = True
                End If
            End If
            If Carrega Then
                If (Not _CodProtocoloProcedimento.HasValue) Then
                    _refCodProtocoloProcedimento = New BOProtocoloProcedimento
                Else
                    ' The existing instance is reloaded in place rather than replaced, and the
                    ' Boolean result of Carrega is ignored.
                    _refCodProtocoloProcedimento.Carrega(_CodProtocoloProcedimento.Value)
                End If
            End If
            Return _refCodProtocoloProcedimento
        End Get
    End Property

    Public Property CodUsuario() As Integer?
        Get
            Return _CodUsuario
        End Get
        Set(ByVal Value As Integer?)
            _CodUsuario = Value
        End Set
    End Property

    Public Property Favorito() As Boolean?
        Get
            Return _Favorito
        End Get
        Set(ByVal Value As Boolean?)
            _Favorito = Value
        End Set
    End Property

    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Integer?)
            _Tstamp = Value
        End Set
    End Property

    ''' <summary>
    ''' Clearing _refCodProtocoloProcedimento as well forces the next ProtocoloProcedimento read to
    ''' build a new reference object.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodProcedimentoFavorito = Nothing
        _CodProtocoloProcedimento = Nothing
        _refCodProtocoloProcedimento = Nothing
        _CodUsuario = Nothing
        _Favorito = Nothing
        _Tstamp = Nothing

        _Clone = Nothing

    End Sub

    Public Function Carrega(ByVal CodProcedimentoFavorito As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBProcedimentoFavorito.Carrega(Me, CodProcedimentoFavorito, Opcoes)
    End Function

    ''' <summary>
    ''' Looks up the record by the pair of protocol procedure and user, not by
    ''' CodProcedimentoFavorito. Either argument may be Nothing.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodProtocoloProcedimento As Integer?, ByVal CodUsuario As Integer?, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBProcedimentoFavorito.CarregaAK1(Me, CodProtocoloProcedimento, CodUsuario, Opcoes)
    End Function

    ''' <summary>
    ''' Shares the exception variant's code path and passes Nothing as the exception list; MaxReg
    ''' defaults to 0.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroProcedimentoFavorito, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        DBProcedimentoFavorito.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroProcedimentoFavorito, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        DBProcedimentoFavorito.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroProcedimentoFavorito, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOProcedimentoFavorito()
        Return DBProcedimentoFavorito.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroProcedimentoFavorito, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As System.Data.DataTable
        Return DBProcedimentoFavorito.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' The three required fields are checked in this order, and the first one that is missing
    ''' throws ApplicationException before the database is touched. CodProcedimentoFavorito and
    ''' Tstamp are not checked here.
    ''' </summary>
    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        If (Not _CodProtocoloProcedimento.HasValue) Then
            Throw New System.ApplicationException("Protocolo Procedimento : Campo obrigatório não preenchido.")
        End If

        If (Not _CodUsuario.HasValue) Then
            Throw New System.ApplicationException("Usuário: Campo obrigatório não preenchido.")
        End If

        If (Not _Favorito.HasValue) Then
            Throw New System.ApplicationException("Favorito: Campo obrigatório não preenchido.")
        End If

        DBProcedimentoFavorito.Salva(Me, Opcoes)
    End Sub

    ''' <summary>
    ''' Both the key and Tstamp must be set; either one missing raises the same "not yet saved"
    ''' ApplicationException.
    ''' </summary>
    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        If (Not _CodProcedimentoFavorito.HasValue) Then
            Throw New System.ApplicationException("Este procedimentofavorito ainda não foi salvo no banco de dados para poder ser removido.")
        End If

        If (Not _Tstamp.HasValue) Then
            Throw New System.ApplicationException("Este procedimentofavorito ainda não foi salvo no banco de dados para poder ser removido.")
        End If

        DBProcedimentoFavorito.Remove(Me, Opcoes)
    End Sub

    #End Region

End Class
