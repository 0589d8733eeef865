' Represents one checklist type record. The property setters and Salva do the validation, while
' loading, listing, saving and removing go to DBChecklistTipo along with an optional transaction
' object. Salva checks the required fields. AvaliaUso then reloads the stored copy of the record
' and refuses a change of TipoObjeto when groups or evaluations already refer to this type, and
' only after that does the write happen. AssociadoAGrupos and Avaliado are existence tests that
' fetch at most one related row each, and AvaliaUso relies on both.
Option Explicit On


Namespace Checklist
    Public Class BOChecklistTipo
        ''' <summary>
        ''' These fields are Protected Friend, so code in the same assembly can assign them
        ''' directly, and such assignments skip the setter checks below, such as the 20-character
        ''' limit on Nome.
        ''' </summary>
        Protected Friend _Ativo As System.Nullable(Of Boolean)
        Protected Friend _CodChecklistTipo As System.Nullable(Of Int32)
        Protected Friend _Nome As String
        Protected Friend _TipoObjeto As System.Nullable(Of Int32)
        Protected Friend _Tstamp As System.Nullable(Of Int32)

        Public Property Ativo() As System.Nullable(Of Boolean)
            Get
                Return _Ativo
            End Get
            Set(ByVal Value As System.Nullable(Of Boolean))
                _Ativo = Value
            End Set
        End Property
        Public Property CodChecklistTipo() As System.Nullable(Of Int32)
            Get
                Return _CodChecklistTipo
            End Get
            Set(ByVal Value As System.Nullable(Of Int32))
                _CodChecklistTipo = Value
            End Set
        End Property
        Public Property Nome() As String
            Get
                Return _Nome
            End Get
            Set(ByVal Value As String)
                ' When Value is Nothing, Value?.Length is Nothing and the comparison is not True,
                ' so Nothing is accepted; a 20-character name passes and a 21-character one
                ' throws.
                If Value?.Length > 20 Then
                    Throw New ApplicationException($"Nome só pode aceitar valores de até 20 caracteres. O valor '{Value}' não é válido.")
                End If
                _Nome = Value
            End Set
        End Property
        Public Property TipoObjeto() As System.Nullable(Of Int32)
            Get
                Return _TipoObjeto
            End Get
            Set(ByVal Value As System.Nullable(Of Int32))
                _TipoObjeto = Value
            End Set
        End Property
        Public Property Tstamp() As System.Nullable(Of Int32)
            Get
                Return _Tstamp
            End Get
            Set(ByVal Value As System.Nullable(Of Int32))
                _Tstamp = Value
            End Set
        End Property

        ''' <summary>
        ''' Existence test that takes an optional transaction; a type that has no code yet reports
        ''' False without querying anything.
        ''' </summary>
        Public ReadOnly Property AssociadoAGrupos(Optional ByVal trans As Object = Nothing) As Boolean
            Get
                If Me.CodChecklistTipo.HasValue Then
                    Dim oFiltro As New FiltroChecklistGrupoTipo
                    oFiltro.CodChecklistTipo = Me.CodChecklistTipo

                    ' Passing 1 as the record limit keeps the query to at most one row, which is
                    ' enough to tell whether any link exists.
                    Return BOChecklistGrupoTipo.CarregaArray(oFiltro, 1, trans).Count > 0
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as AssociadoAGrupos, but it looks for evaluations of this type instead of
        ''' group links.
        ''' </summary>
        Public ReadOnly Property Avaliado(Optional ByVal trans As Object = Nothing) As Boolean
            Get
                If Me.CodChecklistTipo.HasValue Then
                    Dim oFiltro As New FiltroChecklistAvaliacao
                    oFiltro.CodChecklistTipo = Me.CodChecklistTipo

                    Return BOChecklistAvaliacao.CarregaArray(oFiltro, 1, trans).Count > 0
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Nome is reset to an empty string rather than Nothing, and Salva still treats that as
        ''' missing.
        ''' </summary>
        Protected Sub ZeraObjeto()
            _Ativo = Nothing
            _CodChecklistTipo = Nothing
            _Nome = String.Empty
            _TipoObjeto = Nothing
            _Tstamp = Nothing
        End Sub
        Public Function Carrega(CodChecklistTipo As System.Int32, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBChecklistTipo.Carrega(Me, CodChecklistTipo, Trans)
        End Function
        Public Function CarregaAK1(FiltroNome As System.String, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBChecklistTipo.CarregaAK1(Me, FiltroNome, Trans)
        End Function

        ''' <summary>
        ''' The plain list load is the exception variant called with Nothing as the exception list.
        ''' </summary>
        Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroChecklistTipo, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
            DBChecklistTipo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
        End Sub
        Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistTipo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
            DBChecklistTipo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
        End Sub
        Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistTipo, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistTipo()
            Return DBChecklistTipo.CarregaArray(Filtro, nMaxReg, Trans)
        End Function
        ''' <summary>
        ''' The order matters: required fields first, then the usage check against the stored row,
        ''' then the write, so any check that throws stops this call before it writes anything.
        ''' </summary>
        Public Sub Salva(Optional ByVal Trans As Object = Nothing)

            ' A name made only of whitespace counts as missing even though it fits the length
            ' limit.
            If String.IsNullOrWhiteSpace(_Nome) Then
                Throw New ApplicationException($"{TeldeRex.ML.Valor("frmChecklistTiposColNome")}: Campo obrigatório não preenchido.")
            End If
            If Not _TipoObjeto.HasValue Then
                Throw New ApplicationException($"{TeldeRex.ML.Valor("frmChecklistTiposColTipoObjeto")}: Campo obrigatório não preenchido.")
            End If
            If Not _Ativo.HasValue Then
                Throw New ApplicationException($"{TeldeRex.ML.Valor("frmChecklistTiposColAtivo")}: Campo obrigatório não preenchido.")
            End If

            ' This must run before the write, because it compares the pending values against the
            ' row as it is currently stored.
            AvaliaUso(Trans)

            DBChecklistTipo.Salva(Me, Trans)
        End Sub

        Private Sub AvaliaUso(trans As Object)
            ' A new record has no code yet, so there is no stored row to compare against and the
            ' check is skipped.
            If Me.CodChecklistTipo.HasValue Then

                ' A separate instance is loaded so the pending values on Me stay intact for the
                ' comparison and for the later write.
                Dim oChecklistTipo As New BOChecklistTipo
                oChecklistTipo.Carrega(Me.CodChecklistTipo, trans)

                If BOMisc.Mudou(oChecklistTipo.TipoObjeto, Me.TipoObjeto) Then
                    ' Groups are checked first, so when a type has both groups and evaluations the
                    ' group message is the one shown.
                    If Me.AssociadoAGrupos(trans) Then
                        Throw New ApplicationException($"{TeldeRex.ML.Valor("frmChecklistTiposColTipoObjeto")}: Não pode ser alterado. Existem grupos associados a este tipo.")
                    ElseIf Me.Avaliado(trans) Then
                        Throw New ApplicationException($"{TeldeRex.ML.Valor("frmChecklistTiposColTipoObjeto")}: Não pode ser alterado pois tipo possui avaliações.")
                    End If
                End If


            End If
        End Sub
        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            ' Both the code and the timestamp must be present; if either is missing the same
            ' message is shown.
            If Not _CodChecklistTipo.HasValue Then
                Throw New ApplicationException($"Este {TeldeRex.ML.Valor("TabCHECKLIST_TIPOSSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
            End If
            If Not _Tstamp.HasValue Then
                Throw New ApplicationException($"Este {TeldeRex.ML.Valor("TabCHECKLIST_TIPOSSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
            End If

            DBChecklistTipo.Remove(Me, Trans)
        End Sub

        Public Shared Function ExistemChecklistsAResponder(CodUsuario As Integer, CodTipoEquipe As Integer, Optional Trans As Object = Nothing) As Boolean
            Return DBChecklistTipo.ExistemChecklistsAResponder(CodUsuario, CodTipoEquipe, Trans)
        End Function

        Public Shared Function ChecklistsAResponder(CodUsuario As Integer, CodTipoEquipe As Integer, Optional Trans As Object = Nothing) As List(Of BOChecklistTipo)
            Return DBChecklistTipo.ChecklistsAResponder(CodUsuario, CodTipoEquipe, Trans)
        End Function
    End Class
End Namespace
