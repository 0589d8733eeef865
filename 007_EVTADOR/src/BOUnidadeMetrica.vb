' Maps unit-type enumeration values to translated display text and back, and defines a business
' object for a measurement unit whose loading, listing, saving and removal are handed to
' DBUnidadeMetrica. The object keeps its values in nullable fields behind properties. The Nome and
' Simbolo setters enforce maximum lengths, while Salva checks required fields before passing the
' instance to the data layer. The Carrega variants fill the current instance in place, whereas the
' shared list, array and DataTable methods work without an instance. ZeraObjeto returns every
' field to its empty state.
Imports TeldeRex.ML
Public Class BOTipoUnidadeMetrica
    ''' <summary>
    ''' Clears the list first, so calling it again replaces the entries instead of duplicating them.
    ''' It then adds one item per type in a fixed order, each pairing the translated caption with
    ''' the enum value. oList is typed as Object, so Items is resolved at run time: any control
    ''' exposing Items.Clear and Items.Add works, and a mismatch fails only when the call runs.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()
        oList.Items.Add(New SyleNia.ListItem(Valor("eTipoUnidadeMetrica_Volume"), eTipoUnidadeMetrica.Volume))
        oList.Items.Add(New SyleNia.ListItem(Valor("eTipoUnidadeMetrica_Peso"), eTipoUnidadeMetrica.Peso))
        oList.Items.Add(New SyleNia.ListItem(Valor("eTipoUnidadeMetrica_Concentracao"), eTipoUnidadeMetrica.Concentracao))
        oList.Items.Add(New SyleNia.ListItem(Valor("eTipoUnidadeMetrica_Vazao"), eTipoUnidadeMetrica.Vazao))
        oList.Items.Add(New SyleNia.ListItem(Valor("eTipoUnidadeMetrica_Unitario"), eTipoUnidadeMetrica.Unitario))
    End Sub

    ''' <summary>
    ''' The parameter is named Valor, which hides the imported Valor function, so the translation
    ''' call must be written in full as TeldeRex.ML.Valor. The resource keys must match the ones used
    ''' in CarregaLista and Texto2Valor.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eTipoUnidadeMetrica) As String
        Select Case Valor
            Case eTipoUnidadeMetrica.Volume : Return TeldeRex.ML.Valor("eTipoUnidadeMetrica_Volume")
            Case eTipoUnidadeMetrica.Peso : Return TeldeRex.ML.Valor("eTipoUnidadeMetrica_Peso")
            Case eTipoUnidadeMetrica.Concentracao : Return TeldeRex.ML.Valor("eTipoUnidadeMetrica_Concentracao")
            Case eTipoUnidadeMetrica.Vazao : Return TeldeRex.ML.Valor("eTipoUnidadeMetrica_Vazao")
            Case eTipoUnidadeMetrica.Unitario : Return TeldeRex.ML.Valor("eTipoUnidadeMetrica_Unitario")
            Case Else : Return String.Empty
        End Select
    End Function
    ''' <summary>
    ''' Compares the given text with the current translation of each type caption, from Volume to
    ''' Unitario in order. There is no Case Else, so text matching none of them reaches End Function
    ''' and the enum's default value, zero, is returned. For example, a caption produced under one
    ''' language setting will not match after the translations change.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As eTipoUnidadeMetrica
        Select Case Valor
            Case TeldeRex.ML.Valor("eTipoUnidadeMetrica_Volume") : Return eTipoUnidadeMetrica.Volume
            Case TeldeRex.ML.Valor("eTipoUnidadeMetrica_Peso") : Return eTipoUnidadeMetrica.Peso
            Case TeldeRex.ML.Valor("eTipoUnidadeMetrica_Concentracao") : Return eTipoUnidadeMetrica.Concentracao
            Case TeldeRex.ML.Valor("eTipoUnidadeMetrica_Vazao") : Return eTipoUnidadeMetrica.Vazao
            Case TeldeRex.ML.Valor("eTipoUnidadeMetrica_Unitario") : Return eTipoUnidadeMetrica.Unitario
        End Select
    End Function

End Class


