' Holds one transport-call row as private backing fields exposed through pass-through properties
' that neither validate nor transform values. The two shared functions delegate querying and
' counting to DBChamadoTransporte, forwarding the filter, the record cap and the database. The
' database defaults to Producao when the caller omits it.
Namespace SAPHUS
    Public Class BOChamadoTransporte
        Private _CnesDestino As String
        Private _CnesOrigem As String
        ''' <summary>
        ''' CodChamado and CodPaciente are non-nullable Integers, so an unset instance reports 0
        ''' rather than Nothing.
        ''' </summary>
        Private _CodChamado As Integer
        Private _CodPaciente As Integer
        ''' <summary>
        ''' Both DateTime fields are non-nullable and hold the default DateTime value until they are
        ''' assigned.
        ''' </summary>
        Private _Datahora As DateTime
        ''' <summary>
        ''' Severity is nullable, unlike Situacao. A row without severity can therefore be told
        ''' apart from one that has a value.
        ''' </summary>
        Private _Gravidade As eGravidades?
        Private _HoraInicio As DateTime
        ''' <summary>
        ''' Both entry-port identifiers are nullable Guids, so either side of the transport may be
        ''' absent.
        ''' </summary>
        Private _IdESPortaEntradaDestino As System.Nullable(Of Guid)
        Private _IdESPortaEntradaOrigem As System.Nullable(Of Guid)
        Private _NomePaciente As String
        ''' <summary>
        ''' Situacao is non-nullable and holds the enum's zero value until it is set.
        ''' </summary>
        Private _Situacao As eSituacaoChamado
        ''' <summary>
        ''' BairroDestino and MunicipioDestino are nullable Integers, so a destination can lack
        ''' either code.
        ''' </summary>
        Private _BairroDestino As Integer?
        Private _MunicipioDestino As Integer?

        Public Property CnesDestino() As String
            Get
                Return _CnesDestino
            End Get
            Set(ByVal Value As String)
                _CnesDestino = Value
            End Set
        End Property

        Public Property CnesOrigem() As String
            Get
                Return _CnesOrigem
            End Get
            Set(ByVal Value As String)
                _CnesOrigem = Value
            End Set
        End Property

        Public Property CodChamado() As Integer
            Get
                Return _CodChamado
            End Get
            Set(ByVal Value As Integer)
                _CodChamado = Value
            End Set
        End Property

        Public Property CodPaciente() As Integer
            Get
                Return _CodPaciente
            End Get
            Set(ByVal Value As Integer)
                _CodPaciente = Value
            End Set
        End Property

        Public Property Datahora() As DateTime
            Get
                Return _Datahora
            End Get
            Set(ByVal Value As DateTime)
                _Datahora = Value
            End Set
        End Property

        Public Property Gravidade() As eGravidades?
            Get
                Return _Gravidade
            End Get
            Set(ByVal Value As eGravidades?)
                _Gravidade = Value
            End Set
        End Property

        Public Property HoraInicio() As DateTime
            Get
                Return _HoraInicio
            End Get
            Set(ByVal Value As DateTime)
                _HoraInicio = Value
            End Set
        End Property

        Public Property IdESPortaEntradaDestino() As System.Nullable(Of Guid)
            Get
                Return _IdESPortaEntradaDestino
            End Get
            Set(ByVal Value As System.Nullable(Of Guid))
                _IdESPortaEntradaDestino = Value
            End Set
        End Property

        Public Property IdESPortaEntradaOrigem() As System.Nullable(Of Guid)
            Get
                Return _IdESPortaEntradaOrigem
            End Get
            Set(ByVal Value As System.Nullable(Of Guid))
                _IdESPortaEntradaOrigem = Value
            End Set
        End Property

        Public Property NomePaciente() As String
            Get
                Return _NomePaciente
            End Get
            Set(ByVal Value As String)
                _NomePaciente = Value
            End Set
        End Property

        Public Property Situacao() As eSituacaoChamado
            Get
                Return _Situacao
            End Get
            Set(ByVal Value As eSituacaoChamado)
                _Situacao = Value
            End Set
        End Property

        Public Property BairroDestino() As Integer?
            Get
                Return _BairroDestino
            End Get
            Set(ByVal Value As Integer?)
                _BairroDestino = Value
            End Set
        End Property

        Public Property MunicipioDestino() As Integer?
            Get
                Return _MunicipioDestino
            End Get
            Set(ByVal Value As Integer?)
                _MunicipioDestino = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the array from DBChamadoTransporte unchanged. nMaxReg defaults to 0 and is
        ''' forwarded as given, so any meaning of 0 is decided there.
        ''' </summary>
        Public Shared Function Consulta(Filtro As FiltroChamadoTransporte, Optional nMaxReg As Integer = 0,
                                               Optional database As eDatabases = eDatabases.Producao) As BOChamadoTransporte()
            Return DBChamadoTransporte.Consulta(Filtro, nMaxReg, database)
        End Function

        ''' <summary>
        ''' The count takes the same nMaxReg cap as Consulta and passes it through. Using identical
        ''' arguments in both calls keeps the count matched to the query.
        ''' </summary>
        Public Shared Function Contagem(Filtro As FiltroChamadoTransporte, Optional nMaxReg As Integer = 0, Optional database As eDatabases = eDatabases.Producao) As Integer
            Return DBChamadoTransporte.Contagem(Filtro, nMaxReg, database)
        End Function
    End Class
End Namespace
