' Models an SOS record that links a Chamado to a completed SOS call and carries three notification
' codes and an identifier of up to 50 characters. Loading, listing, saving and removing all go
' through DBSOSChamado. Salva and Remove first check the required fields. The two linked objects
' are cached in the _ref fields and built lazily by read-only properties. Those properties reload
' whenever the stored code and the cached object's code disagree. Carrega discards both caches so
' the next access rebuilds them from the freshly loaded codes.
Imports System.Collections.Generic
Imports System.Data

Namespace SOSDaldaren

    Public Class BOSOSChamado
    #Region "Propriedades CodChamado e Chamado"

        ''' <summary>
        ''' Defaults to Producao and is exposed through CurrentDB. ZeraObjeto leaves it as it is, so
        ''' a reset object keeps its chosen database.
        ''' </summary>
        Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
        Public Property CurrentDB() As eDatabases
            Get
                Return _DefaultDB
            End Get
            Set(value As eDatabases)
                _DefaultDB = value
            End Set
        End Property


        Protected Friend _CodChamado As Nullable(Of Integer)
        Public Property CodChamado() As Nullable(Of Integer)
            Get
                Return _CodChamado
            End Get
            Set(ByVal Value As Nullable(Of Integer))
                _CodChamado = Value
            End Set
        End Property

        ''' <summary>
        ''' Cached Chamado for _CodChamado. It stays Nothing until the Chamado property is first
        ''' read, and Carrega sets it back to Nothing.
        ''' </summary>
        Protected Friend _refCodChamado As BOChamado
        Public ReadOnly Property Chamado() As BOChamado
            Get
                ' The cache is reloaded when it was just created, when _CodChamado is empty, when
                ' the cached object has no code, or when the two codes differ. VB's And does not
                ' short-circuit, but every operand here can be evaluated safely: the cache was
                ' assigned above, and .Value is read only after both HasValue checks have passed.
                ' For example, if CodChamado is set to 12 while the cache holds chamado 7, the
                ' codes differ and Carrega(12) refills the existing instance.
                Dim carregaChamado As Boolean
                carregaChamado = False
                If _refCodChamado Is Nothing Then
                    _refCodChamado = New BOChamado()
                    carregaChamado = True
                End If
                If Not carregaChamado And Not _CodChamado.HasValue Then
                    carregaChamado = True
                End If
                If Not carregaChamado And Not _refCodChamado.CodChamado.HasValue Then
                    carregaChamado = True
                End If
                If Not carregaChamado Then

                    If Not _refCodChamado.CodChamado.Value = _CodChamado.Value Then
                        carregaChamado = True
                    End If
                End If
                If carregaChamado Then
                    ' With no code, a new empty BOChamado replaces the cache. Because an empty
                    ' code always forces this branch, each read made while CodChamado is Nothing
                    ' returns a different empty instance.
                    If Not _CodChamado.HasValue Then
                        _refCodChamado = New BOChamado
                    Else
                        _refCodChamado.Carrega(_CodChamado.Value, Nothing, Nothing)
                    End If
                End If
                Return _refCodChamado
            End Get
        End Property

    #End Region ' Propriedades CodChamado e Chamado

        Protected Friend _CodSosChamado As System.Nullable(Of Integer)
        Protected Friend _CodSosLigacaoCompletada As System.Nullable(Of Integer)
        Protected Friend _NotificacaoAbertura As Nullable(Of Integer)
        Protected Friend _NotificacaoAvaliacao As Nullable(Of Integer)
        Protected Friend _NotificacaoBoletim As Nullable(Of Integer)

        Public Property CodSosChamado() As System.Nullable(Of Integer)
            Get
                Return _CodSosChamado
            End Get
            Set(ByVal Value As System.Nullable(Of Integer))
                _CodSosChamado = Value
            End Set
        End Property

        Public Property CodSosLigacaoCompletada() As System.Nullable(Of Integer)
            Get
                Return _CodSosLigacaoCompletada
            End Get
            Set(ByVal Value As System.Nullable(Of Integer))
                _CodSosLigacaoCompletada = Value
            End Set
        End Property

        Protected Friend _refCodSosLigacaoCompletada As BOSOSLigacaoCompletada
        ''' <summary>
        ''' Follows the same lazy-reload rule as Chamado, keyed on CodSosLigacaoCompletada. A
        ''' non-empty code is loaded with Carrega(code, Nothing), and an empty code yields a fresh
        ''' empty BOSOSLigacaoCompletada on each read.
        ''' </summary>
        Public ReadOnly Property SoLigacaoCompletada() As BOSOSLigacaoCompletada
            Get
                Dim carregaSosLigacaoCompletada As Boolean
                carregaSosLigacaoCompletada = False
                If _refCodSosLigacaoCompletada Is Nothing Then
                    _refCodSosLigacaoCompletada = New BOSOSLigacaoCompletada
                    carregaSosLigacaoCompletada = True
                End If
                If Not carregaSosLigacaoCompletada And Not _CodSosLigacaoCompletada.HasValue Then
                    carregaSosLigacaoCompletada = True
                End If
                If Not carregaSosLigacaoCompletada And Not _refCodSosLigacaoCompletada.CodSosLigacaoCompletada.HasValue Then
                    carregaSosLigacaoCompletada = True
                End If
                If Not carregaSosLigacaoCompletada Then

                    If Not _refCodSosLigacaoCompletada.CodSosLigacaoCompletada.Value = _CodSosLigacaoCompletada.Value Then
                        carregaSosLigacaoCompletada = True
                    End If
                End If
                If carregaSosLigacaoCompletada Then
                    If Not _CodSosLigacaoCompletada.HasValue Then
                        _refCodSosLigacaoCompletada = New BOSOSLigacaoCompletada
                    Else
                        _refCodSosLigacaoCompletada.Carrega(_CodSosLigacaoCompletada.Value, Nothing)
                    End If
                End If
                Return _refCodSosLigacaoCompletada
            End Get
        End Property

        Public Property NotificacaoAbertura() As Nullable(Of Integer)
            Get
                Return _NotificacaoAbertura
            End Get
            Set(ByVal value As Nullable(Of Integer))
                _NotificacaoAbertura = value
            End Set
        End Property

        Public Property NotificacaoAvaliacao() As Nullable(Of Integer)
            Get
                Return _NotificacaoAvaliacao
            End Get
            Set(ByVal value As Nullable(Of Integer))
                _NotificacaoAvaliacao = value
            End Set
        End Property

        Public Property NotificacaoBoletim() As Nullable(Of Integer)
            Get
                Return _NotificacaoBoletim
            End Get
            Set(ByVal value As Nullable(Of Integer))
                _NotificacaoBoletim = value
            End Set
        End Property

        Protected Friend _Identificador As String
        Public Property Identificador() As String
            Get
                Return _Identificador
            End Get
            Set(ByVal value As String)
                ' The length is checked before the value is stored, so an oversized value never
                ' replaces the current one. A 50-character value is accepted; a 51-character value
                ' throws, and the message quotes the rejected text.
                If value.Length > 50 Then Throw New ApplicationException(String.Format("Identificador só pode aceitar valores de até 50 caracteres. O valor '{0}' não é válido.", value))
                _Identificador = value
            End Set
        End Property

        ''' <summary>
        ''' Puts every field except _DefaultDB back to empty. Both caches are dropped so they reload
        ''' on next access, and Identificador becomes String.Empty, which Salva rejects until a real
        ''' value is set.
        ''' </summary>
        Protected Sub ZeraObjeto()
            _CodChamado = New Nullable(Of Integer)
            _refCodChamado = Nothing
            _CodSosChamado = New System.Nullable(Of Integer)
            _CodSosLigacaoCompletada = New System.Nullable(Of Integer)
            _refCodSosLigacaoCompletada = Nothing
            _NotificacaoAbertura = New Nullable(Of Integer)
            _NotificacaoAvaliacao = New Nullable(Of Integer)
            _NotificacaoBoletim = New Nullable(Of Integer)
            _Identificador = String.Empty
        End Sub

        ''' <summary>
        ''' Returns DBSOSChamado's success flag. The caches are cleared after loading, even when the
        ''' codes did not change, so Chamado and SoLigacaoCompletada never hand back objects read
        ''' before this load.
        ''' </summary>
        Public Function Carrega(ByVal CodSosChamado As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
            Carrega = DBSOSChamado.Carrega(Me, CodSosChamado, Trans)
            _refCodChamado = Nothing
            _refCodSosLigacaoCompletada = Nothing
        End Function

        ''' <summary>
        ''' Returns an array shaped by the filter, with a row cap that defaults to 0 and a database
        ''' that defaults to Producao. CarregaDT below takes no database argument.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroSOSChamado, Optional ByVal nMaxReg As Integer = 0, Optional database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOSOSChamado()
            Return DBSOSChamado.CarregaArray(Filtro, nMaxReg, database, Trans)
        End Function

        Public Shared Function CarregaDT(ByVal Filtro As FiltroSOSChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
            Return DBSOSChamado.CarregaDT(Filtro, nMaxReg, Trans)
        End Function

        ''' <summary>
        ''' The checks run in order and the first missing field throws: CodChamado, then
        ''' CodSosLigacaoCompletada, then Identificador. VB string equality treats Nothing as equal
        ''' to String.Empty, so an identifier that is Nothing is rejected as well. CodSosChamado is
        ''' not required here.
        ''' </summary>
        Public Sub Salva(Optional ByVal Trans As Object = Nothing)
            If Not _CodChamado.HasValue Then _
                Throw New ApplicationException("Chamado : Campo obrigatório não preenchido.")
            If Not _CodSosLigacaoCompletada.HasValue Then _
                Throw New ApplicationException("SOS Ligação Completada : Campo obrigatório não preenchido.")
            If _Identificador = String.Empty Then _
                Throw New ApplicationException("Identificador: Campo obrigatório não preenchido.")
            DBSOSChamado.Salva(Me, Trans)
        End Sub

        ''' <summary>
        ''' Only a record that already has its CodSosChamado key can be removed; otherwise an
        ''' ApplicationException is thrown before the database is touched.
        ''' </summary>
        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            If Not _CodSosChamado.HasValue Then _
                Throw New ApplicationException("Este soschamado ainda não foi salvo no banco de dados para poder ser removido.")
            DBSOSChamado.Remove(Me, Trans)
        End Sub

        ''' <summary>
        ''' Lists the open SOS records carrying this identifier, using the default cap and Producao.
        ''' Sorting CodChamado descending and taking the first gives the highest code: for chamados
        ''' 5, 9 and 7 it returns 9. With no matches, FirstOrDefault returns an empty Nullable.
        ''' </summary>
        Public Shared Function BuscaChamadoAberto(identificador As String, numeroCarteira As String) As Nullable(Of Integer)
            Dim lista As List(Of BOSOSChamado) = CarregaArray(New FiltroSOSChamado() With {
                    .ChamadoAberto = True,
                    .Identificador = identificador}).ToList()

            Return (From x As BOSOSChamado In lista Order By x.CodChamado Descending Select x.CodChamado).FirstOrDefault()
        End Function

    End Class

End Namespace
