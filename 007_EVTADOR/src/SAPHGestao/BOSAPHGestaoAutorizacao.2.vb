Namespace SAPHGestao
    Partial Public Class BOSAPHGestaoAutorizacao

        ''' <summary>
        ''' CodGestaoAutorizacao is a plain Integer, so a new instance reads 0 until a key is
        ''' assigned.
        ''' </summary>
        Public Property CodGestaoAutorizacao() As Integer
            Get
                Return _CodGestaoAutorizacao
            End Get
            Set(ByVal Value As Integer)
                _CodGestaoAutorizacao = Value
            End Set
        End Property

        Public Property CodUsuario() As System.Nullable(Of Integer)
            Get
                Return _CodUsuario
            End Get
            Set(ByVal Value As System.Nullable(Of Integer))
                _CodUsuario = Value
            End Set
        End Property

        ''' <summary>
        ''' CodUsuarioAutorizador and DatahoraAutorizacao are separate from CodUsuario and Datahora,
        ''' so a record can hold the request fields while these are still Nothing.
        ''' </summary>
        Public Property CodUsuarioAutorizador() As System.Nullable(Of Integer)
            Get
                Return _CodUsuarioAutorizador
            End Get
            Set(ByVal Value As System.Nullable(Of Integer))
                _CodUsuarioAutorizador = Value
            End Set
        End Property

        Public Property Datahora() As System.Nullable(Of DateTime)
            Get
                Return _Datahora
            End Get
            Set(ByVal Value As System.Nullable(Of DateTime))
                _Datahora = Value
            End Set
        End Property

        Public Property DatahoraAutorizacao() As System.Nullable(Of DateTime)
            Get
                Return _DatahoraAutorizacao
            End Get
            Set(ByVal Value As System.Nullable(Of DateTime))
                _DatahoraAutorizacao = Value
            End Set
        End Property

        Public Property DetalhesAutorizacao() As String
            Get
                Return _DetalhesAutorizacao
            End Get
            Set(ByVal Value As String)
                _DetalhesAutorizacao = Value
            End Set
        End Property

        Public Property Instalacao() As String
            Get
                Return _Instalacao
            End Get
            Set(ByVal Value As String)
                _Instalacao = Value
            End Set
        End Property

        ''' <summary>
        ''' Situacao is a raw nullable Integer; no range is checked here.
        ''' </summary>
        Public Property Situacao() As System.Nullable(Of Integer)
            Get
                Return _Situacao
            End Get
            Set(ByVal Value As System.Nullable(Of Integer))
                _Situacao = Value
            End Set
        End Property
    End Class
End Namespace
