' Holds one vehicle record with length-checked properties and lazily loaded links to its central,
' city and vehicle type, and passes loading, listing, saving and removal on to DBVeiculo. Each
' related object is cached in a _ref field and reloaded when its code no longer matches the cached
' object's code. Salva enforces required fields, a GPS ID that no other vehicle or team uses, and
' a rule that an active vehicle linked to a team cannot be deactivated. CarregaDTGpsIdVeiculo
' joins vehicle rows with GPS readings and team names in memory.
Imports TeldeRex
<Serializable()> _
Public Class BOVeiculo

    ''' <summary>
    ''' The database selector starts at Producao and is copied into each related object before it
    ''' loads, so the related objects read from the same database as this vehicle.
    ''' </summary>
    Protected Friend _DefaultDB As EVTADOR.eDatabases = eDatabases.Producao

    Protected Friend _Ano As System.Nullable(Of Integer)
    Protected Friend _CodCentral As System.Nullable(Of Integer)
    ''' <summary>
    ''' Cached related object for _CodCentral, built on first read of Central; _refCodCidade and
    ''' _refCodTipoVeiculo below work the same way for their codes.
    ''' </summary>
    Protected Friend _refCodCentral As BOCentral
    Protected Friend _CodCidade As System.Nullable(Of Integer)
    Protected Friend _refCodCidade As BOCidade
    Protected Friend _CodTipoVeiculo As System.Nullable(Of Integer)
    Protected Friend _refCodTipoVeiculo As BOTipoVeiculo
    Protected Friend _CodVeiculo As System.Nullable(Of Integer)
    Protected Friend _Marca As String
    Protected Friend _Modelo As String
    Protected Friend _Placa As String
    Protected Friend _Tipo As String
    Protected Friend _Tstamp As System.Nullable(Of Integer)
    Protected Friend _GPSId As String
    Protected Friend _GPSIP As String
    Public SaveAs As Boolean = False
    Protected Friend _Ativo As System.Nullable(Of Boolean)
    Protected Friend _Odometro As System.Nullable(Of Integer)
    Protected Friend _LimiteOdometro As System.Nullable(Of Integer)

    Public Property CurrentDB() As EVTADOR.eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As EVTADOR.eDatabases)
            _DefaultDB = Value
        End Set
    End Property
    Public Property Ano() As System.Nullable(Of Integer)
        Get
            Return _Ano
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            ' Only the digit count is checked, not the range: 2024 gives "2024", length 4, and is
            ' kept; 12345 has length 5 and throws. A minus sign counts as a character, so -123
            ' passes and -1234 throws. Nothing skips the check and clears the year.
            If Value.HasValue Then
                If Value.ToString.Length > 4 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmVeiculosColANO"), "4", Value))
            End If
            _Ano = Value
        End Set
    End Property
    Public Property CodCentral() As System.Nullable(Of Integer)
        Get
            Return _CodCentral
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodCentral = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the central for _CodCentral, loading it only when needed, and never returns Nothing.
    ''' </summary>
    Public ReadOnly Property Central() As BOCentral
        Get
            Dim _new As Boolean = False
            ' On first read a blank object is created and marked for a rebuild.
            If _refCodCentral Is Nothing Then
                _refCodCentral = New BOCentral
                _refCodCentral.CurrentDB = Me._DefaultDB
                _new = True
            End If
            ' Even with a cached object, a missing vehicle code, a missing cached code or
            ' differing codes mark it stale. Example: cached code 5 and _CodCentral 7 marks it
            ' stale.
            If Not _new And Not _CodCentral.HasValue Then
                _new = True
            End If
            If Not _new And Not _refCodCentral.CodCentral.HasValue Then
                _new = True
            End If
            If Not _new Then
                If _refCodCentral.CodCentral.Value <> _CodCentral.Value Then _new = True
            End If
            ' A stale entry either becomes a fresh blank BOCentral when no code is set, or the
            ' same instance reloads itself through Carrega. In the example above, it is reloaded
            ' with code 7 after receiving the current CurrentDB.
            If _new Then
                If Not _CodCentral.HasValue Then
                    _refCodCentral = New BOCentral
                    _refCodCentral.CurrentDB = Me._DefaultDB
                Else
                    _refCodCentral.CurrentDB = Me._DefaultDB
                    _refCodCentral.Carrega(_CodCentral.Value)
                End If
            End If
            Return _refCodCentral
        End Get
    End Property
    Public Property CodCidade() As System.Nullable(Of Integer)
        Get
            Return _CodCidade
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodCidade = Value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy, code-matched caching as Central, using _CodCidade and BOCidade.
    ''' </summary>
    Public ReadOnly Property Cidade() As BOCidade
        Get
            Dim _new As Boolean = False
            If _refCodCidade Is Nothing Then
                _refCodCidade = New BOCidade
                _refCodCidade.CurrentDB = Me._DefaultDB
                _new = True
            End If
            If Not _new And Not _CodCidade.HasValue Then
                _new = True
            End If
            If Not _new And Not _refCodCidade.CodCidade.HasValue Then
                _new = True
            End If
            If Not _new Then
                If _refCodCidade.CodCidade.Value <> _CodCidade.Value Then _new = True
            End If
            If _new Then
                If Not _CodCidade.HasValue Then
                    _refCodCidade = New BOCidade
                    _refCodCidade.CurrentDB = Me._DefaultDB
                Else
                    _refCodCidade.CurrentDB = Me._DefaultDB
                    _refCodCidade.Carrega(_CodCidade.Value)
                End If
            End If
            Return _refCodCidade
        End Get
    End Property
    Public Property CodTipoVeiculo() As System.Nullable(Of Integer)
        Get
            Return _CodTipoVeiculo
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodTipoVeiculo = Value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy, code-matched caching as Central, using _CodTipoVeiculo and BOTipoVeiculo.
    ''' </summary>
    Public ReadOnly Property TipoVeiculo() As BOTipoVeiculo
        Get
            Dim _new As Boolean = False
            If _refCodTipoVeiculo Is Nothing Then
                _refCodTipoVeiculo = New BOTipoVeiculo
                _refCodTipoVeiculo.CurrentDB = Me._DefaultDB
                _new = True
            End If
            If Not _new And Not _CodTipoVeiculo.HasValue Then
                _new = True
            End If
            If Not _new And Not _refCodTipoVeiculo.CodTipoVeiculo.HasValue Then
                _new = True
            End If
            If Not _new Then
                If _refCodTipoVeiculo.CodTipoVeiculo.Value <> _CodTipoVeiculo.Value Then _new = True
            End If
            If _new Then
                If Not _CodTipoVeiculo.HasValue Then
                    _refCodTipoVeiculo = New BOTipoVeiculo
                    _refCodTipoVeiculo.CurrentDB = Me._DefaultDB
                Else
                    _refCodTipoVeiculo.CurrentDB = Me._DefaultDB
                    _refCodTipoVeiculo.Carrega(_CodTipoVeiculo.Value)
                End If
            End If
            Return _refCodTipoVeiculo
        End Get
    End Property
    Public Property CodVeiculo() As System.Nullable(Of Integer)
        Get
            Return _CodVeiculo
        End Get
        Set(ByVal Value As System.Nullable(Of Integer))
            _CodVeiculo = Value
        End Set
    End Property
    Public Property Marca() As String
        Get
            Return _Marca
        End Get
        Set(ByVal Value As String)
            ' A value longer than 20 characters throws. The format message receives the field
            ' label, the limit and the rejected value. The setters for Modelo, Placa and Tipo
            ' apply the same 20-character rule.
            If Value.Length > 20 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmVeiculosColMARCA"), "20", Value))
            _Marca = Value
        End Set
    End Property
    Public Property Modelo() As String
        Get
            Return _Modelo
        End Get
        Set(ByVal Value As String)
            If Value.Length > 20 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmVeiculosColMODELO"), "20", Value))
            _Modelo = Value
        End Set
    End Property
    Public Property Placa() As String
        Get
            Return _Placa
        End Get
        Set(ByVal Value As String)
            If Value.Length > 20 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmVeiculosColPLACA"), "20", Value))
            _Placa = Value
        End Set
    End Property
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As String)
            If Value.Length > 20 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmVeiculosColTIPO"), "20", Value))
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
    Public Property GPSId() As String
        Get
            Return _GPSId
        End Get
        Set(ByVal Value As String)
            ' GPS identifiers allow up to 30 characters. GPSIP below applies the same limit with
            ' the same label.
            If Value.Length > 30 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEquipesColGPS"), "30", Value))
            _GPSId = Value
        End Set
    End Property
    Public Property GPSIP() As String
        Get
            Return _GPSIP
        End Get
        Set(ByVal Value As String)
            If Value.Length > 30 Then Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEquipesColGPS"), "30", Value))
            _GPSIP = Value
        End Set
    End Property
    Public Property Ativo() As System.Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As System.Nullable(Of Boolean))
            _Ativo = Value
        End Set
    End Property
    Public Property Odometro() As System.Nullable(Of Integer)
        Get
            Return _Odometro
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _Odometro = value
        End Set
    End Property
    Public Property LimiteOdometro() As System.Nullable(Of Integer)
        Get
            Return _LimiteOdometro
        End Get
        Set(ByVal value As System.Nullable(Of Integer))
            _LimiteOdometro = value
        End Set
    End Property
    ''' <summary>
    ''' Sets every data field back to empty. Strings become String.Empty rather than Nothing.
    ''' CurrentDB and SaveAs keep their values.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ano = Nothing
        _CodCentral = Nothing
        _refCodCentral = Nothing
        _CodVeiculo = Nothing
        _refCodCidade = Nothing
        _CodCidade = Nothing
        _refCodTipoVeiculo = Nothing
        _CodTipoVeiculo = Nothing
        _Marca = String.Empty
        _Modelo = String.Empty
        _Placa = String.Empty
        _Tipo = String.Empty
        _Tstamp = Nothing
        _GPSId = String.Empty
        _GPSIP = String.Empty
        _Ativo = Nothing
        _Odometro = Nothing
        _LimiteOdometro = Nothing
    End Sub

    ''' <summary>
    ''' Fills this object from the vehicle code through DBVeiculo and returns its success flag.
    ''' Dropping the cached central makes the next Central read rebuild it from the loaded code.
    ''' </summary>
    Public Function Carrega(ByVal CodVeiculo As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBVeiculo.Carrega(Me, CodVeiculo, Trans)
        _refCodCentral = Nothing
    End Function
    ''' <summary>
    ''' Loads by plate; CarregaAK2 below loads by GPS ID. Both return DBVeiculo's success flag and
    ''' leave the cached related objects unchanged.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroPlaca As String, Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaAK1 = DBVeiculo.CarregaAK1(Me, FiltroPlaca, Trans)
    End Function
    Public Function CarregaAK2(ByVal FiltroGPSiD As String, Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaAK2 = DBVeiculo.CarregaAK2(Me, FiltroGPSiD, Trans)
    End Function
    ''' <summary>
    ''' Same listing as CarregaListaAK1Excecao, with Nothing passed as the exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBVeiculo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroVeiculo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBVeiculo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub
    Public Shared Function CarregaArray(ByVal Filtro As FiltroVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOVeiculo()
        CarregaArray = DBVeiculo.CarregaArray(Filtro, nMaxReg, Trans)
    End Function
    Public Shared Function CarregaDT(ByVal Filtro As FiltroVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
        CarregaDT = DBVeiculo.CarregaDT(Filtro, nMaxReg, Trans)
    End Function
    Public Shared Function CarregaDTVeiculosStatusGPS(ByVal Filtro As FiltroVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
        CarregaDTVeiculosStatusGPS = DBVeiculo.CarregaDTVeiculosStatusGPS(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Builds a new table with one row for each filtered vehicle that has a GPS ID with at least
    ''' one matching row in the latest GPS readings. Vehicles without a GPS ID or without a reading
    ''' are left out. The GPS readings are loaded with an empty FiltroGpsUltLeitura, and teams are
    ''' loaded with no filter.
    ''' </summary>
    Public Shared Function CarregaDTGpsIdVeiculo(ByVal Filtro As FiltroVeiculo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
        Dim mergedDt As DataTable = New DataTable
        Dim filtroGps As New FiltroGpsUltLeitura
        Try
            Dim gpsDados As DataTable = BOGpsUltLeitura.CarregaDTGpsDados(filtroGps)
            Dim veiculoDt As DataTable = DBVeiculo.CarregaDT(Filtro, nMaxReg, Trans)
            Dim equipeDt As DataTable = DBEquipe.CarregaDT()

            ' The result schema is defined by hand, so only the columns listed here are copied
            ' from the vehicle rows, plus the team name and GPS position.
            With mergedDt
                .Columns.Add("ANO", GetType(Integer))
                .Columns.Add("COD_CENTRAL", GetType(Integer))
                .Columns.Add("COD_VEICULO", GetType(Integer))
                .Columns.Add("MARCA", GetType(String))
                .Columns.Add("MODELO", GetType(String))
                .Columns.Add("EQUIPE", GetType(String))
                .Columns.Add("PLACA", GetType(String))
                .Columns.Add("TIPO", GetType(String))
                .Columns.Add("GPS_ID", GetType(String))
                .Columns.Add("GPS_IP", GetType(String))
                .Columns.Add("GPS_LAT", GetType(Single))
                .Columns.Add("GPS_LONG", GetType(Single))
                .Columns.Add("GPS_DH", GetType(Date))
            End With

            For Each veiculoDr As DataRow In veiculoDt.Rows
                Dim gpsDr As DataRow() = Nothing
                Dim mergedDr As DataRow() = Nothing
                Dim filterStr As String = String.Empty
                If veiculoDr("GPS_ID") IsNot DBNull.Value Then
                    ' Single quotes in the ID are doubled so the value stays a valid
                    ' DataTable.Select string literal. For example, AB'1 becomes GPS_ID = 'AB''1'.
                    filterStr = $"GPS_ID = '{veiculoDr("GPS_ID").ToString().Replace("'", "''")}' "
                    gpsDr = gpsDados.Select(filterStr)

                    If gpsDr.Length > 0 Then
                        Dim row = mergedDt.NewRow()
                        row("ANO") = veiculoDr("ANO")
                        row("COD_CENTRAL") = veiculoDr("COD_CENTRAL")
                        row("COD_VEICULO") = veiculoDr("COD_VEICULO")
                        row("MARCA") = veiculoDr("MARCA")
                        row("MODELO") = veiculoDr("MODELO")
                        row("PLACA") = veiculoDr("PLACA")
                        row("TIPO") = veiculoDr("TIPO")
                        row("GPS_ID") = veiculoDr("GPS_ID")
                        row("GPS_IP") = veiculoDr("GPS_IP")

                        ' The vehicle code is inserted as a bare number. Only the first matching
                        ' team supplies the name, and "<Sem equipe>" is used when no team row has
                        ' this vehicle code.
                        Dim equipeRows = equipeDt.Select($" COD_VEICULO = {row("COD_VEICULO")} ")

                        If Not equipeRows.Length = 0 Then
                            row("EQUIPE") = equipeRows(0)("NOME")
                        Else
                            row("EQUIPE") = "<Sem equipe>"
                        End If

                        ' mergedDr is declared as Nothing in each loop pass and is not assigned
                        ' afterwards, so the position, including latitude, longitude and time,
                        ' comes from the first matching GPS row.
                        If Not mergedDr Is Nothing AndAlso mergedDr.Length > 0 Then
                            If mergedDr(0)("GPS_DH") > gpsDr(0)("GPS_DH") Then
                                row("GPS_LAT") = mergedDr(0)("GPS_LAT")
                                row("GPS_LONG") = mergedDr(0)("GPS_LONG")
                                row("GPS_DH") = mergedDr(0)("GPS_DH")
                            Else
                                row("GPS_LAT") = gpsDr(0)("GPS_LAT")
                                row("GPS_LONG") = gpsDr(0)("GPS_LONG")
                                row("GPS_DH") = gpsDr(0)("GPS_DH")
                            End If
                        Else
                            row("GPS_LAT") = gpsDr(0)("GPS_LAT")
                            row("GPS_LONG") = gpsDr(0)("GPS_LONG")
                            row("GPS_DH") = gpsDr(0)("GPS_DH")

                        End If
                        ' A row is added only inside the GPS-match branch, which keeps the result
                        ' limited to vehicles that have readings.
                        mergedDt.Rows.Add(row)
                    End If
                End If
            Next
            Return mergedDt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Validates the vehicle and then saves it through DBVeiculo. Any failed rule throws
    ''' ApplicationException before anything is written. Checks run in order: required fields, GPS
    ''' ID uniqueness, the deactivation guard, the two parameter rules, then the save.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' In VB, a Nothing string compares equal to String.Empty with =, so a Nothing plate or
        ' type also fails these required checks. Central is the third required field.
        If _Placa = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmVeiculosColPLACA")))
        If Not _CodCentral.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmVeiculosColCOD_CENTRAL")))
        If _Tipo = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmVeiculosColTIPO")))


        'Montar validação para não permitir que o veiculo utilize o mesmo serial
        If Not String.IsNullOrEmpty(_GPSId) Then
            ' Integer.MaxValue as the row limit fetches every vehicle that shares this GPS ID.
            Dim veiculo = CarregaArray(New FiltroVeiculo() With {.GPSId = _GPSId}, Integer.MaxValue, Trans)
            If veiculo.Length > 0 Then
                Dim veiculosExistente = New List(Of BOVeiculo)
                veiculosExistente.AddRange(veiculo)

                For Each v In veiculosExistente
                    ' Any match other than this vehicle is a conflict. A vehicle that has not been
                    ' saved yet (no CodVeiculo) conflicts with every match. Example: saving
                    ' vehicle 10 with a GPS ID also used by vehicle 12 throws and names vehicle
                    ' 12's plate.
                    If Not _CodVeiculo.HasValue OrElse v.CodVeiculo.Value <> _CodVeiculo.Value Then
                        Throw New ApplicationException($"GPS ID está associado no veículo {v.Placa}.")
                    End If
                Next
            End If

            ' Teams and vehicles share GPS IDs, so any team that already uses this ID blocks the
            ' save, whether or not it is linked to this vehicle.
            Dim equipe = BOEquipe.CarregaArray(New FiltroEquipe() With {.GPSId = _GPSId}, Integer.MaxValue, Trans)

            If equipe.Length > 0 Then
                Throw New ApplicationException($"GPS ID está associado na equipe {equipe(0).Nome}.")
            End If
        End If

        ' Finds the first team linked to this vehicle code, or Nothing. This team is used by the
        ' deactivation guard and passed to both parameter checks.
        Dim equipeBO As BOEquipe = BOEquipe.CarregaArray(New FiltroEquipe() With {.CodVeiculo = CodVeiculo}, 0, Trans).ToList.FirstOrDefault

        If Me.CodVeiculo.HasValue Then
            ' The guard applies only to an existing vehicle being saved as inactive, where Nothing
            ' counts as inactive. The stored state is read into a separate object so this instance
            ' keeps its edits. The save throws only if the stored record was active and a team is
            ' linked.
            If Ativo.GetValueOrDefault(False) = False Then
                Dim oBOVeiculoOld As New BOVeiculo
                If oBOVeiculoOld.Carrega(Me.CodVeiculo.Value, Trans) Then
                    If oBOVeiculoOld.Ativo.GetValueOrDefault(False) Then
                        If Not equipeBO Is Nothing Then
                            Throw New ApplicationException($"O veículo placa {Me.Placa} está vinculado uma equipe e não pode ser desativado.")
                        End If
                    End If
                End If
            End If
        End If

        ' Both parameter rules receive the linked team, which may be Nothing, together with this
        ' vehicle, and run after all local validations.
        Parametros.Parametro128.PodeAssociar(equipeBO, Me, Trans)
        Parametros.Parametro129.PodeAssociar(equipeBO, Me, Trans)

        DBVeiculo.Salva(Me, Trans)
    End Sub
    ''' <summary>
    ''' Removal requires both the vehicle code and Tstamp to be set, and either missing value throws
    ''' the same not-yet-saved message before DBVeiculo is called.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodVeiculo.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabVEICULOSSingular").ToLower))
        If Not Me._Tstamp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabVEICULOSSingular").ToLower))
        DBVeiculo.Remove(Me, Trans)
    End Sub

End Class
