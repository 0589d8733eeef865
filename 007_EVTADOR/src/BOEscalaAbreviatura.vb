' Holds one record with a code, an abbreviation, a name, a Boolean flag and a timestamp, and hands
' every load, list fill, save and removal to DBEscalaAbreviatura, keeping only the length and
' required-value checks itself. Shared helpers map between a code and its abbreviation.
' GetAbreviaturaAtual uses a process-wide SortedDictionary filled on first use, while CarregaSigla
' and CarregaCod run a new filtered query on each call. Instances are filled by Carrega or
' CarregaAK1, changed through the property setters and then passed to Salva or Remove.
Imports TeldeRex
Imports System.Data.SqlClient
Imports SAPHPBO.DBA_Framework

Public Class BOEscalaAbreviatura
    ''' <summary>
    ''' Shared by every caller in the process and stays Nothing until a GetAbreviaturaAtual call
    ''' finishes its load. Nothing in this class clears it afterwards, so rows added or changed
    ''' later are not seen.
    ''' </summary>
    Private Shared theCurrentCache As SortedDictionary(Of Integer, String)

    ''' <summary>
    ''' Looks up the abbreviation for a code, loading every row returned by an unmodified filter
    ''' into the cache on first use. A code that is not present throws KeyNotFoundException from the
    ''' dictionary indexer. For example, with rows 1 and 3 loaded, asking for 2 fails rather than
    ''' returning Nothing.
    ''' </summary>
    Public Shared Function GetAbreviaturaAtual(ByVal TipoAbreviatura As Integer) As String
        If theCurrentCache Is Nothing Then
            Dim Filtro As New FiltroEscalaAbreviatura

            ' The dictionary is filled locally and published only after all rows are read. If the
            ' load throws, the cache stays Nothing and a later call retries.
            Dim novoCache As New SortedDictionary(Of Integer, String)
            Dim objs As BOEscalaAbreviatura() = CarregaArray(Filtro)
            ' LBound and UBound of an empty array give 0 and -1, so no rows produce an empty
            ' cache. Two rows with the same CodEab make Add throw, and a row with no CodEab throws
            ' from .Value; either happens before the cache is published.
            For i As Integer = LBound(objs) To UBound(objs)
                novoCache.Add(objs(i).CodEab.Value, objs(i).Abreviatura)
            Next
            theCurrentCache = novoCache
        End If

        Return theCurrentCache(TipoAbreviatura)
    End Function
    Public Shared Function CarregaArray(ByVal Filtro As FiltroEscalaAbreviatura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOEscalaAbreviatura()
        Return DBEscalaAbreviatura.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Starts as Producao; CarregaAK1 overwrites it with its UseDB argument.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Protected Friend _Abreviatura As String
    Public Property Abreviatura() As String
        Get
            Return _Abreviatura
        End Get
        Set(ByVal value As String)
            ' Passing Nothing makes the Length check throw NullReferenceException instead of the
            ' ApplicationException. A value of exactly 15 characters passes.
            If value.Length > 15 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasAbreviaturasColABREVIATURA"), "15", value))
            End If

            _Abreviatura = value
        End Set
    End Property


    Protected Friend _CodEab As Nullable(Of Integer)
    Public Property CodEab() As Nullable(Of Integer)
        Get
            Return _CodEab
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _CodEab = value
        End Set
    End Property


    Protected Friend _Nome As String
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            If value.Length > 200 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEscalasAbreviaturasColNOME"), "200", value))
            End If

            _Nome = value
        End Set
    End Property


    Protected Friend _TurnoPlantao As Nullable(Of Boolean)
    Public Property TurnoPlantao() As Nullable(Of Boolean)
        Get
            Return _TurnoPlantao
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _TurnoPlantao = value
        End Set
    End Property


    Protected Friend _Tstamp As Nullable(Of Integer)
    Public Property Tstamp() As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property

    ''' <summary>
    ''' Blanks the abbreviation and name, so Salva rejects the object until both are set again.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Abreviatura = String.Empty
        _CodEab = Nothing
        _Nome = String.Empty
        _Tstamp = Nothing
    End Sub
    Public Function Carrega(ByVal CodEab As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBEscalaAbreviatura.Carrega(Me, CodEab, Trans)
    End Function
    ''' <summary>
    ''' Stores UseDB on the object before delegating, so CurrentDB afterwards reports the database
    ''' chosen here even if the load finds nothing.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroAbreviatura As String, ByVal FiltroNome As String, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Boolean
        _DefaultDB = UseDB
        Return DBEscalaAbreviatura.CarregaAK1(Me, FiltroAbreviatura, FiltroNome, Trans)
    End Function

    ''' <summary>
    ''' Same as CarregaListaAK1Excecao with Nothing as the exception list, so both entry points
    ''' share one database routine.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroEscalaAbreviatura, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBEscalaAbreviatura.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroEscalaAbreviatura, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBEscalaAbreviatura.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' VB string equality treats Nothing as equal to String.Empty, so an abbreviation that was
        ' never set is rejected too.
        If _Abreviatura = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasAbreviaturasColABREVIATURA")))
        End If

        If _Nome = String.Empty Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmEscalasAbreviaturasColNOME")))
        End If


        DBEscalaAbreviatura.Salva(Me, Trans)
    End Sub
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' The code and the timestamp must both be set, and one message covers either one missing.
        ' An object built in memory without them fails here before reaching the database layer.
        If Not _CodEab.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabESCALAS_ABREVIATURASSingular").ToLower))
        End If

        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabESCALAS_ABREVIATURASSingular").ToLower))
        End If


        DBEscalaAbreviatura.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Runs a fresh query instead of using the cache. When no row matches, reading element 0
    ''' throws.
    ''' </summary>
    Public Shared Function CarregaSigla(ByVal codEscalaAbreviatura As Integer) As String
        Dim Filtro As New FiltroEscalaAbreviatura
        Filtro.CodEab = codEscalaAbreviatura
        Dim vObjs As BOEscalaAbreviatura() = CarregaArray(Filtro)
        Return vObjs(0).Abreviatura

    End Function
    ''' <summary>
    ''' Works in the opposite direction from CarregaSigla. If several rows match the abbreviation,
    ''' the first element returned wins, and a match with no CodEab throws from .Value.
    ''' </summary>
    Public Shared Function CarregaCod(ByVal Abreviatura As String) As Integer
        Dim Filtro As New FiltroEscalaAbreviatura
        Filtro.Abreviatura = Abreviatura
        Dim vObjs As BOEscalaAbreviatura() = CarregaArray(Filtro)
        Return vObjs(0).CodEab.Value

    End Function

End Class
