' Records that a user accepted a checklist term, with the time of acceptance, and persists it
' through DBChecklistTermoAceito. The user and the term are stored as codes. ChecklistTermo and
' Usuario lazily load and cache the matching BOChecklistTermo and BOUsuario, and reload whenever
' the cached object's code no longer matches the stored one. Salva requires both codes and Remove
' requires the key and Tstamp. AceitaTermo builds and saves a new acceptance stamped with the
' current time.
Namespace Checklist
    Public Class BOChecklistTermoAceito

#Region "Variáveis Internas"

        Protected Friend _CodChecklistTermo As Nullable(Of Int32)
        ''' <summary>
        ''' Variável interna ChecklistTermo da classe BOChecklistTermoAceito
        ''' Guarda um objeto da classe BOChecklistTermo
        ''' Default: Nothing
        ''' </summary>
        Protected Friend _refCodChecklistTermo As BOChecklistTermo = Nothing
        Protected Friend _CodChecklistTermoAceito As Nullable(Of Int32)
        Protected Friend _CodUsuario As Nullable(Of Int32)
        ''' <summary>
        ''' Variável interna Usuário da classe BOChecklistTermoAceito
        ''' Guarda um objeto da classe BOUsuario
        ''' Default: Nothing
        ''' </summary>
        Protected Friend _refCodUsuario As BOUsuario = Nothing
        Protected Friend _Datahora As Nullable(Of DateTime)
        Protected Friend _Tstamp As Nullable(Of Int32)

#End Region
#Region "Propriedades"

        Public Property CodChecklistTermo() As Nullable(Of Int32)
            Get
                Return _CodChecklistTermo
            End Get
            Set(ByVal Value As Nullable(Of Int32))
                _CodChecklistTermo = Value
            End Set
        End Property
        ''' <summary>
        ''' Lazily loads the term for _CodChecklistTermo and keeps it in _refCodChecklistTermo. It
        ''' reloads when nothing is cached, when either code is empty, or when the codes differ. For
        ''' example, a cached term 5 with CodChecklistTermo now 7 reloads term 7 into the same
        ''' instance. With no code, a fresh empty BOChecklistTermo is returned instead.
        ''' </summary>
        Public ReadOnly Property ChecklistTermo() As BOChecklistTermo
            Get
                Dim Recarrega As Boolean = False
                If _refCodChecklistTermo Is Nothing Then
                    _refCodChecklistTermo = New BOChecklistTermo
                    Recarrega = True
                End If
                If Not Recarrega And Not _CodChecklistTermo.HasValue Then
                    Recarrega = True
                End If
                If Not Recarrega And Not _refCodChecklistTermo.CodChecklistTermo.HasValue Then
                    Recarrega = True
                End If
                If Not Recarrega Then
                    ' Both codes are known to have values at this point, so .Value cannot throw.
                    If _refCodChecklistTermo.CodChecklistTermo.Value <> _CodChecklistTermo.Value Then
                        Recarrega = True
                    End If
                End If
                If Recarrega Then
                    If _CodChecklistTermo.HasValue = False Then
                        _refCodChecklistTermo = New BOChecklistTermo
                    Else
                        ' Carrega runs without the caller's transaction and its Boolean result is
                        ' not used, so a missing row still returns this same instance.
                        _refCodChecklistTermo.Carrega(_CodChecklistTermo.Value)
                    End If
                End If
                Return _refCodChecklistTermo
            End Get
        End Property
        Public Property CodChecklistTermoAceito() As Nullable(Of Int32)
            Get
                Return _CodChecklistTermoAceito
            End Get
            Set(ByVal Value As Nullable(Of Int32))
                _CodChecklistTermoAceito = Value
            End Set
        End Property
        Public Property CodUsuario() As Nullable(Of Int32)
            Get
                Return _CodUsuario
            End Get
            Set(ByVal Value As Nullable(Of Int32))
                _CodUsuario = Value
            End Set
        End Property
        ''' <summary>
        ''' Applies the same caching and reload rule as ChecklistTermo, here to the user code and
        ''' BOUsuario.
        ''' </summary>
        Public ReadOnly Property Usuario() As BOUsuario
            Get
                Dim Recarrega As Boolean = False
                If _refCodUsuario Is Nothing Then
                    _refCodUsuario = New BOUsuario
                    Recarrega = True
                End If
                If Not Recarrega And Not _CodUsuario.HasValue Then
                    Recarrega = True
                End If
                If Not Recarrega And Not _refCodUsuario.CodUsuario.HasValue Then
                    Recarrega = True
                End If
                If Not Recarrega Then
                    If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then
                        Recarrega = True
                    End If
                End If
                If Recarrega Then
                    If _CodUsuario.HasValue = False Then
                        _refCodUsuario = New BOUsuario
                    Else
                        _refCodUsuario.Carrega(_CodUsuario.Value)
                    End If
                End If
                Return _refCodUsuario
            End Get
        End Property
        Public Property Datahora() As Nullable(Of DateTime)
            Get
                Return _Datahora
            End Get
            Set(ByVal Value As Nullable(Of DateTime))
                _Datahora = Value
            End Set
        End Property
        Public Property Tstamp() As Nullable(Of Int32)
            Get
                Return _Tstamp
            End Get
            Set(ByVal Value As Nullable(Of Int32))
                _Tstamp = Value
            End Set
        End Property

