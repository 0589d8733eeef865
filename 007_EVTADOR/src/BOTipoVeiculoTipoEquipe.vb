' Links a vehicle type to a team type, exposing both codes plus lazily loaded BOTipoVeiculo and
' BOTipoEquipe objects that inherit this object's CurrentDB. Reads reconcile each cached object
' with its code and reload on mismatch, and Carrega clears both caches so they refresh after a
' load. Shared helpers forward list loads and list saves keyed by either side to
' DBTipoVeiculoTipoEquipe. Salva requires both codes, and Remove first calls
' Parametro128.PodeDesassociar for the pair before deleting.
Imports SyleNia
Imports TeldeRex
Imports SAPHHBO
Imports EVTADOR.Parametros

Public Class BOTipoVeiculoTipoEquipe

    ''' <summary>
    ''' Database selector copied onto the referenced vehicle-type and team-type objects whenever
    ''' they are created or reloaded.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Property CurrentDB() As eDatabases
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
        Get
            Return _DefaultDB
        End Get
    End Property

    Protected Friend _CodTipoVeiculo As Nullable(Of Int32)
    Protected Friend _refCodTipoVeiculo As BOTipoVeiculo
    Property CodTipoVeiculo() As Nullable(Of Int32)
        Get
            Return _CodTipoVeiculo
        End Get
        Set(ByVal vData As Nullable(Of Int32))
            _CodTipoVeiculo = vData
        End Set
    End Property
    ''' <summary>
    ''' Reloads when there is no cache, when either code is empty, or when the codes differ. For
    ''' example, _CodTipoVeiculo 4 with a cached type 9 calls Carrega(4) on the cached object.
    ''' CurrentDB is copied before each creation and load so the referenced type is read from the
    ''' same database as this link.
    ''' </summary>
    ReadOnly Property TipoVeiculo() As BOTipoVeiculo
        Get
            Dim vLimpa As Boolean = False
            If _refCodTipoVeiculo Is Nothing Then
                _refCodTipoVeiculo = New BOTipoVeiculo
                _refCodTipoVeiculo.CurrentDB = _DefaultDB
                vLimpa = True
            End If
            If Not vLimpa And Not _CodTipoVeiculo.HasValue Then
                vLimpa = True
            End If
            If Not vLimpa And Not _refCodTipoVeiculo.CodTipoVeiculo.HasValue Then
                vLimpa = True
            End If
            If Not vLimpa Then
                If _refCodTipoVeiculo.CodTipoVeiculo.Value <> _CodTipoVeiculo.Value Then
                    vLimpa = True
                End If
            End If
            If vLimpa Then
                If Not _CodTipoVeiculo.HasValue Then
                    _refCodTipoVeiculo = New BOTipoVeiculo
                    _refCodTipoVeiculo.CurrentDB = _DefaultDB
                Else
                    _refCodTipoVeiculo.CurrentDB = _DefaultDB
                    ' The load runs without a transaction, even if this link was loaded inside
                    ' one.
                    _refCodTipoVeiculo.Carrega(_CodTipoVeiculo.Value)
                End If
            End If
            Return _refCodTipoVeiculo
        End Get
    End Property
    Protected Friend _CodTipoVeiculoTipoEquipe As Nullable(Of Int32)
    Property CodTipoVeiculoTipoEquipe() As Nullable(Of Int32)
        Get
            Return _CodTipoVeiculoTipoEquipe
        End Get
        Set(ByVal vData As Nullable(Of Int32))
            _CodTipoVeiculoTipoEquipe = vData
        End Set
    End Property

    Protected Friend _CodTipoEquipe As Nullable(Of Int32)
    Protected Friend _refCodTipoEquipe As BOTipoEquipe
    Property CodTipoEquipe() As Nullable(Of Int32)
        Get
            Return _CodTipoEquipe
        End Get
        Set(ByVal vData As Nullable(Of Int32))
            _CodTipoEquipe = vData
        End Set
    End Property
    ''' <summary>
    ''' Uses the same reconciliation as TipoVeiculo for the team type, again copying _DefaultDB
    ''' before creating or loading and passing no transaction.
    ''' </summary>
    ReadOnly Property TipoEquipe() As BOTipoEquipe
        Get
            Dim vLimpa As Boolean = False
            If _refCodTipoEquipe Is Nothing Then
                _refCodTipoEquipe = New BOTipoEquipe
                _refCodTipoEquipe.CurrentDB = _DefaultDB
                vLimpa = True
            End If
            If Not vLimpa And Not _CodTipoEquipe.HasValue Then
                vLimpa = True
            End If
            If Not vLimpa And Not _refCodTipoEquipe.CodTipoEquipe.HasValue Then
                vLimpa = True
            End If
            If Not vLimpa Then
                If _refCodTipoEquipe.CodTipoEquipe.Value <> _CodTipoEquipe.Value Then
                    vLimpa = True
                End If
            End If
            If vLimpa Then
                If Not _CodTipoEquipe.HasValue Then
                    _refCodTipoEquipe = New BOTipoEquipe
                    _refCodTipoEquipe.CurrentDB = _DefaultDB
                Else
                    _refCodTipoEquipe.CurrentDB = _DefaultDB
                    _refCodTipoEquipe.Carrega(_CodTipoEquipe.Value, Nothing)
                End If
            End If
            Return _refCodTipoEquipe
        End Get
    End Property

    ''' <summary>
    ''' Clears codes and caches but leaves _DefaultDB as it was set.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodTipoVeiculo = Nothing ' Int32
        _refCodTipoVeiculo = Nothing
        _CodTipoVeiculoTipoEquipe = Nothing ' Int32
        _CodTipoEquipe = Nothing ' Int32
        _refCodTipoEquipe = Nothing
    End Sub

    Public Function Carrega(ByVal CodTipoVeiculoTipoEquipe As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim Retorno As Boolean = DBTipoVeiculoTipoEquipe.Carrega(Me, CodTipoVeiculoTipoEquipe, Trans)
        ' Caches are dropped so the next TipoVeiculo or TipoEquipe read fetches objects matching
        ' the loaded codes. The load result is kept in Retorno first.
        _refCodTipoVeiculo = Nothing
        _refCodTipoEquipe = Nothing
        Carrega = Retorno
    End Function

    ''' <summary>
    ''' Looks up the link by its vehicle-type and team-type pair; either code may be Nothing and is
    ''' forwarded as is.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodTipoVeiculo As Nullable(Of Int32), ByVal CodTipoEquipe As Nullable(Of Int32), Optional ByVal Trans As Object = Nothing) As Boolean
        CarregaAK1 = DBTipoVeiculoTipoEquipe.CarregaAK1(Me, CodTipoVeiculo, CodTipoEquipe, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTipoVeiculoTipoEquipe, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        ' Delegates to the exception-list variant with Nothing as the exception list.
        DBTipoVeiculoTipoEquipe.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTipoVeiculoTipoEquipe, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBTipoVeiculoTipoEquipe.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Dentro is forwarded unchanged with the vehicle-type code and filter.
    ''' CarregaListaFKCodTipoEquipe does the same for the team-type side.
    ''' </summary>
    Public Shared Sub CarregaListaFKCodTipoVeiculo(ByVal oList As Object, ByVal CodTipoVeiculo As Nullable(Of Int32), ByVal Dentro As Boolean, ByVal Filtro As FiltroTipoVeiculoTipoEquipe, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBTipoVeiculoTipoEquipe.CarregaListaFKCodTipoVeiculo(oList, CodTipoVeiculo, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaFKCodTipoEquipe(ByVal oList As Object, ByVal CodTipoEquipe As Nullable(Of Int32), ByVal Dentro As Boolean, ByVal Filtro As FiltroTipoVeiculoTipoEquipe, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBTipoVeiculoTipoEquipe.CarregaListaFKCodTipoEquipe(oList, CodTipoEquipe, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Saves the links in oList for the given vehicle type with no transaction parameter.
    ''' SalvaListaCodTipoEquipe does the same keyed by team type.
    ''' </summary>
    Public Shared Sub SalvaListaCodTipoVeiculo(ByVal oList As Object, ByVal CodTipoVeiculo As Nullable(Of Int32))
        DBTipoVeiculoTipoEquipe.SalvaListaCodTipoVeiculo(oList, CodTipoVeiculo)
    End Sub

    Public Shared Sub SalvaListaCodTipoEquipe(ByVal oList As Object, ByVal CodTipoEquipe As Nullable(Of Int32))
        DBTipoVeiculoTipoEquipe.SalvaListaCodTipoEquipe(oList, CodTipoEquipe)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroTipoVeiculoTipoEquipe, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOTipoVeiculoTipoEquipe()
        CarregaArray = DBTipoVeiculoTipoEquipe.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Both codes are required before persisting, and each missing one throws its own message.
        If _CodTipoVeiculo Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTipoVeiculosRegioesColCOD_PESSOA")))
        End If
        If _CodTipoEquipe Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTipoVeiculosRegioesColCOD_REGIAO")))
        End If
        DBTipoVeiculoTipoEquipe.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If _CodTipoVeiculoTipoEquipe Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabTIPOS_VEICULOS_TIPOS_EQUIPESSingular").ToLower))
        End If

        ' Runs before the delete, so any exception it raises stops the removal. It reads .Value of
        ' both codes, so both must hold values at this point.
        Parametro128.PodeDesassociar(_CodTipoEquipe.Value, _CodTipoVeiculo.Value, Trans)

        DBTipoVeiculoTipoEquipe.Remove(Me, Trans)
    End Sub

'#CUSTOM_CODE_AREA_BEGIN:BOTipoVeiculoTipoEquipe:Implements

Public Shared Function CarregaListaFKCodTipoVeiculo(ByVal CodTipoVeiculo As Integer) As List(Of Integer)
' Returns the team-type codes linked to one vehicle type, in the order CarregaArray yields them;
' rows with team types 2 and 7 give {2, 7}. The catch rethrows with the original stack, so
' failures reach the caller unchanged.
Try
Dim result = New List(Of Integer)
' Filters only by vehicle type, with the default nMaxReg and no transaction.
Dim lista = BOTipoVeiculoTipoEquipe.CarregaArray(New FiltroTipoVeiculoTipoEquipe With {.CodTipoVeiculo = CodTipoVeiculo})
For Each item In lista
	result.Add(item.CodTipoEquipe.Value)
Next
Return result
Catch ex As Exception
Throw
End Try
End Function

'#CUSTOM_CODE_AREA_END

End Class