#Region "Enumerations"
Partial Public Class BOUnidadeMetrica
    ''' <summary>
    ''' Unidade is fixed at -1, and no other member is declared in this enumeration.
    ''' </summary>
    Enum eUnidadesMetricas
        Unidade = -1
    End Enum
End Class
#End Region

Partial Public Class BOUnidadeMetrica
    ''' <summary>
    ''' The fields are Protected Friend, so derived classes and code in the same assembly can write
    ''' them directly, which skips the length checks in the Nome and Simbolo setters. Their nullable
    ''' types let each value stay unset, and Salva and Remove test that with HasValue.
    ''' </summary>
    Protected Friend _Ativo As System.Nullable(Of Boolean)
    ''' <summary>
    ''' ZeraObjeto sets this to Nothing together with the data fields.
    ''' </summary>
    Protected Friend _Clone As BOUnidadeMetrica
    Protected Friend _CodUM As System.Nullable(Of Integer)
    Protected Friend _Fator As System.Nullable(Of Decimal)
    Protected Friend _Nome As String
    Protected Friend _Simbolo As String
    Protected Friend _Tipo As System.Nullable(Of Integer)
    Protected Friend _Tstamp As System.Nullable(Of Integer)

#Region "Propriedades"

    Public Property Ativo() As System.Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As System.Nullable(Of Boolean))
            _Ativo = Value
        End Set
    End Property
    Public Property CodUm() As System.Nullable(Of Integer)
        Get
            Return _CodUM
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodUM = Value
        End Set
    End Property
    Public Property Fator() As System.Nullable(Of Decimal)
        Get
            Return _Fator
        End Get
        Set(ByVal Value As System.Nullable(Of Decimal))
            _Fator = Value
        End Set
    End Property
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' Length is read without a Nothing check, so assigning Nothing raises a
            ' NullReferenceException instead of this message. For example, a 30-character name is
            ' accepted and a 31-character name throws.
            If Value.Length > 30 Then
                Throw New System.ApplicationException(String.Format("Nome só pode aceitar valores de até 30 caracteres. O valor '{0}' não é válido.", Value))
            End If
            _Nome = Value
        End Set
    End Property
    Public Property Simbolo() As String
        Get
            Return _Simbolo
        End Get
        Set(ByVal Value As String)
            ' Same rule as Nome with a limit of 10: a 10-character symbol is accepted and an
            ' 11-character one throws.
            If Value.Length > 10 Then
                Throw New System.ApplicationException(String.Format("Simbolo só pode aceitar valores de até 10 caracteres. O valor '{0}' não é válido.", Value))
            End If
            _Simbolo = Value
        End Set
    End Property
    Public Property Tipo() As System.Nullable(Of Integer)
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Tipo = Value
        End Set
    End Property
    Public Property Tstamp() As System.Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _Tstamp = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Strings are reset to String.Empty and everything else to Nothing, so a freshly reset object
    ''' fails the first check in Salva, the one on Nome.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._Ativo = Nothing
        Me._CodUM = Nothing
        Me._Fator = Nothing
        Me._Nome = String.Empty
        Me._Simbolo = String.Empty
        Me._Tipo = Nothing
        Me._Tstamp = Nothing

        Me._Clone = Nothing
    End Sub

    ''' <summary>
    ''' Passes Me so the data layer fills this instance's fields, and returns DBUnidadeMetrica's
    ''' Boolean unchanged.
    ''' </summary>
    Public Function Carrega(ByVal CodUnidade As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBUnidadeMetrica.Carrega(Me, CodUnidade, Opcoes)
    End Function
    ''' <summary>
    ''' Fills this instance by matching FiltroNome instead of a code. CarregaAK2 below does the same
    ''' by symbol.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroNome As String, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBUnidadeMetrica.CarregaAK1(Me, FiltroNome, Opcoes)
    End Function
    Public Function CarregaAK2(ByVal FiltroSimbolo As String, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        Return DBUnidadeMetrica.CarregaAK2(Me, FiltroSimbolo, Opcoes)
    End Function
    ''' <summary>
    ''' The plain variant calls the Excecao data method with Nothing as the exception list, so both
    ''' AK1 entry points share one data path. MaxReg is passed through unchanged and defaults to 0.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroUnidadeMetrica, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        DBUnidadeMetrica.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroUnidadeMetrica, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        DBUnidadeMetrica.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub
    Public Shared Sub CarregaListaAK2(ByVal oList As Object, ByVal Filtro As FiltroUnidadeMetrica, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        DBUnidadeMetrica.CarregaListaAK2Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
    End Sub
    Public Shared Sub CarregaListaAK2Excecao(ByVal oList As Object, ByVal Filtro As FiltroUnidadeMetrica, ByVal oExceptionList As Object, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0)
        DBUnidadeMetrica.CarregaListaAK2Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
    End Sub

    ''' <summary>
    ''' Returns a new array of business objects built by the data layer, rather than filling a list
    ''' passed in.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroUnidadeMetrica, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOUnidadeMetrica()
        Return DBUnidadeMetrica.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroUnidadeMetrica, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
        Return DBUnidadeMetrica.CarregaDT(Filtro, Opcoes, MaxReg)
    End Function

    ''' <summary>
    ''' Checks run in the order Nome, Simbolo, Tipo, Fator, and the first missing value throws with
    ''' its field named by the translated column caption. In VB a Nothing string compares equal to
    ''' String.Empty, so both unset and blank names fail. Ativo, CodUm and Tstamp are not required
    ''' here.
    ''' </summary>
    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        If Me._Nome = String.Empty Then
            Throw New System.ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", Valor("frmUnidadesMetricasColNome")))
        End If
        If Me._Simbolo = String.Empty Then
            Throw New System.ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", Valor("frmUnidadesMetricasColSimbolo")))
        End If
        If Not Me._Tipo.HasValue Then
            Throw New System.ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", Valor("frmUnidadesMetricasColTipo")))
        End If
        If Not Me._Fator.HasValue Then
            Throw New System.ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", Valor("frmUnidadesMetricasColFator")))
        End If
        DBUnidadeMetrica.Salva(Me, Opcoes)
    End Sub
    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Only CodUM is checked. The other fields may be empty when removing.
        If Not Me._CodUM.HasValue Then Throw New System.ApplicationException("Esta unidade ainda não foi salva no banco de dados para poder ser removido.")
        DBUnidadeMetrica.Remove(Me, Opcoes)
    End Sub

End Class