#End Region
#Region "Rotinas Internas"

        ''' <summary>
        ''' Clears both codes and their cached objects, so the next getter access starts from a new
        ''' object.
        ''' </summary>
        Protected Sub ZeraObjeto()
            _CodUsuario = Nothing
            _refCodUsuario = Nothing
            _CodChecklistTermo = Nothing
            _refCodChecklistTermo = Nothing
            _CodChecklistTermoAceito = Nothing
            _Datahora = Nothing
            _Tstamp = Nothing
        End Sub

#End Region
#Region "Carrega"

        Public Function Carrega(CodChecklistTermoAceito As Int32, Optional Trans As Object = Nothing) As Boolean
            Return DBChecklistTermoAceito.Carrega(Me, CodChecklistTermoAceito, Trans)
        End Function

        ''' <summary>
        ''' Looks up the acceptance by the pair of user and term codes instead of by its own key.
        ''' </summary>
        Public Function CarregaAK1(CodUsuario As Int32, CodChecklistTermo As Int32, Optional Trans As Object = Nothing) As Boolean
            Return DBChecklistTermoAceito.CarregaAK1(Me, CodUsuario, CodChecklistTermo, Trans)
        End Function

#End Region
#Region "CarregaLista"

        Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroChecklistTermoAceito, Optional nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing)
            ' Delegates with Nothing as the exception list.
            DBChecklistTermoAceito.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
        End Sub

        Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroChecklistTermoAceito, oExceptionList As Object, Optional nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing)
            DBChecklistTermoAceito.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
        End Sub

        Public Shared Function CarregaArray(Filtro As FiltroChecklistTermoAceito, Optional nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing) As BOChecklistTermoAceito()
            Return DBChecklistTermoAceito.CarregaArray(Filtro, nMaxReg, Trans)
        End Function


#End Region
#Region "Salva"

        Public Sub Salva(Optional Trans As Object = Nothing)
            Dim Msg As String
            ' Only the two codes are required; Datahora is not checked here. Is Nothing on a
            ' Nullable is true when it has no value.
            If _CodUsuario Is Nothing Then
                Msg = "Usuário : Campo obrigatório não preenchido."
                Throw New ApplicationException(Msg)
            End If
            If _CodChecklistTermo Is Nothing Then
                Msg = "Termo: Campo obrigatório não preenchido."
                Throw New ApplicationException(Msg)
            End If
            DBChecklistTermoAceito.Salva(Me, Trans)
        End Sub

#End Region
#Region "Remove Me"

        Public Sub Remove(Optional Trans As Object = Nothing)
            ' The key and Tstamp must both be present, and the message is the same either way.
            If Not _CodChecklistTermoAceito.HasValue Then
                Dim Msg As String = "Este termo ainda não foi salvo no banco de dados para poder ser removido."
                Throw New ApplicationException(Msg)
            End If
            If Not _Tstamp.HasValue Then
                Dim Msg As String = "Este termo ainda não foi salvo no banco de dados para poder ser removido."
                Throw New ApplicationException(Msg)
            End If
            DBChecklistTermoAceito.Remove(Me, Trans)
        End Sub

#End Region
#Region "Métodos Próprios"
        ''' <summary>
        ''' Saves a new acceptance for the given user and term, stamped with
        ''' EVTADOR.BOMisc.DataHoraAtual and written without a transaction. Both arguments are
        ''' non-nullable Integers, so the required-code checks in Salva always pass here. The Catch
        ''' only rethrows, so data-layer errors reach the caller unchanged.
        ''' </summary>
        Public Shared Sub AceitaTermo(CodUsuario As Integer, CodChecklistTermo As Integer)
            Try
                Dim oTermoAceito As New BOChecklistTermoAceito
                With oTermoAceito
                    .CodUsuario = CodUsuario
                    .CodChecklistTermo = CodChecklistTermo
                    .Datahora = EVTADOR.BOMisc.DataHoraAtual
                End With
                oTermoAceito.Salva()
            Catch ex As Exception
                Throw
            End Try
        End Sub
#End Region
#Region "Métodos Próprios Fim"
#End Region

    End Class
End Namespace
