''' <summary>
''' Holds one status row for a QuestaoGrupo in memory only, with no loading, saving or validation of
''' its own.
''' </summary>
Public Class BOQuestaoGrupoStatus
    Private _ID As Nullable(Of Int32)

    Public Property ID() As Nullable(Of Int32)
        Get
            Return _ID
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _ID = Value
        End Set
    End Property

    ''' <summary>
    ''' Only ID and Tstamp are nullable. CodQuestaoGrupo, Codigo and Decisao are plain Int32 that
    ''' start at 0, and Status starts at False. An unset value therefore looks the same as a real 0
    ''' or False.
    ''' </summary>
    Private _CodQuestaoGrupo As Int32
    Public Property CodQuestaoGrupo() As Int32
        Get
            Return _CodQuestaoGrupo
        End Get
        Set(ByVal Value As Int32)
            _CodQuestaoGrupo = Value
        End Set
    End Property

    Private _Codigo As Int32
    Public Property Codigo() As Int32
        Get
            Return _Codigo
        End Get
        Set(ByVal Value As Int32)
            _Codigo = Value
        End Set
    End Property

    Private _Decisao As Int32
    Public Property Decisao() As Int32
        Get
            Return _Decisao
        End Get
        Set(ByVal Value As Int32)
            _Decisao = Value
        End Set
    End Property


    Private _Status As Boolean
    Public Property Status() As Boolean
        Get
            Return _Status
        End Get
        Set(ByVal Value As Boolean)
            _Status = Value
        End Set
    End Property
    ''' <summary>
    ''' Nullable like ID, so an unset value stays different from 0.
    ''' </summary>
    Private _Tstamp As Nullable(Of Int32)

    Public Property Tstamp() As Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Tstamp = Value
        End Set
    End Property
End Class
