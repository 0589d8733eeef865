' Holds one link between a checklist evaluation and a checklist group, together with a seal flag,
' a seal text and Tstamp. All loading, saving and removal is handed to DBChecklistAvaliacaoGrupo.
' The integer keys decide which related objects you get: ChecklistGrupo and ChecklistAvaliacao
' build or reload their cached objects from those keys on demand, so changing a key is enough to
' make the next read fetch the matching object. Salva checks required fields and the seal rule
' before calling the data layer. Remove refuses an object that lacks its own key or Tstamp.
Imports EVTADOR.Checklist
Imports TeldeRex.ML

Namespace Checklist
Public Class BOChecklistAvaliacaoGrupo

#Region "Campos internos"

    Protected Friend _CodChecklistGrupo As Integer?
    Protected Friend _CodChecklistAvaliacaoGrupo As Integer?
    Protected Friend _CodChecklistAvaliacao As Integer?
    ''' <summary>
    ''' Cached related objects are only copies that follow the matching key fields, and the
    ''' read-only properties rebuild them whenever they disagree with those keys.
    ''' </summary>
    Protected Friend _refCodChecklistGrupo As BOChecklistGrupo
    Protected Friend _refCodChecklistAvaliacao As BOChecklistAvaliacao
    Protected Friend _Lacrado As Boolean?
    Protected Friend _Lacre As String
    Protected Friend _Tstamp As Integer?

#End Region 'Campos internos

#Region "Propriedades públicas"

    Public Property CodChecklistGrupo As Integer?
        Get
            Return _CodChecklistGrupo
        End Get
        Set(ByVal value As Integer?)
            _CodChecklistGrupo = value
        End Set
    End Property

    Public Property CodChecklistAvaliacaoGrupo As Integer?
        Get
            Return _CodChecklistAvaliacaoGrupo
        End Get
        Set(ByVal value As Integer?)
            _CodChecklistAvaliacaoGrupo = value
        End Set
    End Property

    Public Property CodChecklistAvaliacao As Integer?
        Get
            Return _CodChecklistAvaliacao
        End Get
        Set(ByVal value As Integer?)
            _CodChecklistAvaliacao = value
        End Set
    End Property

    ''' <summary>
    ''' Reloads the cached group when there is no cache, no key, a cached object without a key, or a
    ''' key mismatch. Example: the cache holds group 7 and _CodChecklistGrupo is set to 9, so the
    ''' comparison differs and Carrega(9) refills the same instance; if both are 7, nothing is
    ''' loaded. With no key, an empty BOChecklistGrupo is returned.
    ''' </summary>
    Public ReadOnly Property ChecklistGrupo As BOChecklistGrupo
        Get
            Dim CarregaObj As Boolean = False
            If _refCodChecklistGrupo Is Nothing Then
                _refCodChecklistGrupo = New BOChecklistGrupo
                CarregaObj = True
            End If
            If Not CarregaObj And Not _CodChecklistGrupo.HasValue Then
                CarregaObj = True
            End If
            If Not CarregaObj And Not _refCodChecklistGrupo.CodChecklistGrupo.HasValue Then
                CarregaObj = True
            End If
            If Not CarregaObj Then
                ' This is reached only when both keys have values, so .Value cannot throw here.
                If _refCodChecklistGrupo.CodChecklistGrupo.Value <> _CodChecklistGrupo.Value Then
                    CarregaObj = True
                End If
            End If
            If CarregaObj Then
                If Not _CodChecklistGrupo.HasValue Then
                    _refCodChecklistGrupo = New BOChecklistGrupo
                Else
                    ' Carrega runs outside any caller transaction, since Nothing is passed.
                    _refCodChecklistGrupo.Carrega(_CodChecklistGrupo.Value, Nothing)
                End If
            End If
            Return _refCodChecklistGrupo
        End Get
    End Property

    ''' <summary>
    ''' Applies the same reload rules as ChecklistGrupo, to the evaluation key and its cached
    ''' object.
    ''' </summary>
    Public ReadOnly Property ChecklistAvaliacao As BOChecklistAvaliacao
        Get
            Dim CarregaObj As Boolean = False
            If _refCodChecklistAvaliacao Is Nothing Then
                _refCodChecklistAvaliacao = New BOChecklistAvaliacao
                CarregaObj = True
            End If
            If Not CarregaObj And Not _CodChecklistAvaliacao.HasValue Then
                CarregaObj = True
            End If
            If Not CarregaObj And Not _refCodChecklistAvaliacao.CodChecklistAvaliacao.HasValue Then
                CarregaObj = True
            End If
            If Not CarregaObj Then
                If _refCodChecklistAvaliacao.CodChecklistAvaliacao.Value <> _CodChecklistAvaliacao.Value Then
                    CarregaObj = True
                End If
            End If
            If CarregaObj Then
                If Not _CodChecklistAvaliacao.HasValue Then
                    _refCodChecklistAvaliacao = New BOChecklistAvaliacao
                Else
                    _refCodChecklistAvaliacao.Carrega(_CodChecklistAvaliacao.Value, Nothing)
                End If
            End If
            Return _refCodChecklistAvaliacao
        End Get
    End Property

    Public Property Lacrado As Boolean?
        Get
            Return _Lacrado
        End Get
        Set(ByVal value As Boolean?)
            _Lacrado = value
        End Set
    End Property

    Public Property Lacre As String
        Get
            Return _Lacre
        End Get
        Set(ByVal value As String)
            ' For a null value, value?.Length is Nothing, so the comparison is not True and
            ' Nothing is stored. A 16-character string throws, while 15 characters are accepted.
            If value?.Length > 15 Then
                Throw New ApplicationException($"{Valor("frmChecklistAvaliacoesGruposColLacre")} só pode aceitar valores de até 15 caracteres. O valor '{value}' não é válido.")
            End If
            _Lacre = value
        End Set
    End Property

    Public Property Tstamp As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Integer?)
            _Tstamp = value
        End Set
    End Property

