Namespace APP192
    ''' <summary>
    ''' Link between a call and the app record that opened it: a completed app call or a completed
    ''' chat conversation. CurrentDB tells DBAPPChamado which database Carrega, Salva and Remove use.
    ''' </summary>
    Public Class BOAPPChamado

        ''' <summary>
        ''' A new instance starts on Producao and changes only through CurrentDB. The Shared
        ''' CarregaArray takes its own database argument instead.
        ''' </summary>
        Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

        ''' <summary>
        ''' Every key is nullable, so Nothing marks a value that has not been set or loaded, which
        ''' is not the same as 0.
        ''' </summary>
        Protected Friend _CodAppChamado As Integer?
        Protected Friend _CodChamado As Integer?
        Protected Friend _CodAppLigacaoCompletada As Integer?
        Protected Friend _CodAppConversaCompletada As Integer?
        ''' <summary>
        ''' The Identificador setter stores any value, Nothing included, with no length check.
        ''' </summary>
        Protected Friend _Identificador As String
        Protected Friend _NotificacaoMidia As Integer?
        Protected Friend _MidiaLiberada As Date?

    #Region "Propriedades"

        Public Property CurrentDB() As eDatabases
            Get
                Return _DefaultDB
            End Get
            Set(ByVal Value As eDatabases)
                _DefaultDB = Value
            End Set
        End Property

        Public Property CodAppChamado() As Integer?
            Get
                Return _CodAppChamado
            End Get
            Set(ByVal Value As Integer?)
                _CodAppChamado = Value
            End Set
        End Property

        Public Property CodChamado() As Integer?
            Get
                Return _CodChamado
            End Get
            Set(ByVal Value As Integer?)
                _CodChamado = Value
            End Set
        End Property

        Public Property CodAppLigacaoCompletada() As Integer?
            Get
                Return _CodAppLigacaoCompletada
            End Get
            Set(ByVal Value As Integer?)
                _CodAppLigacaoCompletada = Value
            End Set
        End Property

        Public Property CodAppConversaCompletada() As Integer?
            Get
                Return _CodAppConversaCompletada
            End Get
            Set(ByVal Value As Integer?)
                _CodAppConversaCompletada = Value
            End Set
        End Property

        Public Property Identificador() As String
            Get
                Return _Identificador
            End Get
            Set(ByVal Value As String)
                _Identificador = Value
            End Set
        End Property

        Public Property NotificacaoMidia() As Integer?
            Get
                Return _NotificacaoMidia
            End Get
            Set(ByVal Value As Integer?)
                _NotificacaoMidia = Value
            End Set
        End Property

        Public Property MidiaLiberada() As Date?
            Get
                Return _MidiaLiberada
            End Get
            Set(ByVal Value As Date?)
                _MidiaLiberada = Value
            End Set
        End Property

    #End Region

        ''' <summary>
        ''' The argument shares its name with the CodAppChamado property and hides it inside this
        ''' method. DBAPPChamado fills this same instance, and its Boolean is returned unchanged.
        ''' </summary>
        Public Function Carrega(ByVal CodAppChamado As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBAPPChamado.Carrega(Me, CodAppChamado, Trans)
        End Function

        ''' <summary>
        ''' Shared, so no instance's CurrentDB can apply. The database argument, Producao by
        ''' default, picks the source, and nMaxReg and Trans are passed on unchanged.
        ''' </summary>
        Public Shared Function CarregaArray(ByVal Filtro As FiltroAPPChamado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOAPPChamado()
            Return DBAPPChamado.CarregaArray(Filtro, nMaxReg, database, Trans)
        End Function

        ''' <summary>
        ''' Me is passed whole, so the data layer sees every field as it stands at this call,
        ''' CurrentDB included.
        ''' </summary>
        Public Sub Salva(Optional ByVal Trans As Object = Nothing)
            DBAPPChamado.Salva(Me, Trans)
        End Sub

        ''' <summary>
        ''' Like Salva, passes Me and the optional Trans straight to DBAPPChamado. Nothing here
        ''' checks that CodAppChamado has a value first.
        ''' </summary>
        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            DBAPPChamado.Remove(Me, Trans)
        End Sub

    End Class
End Namespace
