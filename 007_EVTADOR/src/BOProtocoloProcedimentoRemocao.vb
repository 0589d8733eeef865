''' <summary>
''' Deletion-log record for a protocol procedure, keyed by CodProtocoloProcedimento. All reads
''' and writes go through DBProtocoloProcedimentoRemocao.
''' </summary>
Public Class BOProtocoloProcedimentoRemocao
    '==============================================================================
    'Atributos estruturais para o banco de dados...
    '==============================================================================
    Protected Friend _CodProtocoloProcedimento As Nullable(Of Int32)
    ''' <summary>
    ''' Nullable like the other fields, so an instance that Carrega has not filled holds Nothing
    ''' here rather than a default date or zero.
    ''' </summary>
    Protected Friend _Datahora As Nullable(Of Datetime)
    ''' <summary>
    ''' Carried to and from the data layer like the other fields; nothing in this class reads or
    ''' checks it.
    ''' </summary>
    Protected Friend _Tstamp As Nullable(Of Int32)
    '==============================================================================
    'Propriedades públicas...
    '==============================================================================
    Public Property CodProtocoloProcedimento() As Nullable(Of Int32)
        Get
            Return _CodProtocoloProcedimento
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodProtocoloProcedimento = Value
        End Set
    End Property
    Public Property Datahora() As Nullable(Of Datetime)
        Get
            Return _Datahora
        End Get
        Set(ByVal Value As Nullable(Of Datetime))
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
    '==============================================================================
    'Métodos públicos...
    '==============================================================================
    ''' <summary>
    ''' Fills this instance from the data layer and returns the Boolean the data layer reports.
    ''' </summary>
    Public Function Carrega(ByVal CodProtocoloProcedimento As Int32, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
        ' Me is handed over so the data layer can write the loaded columns into this instance,
        ' whose Protected Friend fields it can reach within the same assembly.
        Return DBProtocoloProcedimentoRemocao.Carrega(Me, CodProtocoloProcedimento, Opcoes)
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroProtocoloProcedimentoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOProtocoloProcedimentoRemocao()
        ' Shared, so no instance is needed: Filtro, Opcoes and MaxReg pass through unchanged, and
        ' the data layer's array is returned as it comes.
        Return DBProtocoloProcedimentoRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
    End Function

    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' The key is tested before the data layer is called, and nothing here generates it, so the
        ' caller must set CodProtocoloProcedimento before saving.
        If Not _CodProtocoloProcedimento.HasValue Then Throw New ApplicationException("Cod Protocolo Procedimento: Campo obrigatório não preenchido.")
        DBProtocoloProcedimentoRemocao.Salva(Me, Opcoes)
    End Sub
    Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' Same key test as Salva with another message; a key set by hand passes it even if no such
        ' row was ever stored.
        If Not _CodProtocoloProcedimento.HasValue Then Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
        DBProtocoloProcedimentoRemocao.Remove(Me, Opcoes)
    End Sub

    Public Shared Sub RemoveAll(ByVal Filtro As FiltroProtocoloProcedimentoRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
        ' At least one of Datahora, DatahoraI or DatahoraF must be set, so a filter holding only
        ' other conditions, or none, is refused before anything is deleted; a Nothing Filtro fails
        ' on this line with a NullReferenceException instead.
        If (Not Filtro.Datahora.HasValue) AndAlso (Not Filtro.DatahoraI.HasValue) AndAlso (Not Filtro.DatahoraF.HasValue) Then Throw New ApplicationException("Data hora é um filtro obrigatório.")
        DBProtocoloProcedimentoRemocao.RemoveAll(Filtro, Opcoes)
    End Sub
End Class