#End Region 'Propriedades públicas

#Region "Métodos públicos"

#Region "Carrega"
    ''' <summary>
    ''' Fills this instance by its own key and returns the Boolean from
    ''' DBChecklistAvaliacaoGrupo.Carrega.
    ''' </summary>
    Public Function Carrega(ByVal CodChecklistAvaliacaoGrupo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBChecklistAvaliacaoGrupo.Carrega(Me, CodChecklistAvaliacaoGrupo, Trans)
    End Function

    ''' <summary>
    ''' Looks the record up by the evaluation and group pair instead of its own key, converting the
    ''' data layer's result with CBool.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodChecklistAvaliacao As Integer, ByVal CodChecklistGrupo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return CBool(DBChecklistAvaliacaoGrupo.CarregaAK1(Me, CodChecklistAvaliacao, CodChecklistGrupo, Trans))
    End Function

    ''' <summary>
    ''' Behaves as CarregaListaAK1Excecao with Nothing as the exception list; nMaxReg defaults to 0
    ''' and is passed on unchanged.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroChecklistAvaliacaoGrupo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBChecklistAvaliacaoGrupo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistAvaliacaoGrupo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBChecklistAvaliacaoGrupo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistAvaliacaoGrupo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistAvaliacaoGrupo()
        Return DBChecklistAvaliacaoGrupo.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
#End Region ' Carrega

#Region "Salva"
    ''' <summary>
    ''' Checks run in this order: evaluation key, group key, Lacrado, then Lacre. The record reaches
    ''' the data layer only if every check passes.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodChecklistAvaliacao.HasValue Then
            Throw New ApplicationException($"{Valor("frmChecklistAvaliacoesGruposColCodChecklistAvaliacao")}: Campo obrigatório não preenchido.")
        End If
        If Not _CodChecklistGrupo.HasValue Then
            Throw New ApplicationException($"{Valor("frmChecklistAvaliacoesGruposColCodChecklistGrupo")}: Campo obrigatório não preenchido.")
        End If
        If Not _Lacrado.HasValue Then
            Throw New ApplicationException($"{Valor("frmChecklistAvaliacoesGruposColLacrado")}: Campo obrigatório não preenchido.")
        End If
        ' _Lacrado has a value by now, so AndAlso tests Lacre only when it is True. Seal text made
        ' only of spaces counts as missing, while an unsealed link may have no text.
        If _Lacrado AndAlso String.IsNullOrWhiteSpace(_Lacre) Then
            Throw New ApplicationException($"{Valor("frmChecklistAvaliacoesGruposColLacre")}: Campo obrigatório não preenchido quando lacrado.")
        End If
        DBChecklistAvaliacaoGrupo.Salva(Me, Trans)
    End Sub

#End Region ' Salva

#Region "Remove"
    ''' <summary>
    ''' Both the key and Tstamp must be present; if either is missing, the same not-saved message is
    ''' raised before the data layer is called.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodChecklistAvaliacaoGrupo.HasValue Then
            Throw New ApplicationException($"Este {Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException($"Este {Valor("TabCHECKLIST_AVALIACOES_GRUPOSSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBChecklistAvaliacaoGrupo.Remove(Me, Trans)
    End Sub

#End Region ' Remove

#End Region 'Métodos públicos

#Region "Métodos protegidos"

    ''' <summary>
    ''' Sets keys and flags to Nothing but sets _Lacre to String.Empty. Dropping the cached
    ''' references makes the next property read rebuild them from the keys.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodChecklistGrupo = Nothing
        _CodChecklistAvaliacaoGrupo = Nothing
        _CodChecklistAvaliacao = Nothing
        _Lacrado = Nothing
        _Lacre = String.Empty
        _refCodChecklistGrupo = Nothing
        _refCodChecklistAvaliacao = Nothing
        _Tstamp = Nothing
    End Sub

#End Region 'Métodos protegidos

End Class
End Namespace
