''' <summary>
''' Classe gerada automaticamente pela ferramenta de desenvolvimento do SAPH, representa o BO de uma tabela relacional.
''' </summary>
Public Class BOGPSDado
    Implements IComparable

#Region "ID Padrão de Base de Dados"
    ''' <summary>
    ''' Every new instance starts on eDatabases.GPS, and CurrentDB reads and replaces this selector.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.GPS
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
#End Region

#Region "Propriedades do Objeto"
    ''' <summary>
    ''' Remove refuses to run while this has no value. Salva updates the last-reading record only
    ''' when it holds a value after DBGPSDado.Salva returns.
    ''' </summary>
    Protected Friend _Cod As Integer?
    ''' <summary>
    ''' Codigo da tabela (Auto gerado)
    ''' </summary>
    Public Property Cod() As Integer?
        Get
            Return _Cod
        End Get
        Set(ByVal value As Integer?)
            _Cod = value
        End Set
    End Property

    Protected Friend _GpsCurso As Single?
    ''' <summary>
    ''' Curso em graus
    ''' </summary>
    Public Property GpsCurso() As Single?
        Get
            Return _GpsCurso
        End Get
        Set(ByVal value As Single?)
            _GpsCurso = value
        End Set
    End Property

    ''' <summary>
    ''' Salva requires this and rejects values more than one day ahead of Date.Now. It is also the
    ''' sort key in CompareTo and is compared with the time of the last stored reading for the same
    ''' GpsId.
    ''' </summary>
    Protected Friend _GpsDh As Date?
    ''' <summary>
    ''' Data e hora da leitura
    ''' </summary>
    Public Property GpsDh() As Date?
        Get
            Return _GpsDh
        End Get
        Set(ByVal value As Date?)
            _GpsDh = value
        End Set
    End Property

    Protected Friend _GpsId As String
    ''' <summary>
    ''' Identificador do coletor GPS, visível externamente
    ''' </summary>
    Public Property GpsId() As String
        Get
            Return _GpsId
        End Get
        Set(ByVal value As String)
            ' Anything longer than 100 characters throws ApplicationException with the value
            ' quoted, and _GpsId keeps its previous value.
            If value.Length > 100 Then
                Throw New System.ApplicationException(String.Format("GpsId só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
            End If
            _GpsId = value
        End Set
    End Property

    Protected Friend _GpsLat As Single?
    ''' <summary>
    ''' Latitude, com número de casas suficiente para precisão de 1m
    ''' </summary>
    Public Property GpsLat() As Single?
        Get
            Return _GpsLat
        End Get
        Set(ByVal value As Single?)
            _GpsLat = value
        End Set
    End Property

    Protected Friend _GpsLong As Single?
    ''' <summary>
    ''' Longitude, com número de casas suficiente para precisão de 1m
    ''' </summary>
    Public Property GpsLong() As Single?
        Get
            Return _GpsLong
        End Get
        Set(ByVal value As Single?)
            _GpsLong = value
        End Set
    End Property

    Protected Friend _GpsVel As Single?
    ''' <summary>
    ''' Velocidade em km por hora
    ''' </summary>
    Public Property GpsVel() As Single?
        Get
            Return _GpsVel
        End Get
        Set(ByVal value As Single?)
            _GpsVel = value
        End Set
    End Property

#End Region

#Region "Construtores do Objeto"

    ''' <summary>
    ''' Strings become String.Empty rather than Nothing, and Salva treats an empty _GpsId as
    ''' missing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Cod = Nothing
        _GpsCurso = Nothing
        _GpsDh = Nothing
        _GpsId = String.Empty
        _GpsLat = Nothing
        _GpsLong = Nothing
        _GpsVel = Nothing
    End Sub
#End Region

#Region "Métodos da Classe"

    ''' <summary>
    ''' Fills the fields of this instance by table code through DBGPSDado and returns the Boolean
    ''' that DBGPSDado reports; Trans is passed through unchanged.
    ''' </summary>
    Public Function Carrega(ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGPSDado.Carrega(Me, Cod, Trans)
    End Function

    ''' <summary>
    ''' Loads by the alternate key, which is the pair of reading time and collector id.
    ''' </summary>
    Public Function CarregaAK1(ByVal GpsDH As Date, ByVal GpsId As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGPSDado.CarregaAK1(Me, GpsDH, GpsId, Trans)
    End Function

    ''' <summary>
    ''' Runs the exception-list variant with Nothing as the exception list, so both entry points
    ''' share one query path.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroGPSDado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBGPSDado.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroGPSDado, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBGPSDado.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' The three history methods below use this for each GPS id and time window they build.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroGPSDado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGPSDado()
        Return DBGPSDado.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaArrayCache(ByVal Filtro As FiltroGPSDado, ByVal nMaxReg As Integer, Optional ByVal Trans As Object = Nothing) As BOGPSDado()
        Return DBGPSDado.CarregaArrayCache(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroGPSDado, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBGPSDado.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' dtMinDate and dtMaxDate are ByRef outputs filled by DBGPSDado; this method only forwards
    ''' them.
    ''' </summary>
    Public Shared Function CarregaDataMinMax(ByVal lVeiculos As List(Of String), ByRef dtMinDate As Date?, ByRef dtMaxDate As Date?) As Boolean
        Return DBGPSDado.CarregaDataMinMax(lVeiculos, dtMinDate, dtMaxDate)
    End Function

    ''' <summary>
    ''' Walks team to vehicle assignments to the GPS ids of each vehicle, and queries each id over
    ''' the overlap of three periods. Results from every pair are appended without removing repeats,
    ''' so an id reached through two vehicles adds its readings twice. The inner loads do not
    ''' receive Trans.
    ''' </summary>
    Public Shared Function CarregaListaHistoricoEquipeVeiculosGPSIDs(ByVal CodEquipe As Integer, ByVal dtInicio As Date?, ByVal dtFim As Date?, Optional ByVal Trans As Object = Nothing) As List(Of BOGPSDado)
        Dim retorno As New List(Of BOGPSDado)
        Dim aEquipeVeiculo As BOEquipeVeiculo() = BOEquipeVeiculo.CarregaArray(New FiltroEquipeVeiculo With {.CodEquipe = CodEquipe})
        For Each oEV As BOEquipeVeiculo In aEquipeVeiculo
            Dim listinha As List(Of BOGPSIDVeiculo) = BOGPSIDVeiculo.CarregaArray(New FiltroGPSIDVeiculo With {.CodVeiculo = oEV.CodVeiculo}).ToList
            For Each gpsidveiculo As BOGPSIDVeiculo In listinha
                ' Window start is the latest of the requested start, the team-vehicle start and
                ' the id-vehicle start; the end is the earliest of the three ends. Example: starts
                ' 10:00, 09:00, 11:00 give 11:00, and ends 18:00, Nothing, 17:00 give 17:00.
                Dim aGPSs As BOGPSDado() = CarregaArray(New FiltroGPSDado With {.GpsId = gpsidveiculo.GPSId, .GpsDhI = Compara3DatasMaior(dtInicio, oEV.Datahora, gpsidveiculo.DataInicio), .GpsDhF = Compara3DatasMenor(dtFim, oEV.Datahorafim, gpsidveiculo.DataFim)})
                retorno.AddRange(aGPSs)
            Next
        Next
        ' Sort goes through CompareTo, so readings end up ascending by GpsDh. Readings without
        ' GpsDh compare equal to everything, and List.Sort is unstable, so their position is not
        ' fixed.
        retorno.Sort()
        Return retorno
    End Function

    ''' <summary>
    ''' Same pattern as the vehicle version, but the team's GPS ids come directly from
    ''' BOGPSIDEquipe, so the window joins only two periods and the third date is Nothing.
    ''' </summary>
    Public Shared Function CarregaListaHistoricoEquipeGPSIDs(ByVal CodEquipe As Integer, ByVal dtInicio As Date?, ByVal dtFim As Date?, Optional ByVal Trans As Object = Nothing) As List(Of BOGPSDado)
        Dim retorno As New List(Of BOGPSDado)
        Dim listinha As List(Of BOGPSIDEquipe) = BOGPSIDEquipe.CarregaArray(New FiltroGPSIDEquipe With {.CodEquipe = CodEquipe}).ToList
        For Each gpsIDEquipe As BOGPSIDEquipe In listinha
            Dim aGPSs As BOGPSDado() = CarregaArray(New FiltroGPSDado With {.GpsId = gpsIDEquipe.GPSId, .GpsDhI = Compara3DatasMaior(dtInicio, gpsIDEquipe.DataInicio, Nothing), .GpsDhF = Compara3DatasMenor(dtFim, gpsIDEquipe.DataFim, Nothing)})
            retorno.AddRange(aGPSs)
        Next
        retorno.Sort()
        Return retorno
    End Function

    ''' <summary>
    ''' Per-vehicle variant: each GPS id linked to the vehicle is queried over the overlap of the
    ''' requested range and that link's DataInicio/DataFim.
    ''' </summary>
    Public Shared Function CarregaListaHistoricoVeiculoGPSIDs(ByVal CodVeiculo As Integer, ByVal dtInicio As Date?, ByVal dtFim As Date?, Optional ByVal Trans As Object = Nothing) As List(Of BOGPSDado)
        Dim retorno As New List(Of BOGPSDado)
        Dim listinha As List(Of BOGPSIDVeiculo) = BOGPSIDVeiculo.CarregaArray(New FiltroGPSIDVeiculo With {.CodVeiculo = CodVeiculo}).ToList
        For Each gpsIDVeiculo As BOGPSIDVeiculo In listinha
            Dim aGPSs As BOGPSDado() = CarregaArray(New FiltroGPSDado With {.GpsId = gpsIDVeiculo.GPSId, .GpsDhI = Compara3DatasMaior(dtInicio, gpsIDVeiculo.DataInicio, Nothing), .GpsDhF = Compara3DatasMenor(dtFim, gpsIDVeiculo.DataFim, Nothing)})
            retorno.AddRange(aGPSs)
        Next
        retorno.Sort()
        Return retorno
    End Function

    ''' <summary>
    ''' Returns the latest date that has a value, ignoring Nothing; it returns Nothing only when all
    ''' three are Nothing. Example: (Nothing, 08:00, 09:30) gives 09:30.
    ''' </summary>
    Private Shared Function Compara3DatasMaior(ByVal d1 As Date?, ByVal d2 As Date?, ByVal d3 As Date?) As Date?
        Dim retorno As Date?
        retorno = Nothing
        ' Step one reduces d1 and d2 to the later one that has a value. On a tie d2 is taken,
        ' which is the same instant.
        If d1.HasValue AndAlso d2.HasValue Then
            If d1.Value > d2.Value Then
                retorno = d1
            Else
                retorno = d2
            End If
        ElseIf d1.HasValue AndAlso Not d2.HasValue Then
            retorno = d1
        ElseIf Not d1.HasValue AndAlso d2.HasValue Then
            retorno = d2
        End If
        ' Step two folds d3 into the partial result under the same rule, so argument order does
        ' not change the answer.
        If retorno.HasValue AndAlso d3.HasValue Then
            If d3.Value > retorno.Value Then
                retorno = d3
            End If
        ElseIf d3.HasValue AndAlso Not retorno.HasValue Then
            retorno = d3
        End If
        Return retorno
    End Function

    ''' <summary>
    ''' Mirror of Compara3DatasMaior that picks the earliest date with a value. Example: (18:00,
    ''' Nothing, 17:00) gives 17:00, which is used as the window end.
    ''' </summary>
    Private Shared Function Compara3DatasMenor(ByVal d1 As Date?, ByVal d2 As Date?, ByVal d3 As Date?) As Date?
        Dim retorno As Date?
        retorno = Nothing
        If d1.HasValue AndAlso d2.HasValue Then
            If d1.Value < d2.Value Then
                retorno = d1
            Else
                retorno = d2
            End If
        ElseIf d1.HasValue AndAlso Not d2.HasValue Then
            retorno = d1
        ElseIf Not d1.HasValue AndAlso d2.HasValue Then
            retorno = d2
        End If
        If retorno.HasValue AndAlso d3.HasValue Then
            If d3.Value < retorno.Value Then
                retorno = d3
            End If
        ElseIf d3.HasValue AndAlso Not retorno.HasValue Then
            retorno = d3
        End If
        Return retorno
    End Function

    ''' <summary>
    ''' The last-reading record for this GpsId is looked up before validation and saving, so its
    ''' pointed reading's time is still the old one when compared afterwards. Every exception,
    ''' including the validation errors below, is caught and logged, so callers never see a failed
    ''' save.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        Try
            Dim UltimaLeituraGPS As New BOGpsUltLeitura
            Dim UltimaLeituraGPSDado As BOGPSDado
            ' When a record exists, the reading it points to is loaded so its GpsDh can be
            ' compared with this reading's after the save.
            If UltimaLeituraGPS.CarregaAK1(_GpsId, Trans) Then
                UltimaLeituraGPSDado = New BOGPSDado
                UltimaLeituraGPSDado.Carrega(UltimaLeituraGPS.GpsDadosCod.Value, Trans)
            Else
                ' With no record found, both are Nothing, which later sends control to the branch
                ' that creates a new record.
                UltimaLeituraGPSDado = Nothing
                UltimaLeituraGPS = Nothing
            End If

            ' Checks run in order: missing time, time beyond Date.Now plus one day, then empty id.
            ' Example: at 10:00 on day D, a reading stamped D+1 10:01 is rejected and one stamped
            ' D+1 09:59 is accepted. Nothing also equals String.Empty in this VB comparison.
            If Not Me._GpsDh.HasValue Then
                Throw New System.ApplicationException("GpsDado.GpsDh: Campo obrigatório não preenchido.")
            ElseIf Me._GpsDh.Value > Date.Now.AddDays(1) Then
                Throw New System.ApplicationException("GpsDado.GpsDH: Data hora maior que D+1, informação descartada.")
            ElseIf _GpsId = String.Empty Then
                Throw New System.ApplicationException("GpsDado.GpsId: Campo obrigatório não preenchido.")
            End If

            ' The pointer logic below depends on _Cod holding a value after this call.
            DBGPSDado.Salva(Me, Trans)
            If Me._Cod.HasValue Then
                ' The existing record is advanced only when _Cod is positive and a record was
                ' found. The Else branch also runs when _Cod is zero or negative, even if a record
                ' was found.
                If _Cod.Value > 0 AndAlso UltimaLeituraGPS IsNot Nothing Then
                    ' The reading stays empty when the pointer's reading is not found, so GpsDh
                    ' may be Nothing. In that case the pointer is left unchanged.
                    If UltimaLeituraGPSDado.GpsDh IsNot Nothing Then
                        ' Equal times also move the pointer, so among readings with the same
                        ' instant the one saved last wins. Example: pointed reading 10:00 with new
                        ' 10:00 moves it; with new 09:59 it stays.
                        If UltimaLeituraGPSDado.GpsDh.Value <= Me._GpsDh.Value Then
                            UltimaLeituraGPS.GpsDadosCod = _Cod
                            UltimaLeituraGPS.Salva(Trans)
                        End If
                    End If
                Else
                    ' BOGpsUltLeitura.Salva requires both GpsDadosCod and GpsId, so both are set
                    ' before saving.
                    UltimaLeituraGPS = New BOGpsUltLeitura
                    UltimaLeituraGPS.GpsDadosCod = _Cod
                    UltimaLeituraGPS.GpsId = _GpsId
                    UltimaLeituraGPS.Salva(Trans)
                End If
            End If
        Catch ex As Exception
            ' The full exception text, including the stack trace, goes to the event log as an
            ' Error, and execution continues.
            EventMsg(String.Format("Erro na BOGPS_Dados: Detalhe: {0}", ex.ToString), EventLogEntryType.Error)
        End Try
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Me._Cod.HasValue = False Then
            Throw New System.ApplicationException("Este gpsdado ainda não foi salvo no banco de dados para poder ser removido.")
        Else
            DBGPSDado.Remove(Me, Trans)
        End If
    End Sub

    ''' <summary>
    ''' Writes to the "Application" log under source "SAPH BOGPSDado". Any exception from
    ''' BOUtil.EventMsg is discarded, so a logging failure cannot escape into Salva's Catch block.
    ''' </summary>
    Public Shared Sub EventMsg(ByVal Mensagem As String, Optional ByVal Tipo As EventLogEntryType = EventLogEntryType.Information)
        Try
            BOUtil.EventMsg(Mensagem, Tipo, BOUtil.eEventID.Indefinido, "Application", "SAPH BOGPSDado")
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Implementação do IComparable"
    ''' <summary>
    ''' Orders by GpsDh ascending: this 10:00 against other 09:00 returns 1, so this sorts after. If
    ''' either side lacks GpsDh the result is 0. DirectCast throws InvalidCastException for objects
    ''' that are not BOGPSDado.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim outroObj = DirectCast(obj, BOGPSDado)
        Dim retorno As Integer
        If outroObj.GpsDh.HasValue And _GpsDh.HasValue Then
            If outroObj.GpsDh.Value < _GpsDh.Value Then
                retorno = 1
            ElseIf outroObj.GpsDh.Value > _GpsDh.Value Then
                retorno = -1
            Else
                retorno = 0
            End If
        Else
            retorno = 0
        End If
        Return retorno

    End Function
#End Region

    ''' <summary>
    ''' Latitude goes first and longitude second, the same argument order SetInfoGPS in
    ''' BOGpsReferencia uses. .Value throws InvalidOperationException when either coordinate is
    ''' Nothing.
    ''' </summary>
    Public Function ToBOGPSCoordenada() As BOGPSCoordenada
        Return New BOGPSCoordenada(GpsLat.Value, CDbl(GpsLong.Value))
    End Function

End Class
