' Holds one aircraft setup record in memory, with nullable fields so that unset values differ from
' zeros, and hands loading, saving, removal and list filling to DBSetupAeronave. The Aeronave
' property lazily resolves the BOAeronave for CodNave and reuses the cached instance while its
' code still matches. Carrega drops that cache, so the next read follows the newly loaded CodNave.
' Salva and Remove check required fields first and raise a localized ApplicationException before
' reaching the database layer.
Imports System
Imports TeldeRex

Public Class BOSetupAeronave
	''' <summary>
	''' Defaults to Producao and is copied to the referenced BOAeronave each time it is created or
	''' reloaded, so set CurrentDB before reading Aeronave.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property

	'*----------------------------------------------------------------------------------------'
	'*	PROPRIEDADES                                                                          '
	'*----------------------------------------------------------------------------------------'
	Protected Friend _Ativo As Nullable(Of Boolean)

	Public Property Ativo() As Nullable(Of Boolean)
		Get
			Return _Ativo
		End Get
		Set(ByVal Value As Nullable(Of Boolean))
			_Ativo = value
		End Set
	End Property

	Protected Friend _CargaMax As Nullable(Of Single)

	Public Property CargaMax() As Nullable(Of Single)
		Get
			Return _CargaMax
		End Get
		Set(ByVal Value As Nullable(Of Single))
			_CargaMax = value
		End Set
	End Property

	Protected Friend _CodNave As Nullable(Of Integer)

	Public Property CodNave() As Nullable(Of Integer)
		Get
			Return _CodNave
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_CodNave = value
		End Set
	End Property

	Protected Friend _refCodNave As BOAeronave

	Public ReadOnly Property Aeronave() As BOAeronave
    Get
      ' A reload is needed when nothing is cached, CodNave is empty, the cached aircraft has no
      ' code, or its code differs. For example, CodNave 5 with a cached aircraft coded 5 returns
      ' the cache with no database call, while changing CodNave to 7 runs Carrega(7) on the same
      ' instance.
      Dim needRefresh As Boolean = False

      If _refCodNave Is Nothing Then
        _refCodNave = New BOAeronave
        _refCodNave.CurrentDB = _DefaultDB
        needRefresh = True
      End If

      If Not needRefresh And Not _CodNave.HasValue Then
        needRefresh = True
      End If

      If Not needRefresh And Not _refCodNave.CodNave.HasValue Then
        needRefresh = True
      End If

      If Not needRefresh Then
        If _refCodNave.CodNave.Value <> _CodNave.Value Then
          needRefresh = True
        End If
      End If

      If needRefresh Then
        ' Without a CodNave, a blank BOAeronave replaces the cache, so every read while CodNave is
        ' unset yields a new empty object.
        If Not _CodNave.HasValue Then
          _refCodNave = New BOAeronave
          _refCodNave.CurrentDB = _DefaultDB
        Else
          _refCodNave.CurrentDB = _DefaultDB
          _refCodNave.Carrega(_CodNave.Value)
        End If
      End If

      Return _refCodNave
    End Get
  End Property

	Protected Friend _CodSetup As Nullable(Of Integer)

	Public Property CodSetup() As Nullable(Of Integer)
		Get
			Return _CodSetup
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_CodSetup = value
		End Set
	End Property

	Protected Friend _Lotacao As Nullable(Of Integer)

	Public Property Lotacao() As Nullable(Of Integer)
		Get
			Return _Lotacao
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_Lotacao = value
		End Set
	End Property

	Protected Friend _Nome As String

	Public Property Nome() As String
		Get
			Return _Nome
		End Get
		Set(ByVal Value As String)
			' Value must not be Nothing, because Length is read first; a 51-character name raises
			' with the localized field name, the limit and the rejected text.
			If value.Length > 50 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmSetupAeronavesColNOME"), "50", value))
			Else
				_Nome = value
			End If
		End Set
	End Property

	Protected Friend _Tstamp As Nullable(Of Integer)

	Public Property Tstamp() As Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_Tstamp = value
		End Set
	End Property

	Protected Sub ZeraObjeto()
		_Ativo = Nothing
		_CargaMax = Nothing
		_CodNave = Nothing
		_refCodNave = Nothing
		_CodSetup = Nothing
    _Lotacao = Nothing
    ' Nome is reset to String.Empty, which Salva rejects as a missing name.
    _Nome = String.Empty
    _Tstamp = Nothing
  End Sub

  Public Function Carrega(ByVal CodSetup As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
    ' The database layer fills this object's fields, then the cached aircraft is cleared so the
    ' next Aeronave read reloads against the new CodNave.
    Dim ret As Boolean = DBSetupAeronave.Carrega(Me, CodSetup, Trans)
    _refCodNave = Nothing

    Return ret
  End Function

  Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroSetupAeronave, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
    DBSetupAeronave.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
  End Sub

  Public Sub Salva(Optional ByVal Trans As Object = Nothing)
    ' Checks run in the order Ativo, CodNave, Nome, and the first missing field stops the save. A
    ' Nothing name also fails, since VB string equality treats Nothing as String.Empty.
    If Not _Ativo.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSetupAeronavesColATIVO")))
    If Not _CodNave.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSetupAeronavesColCOD_NAVE")))
    If _Nome = String.Empty Then Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmSetupAeronavesColNOME")))
    DBSetupAeronave.Salva(Me, Trans)
  End Sub

  Public Sub Remove(Optional ByVal Trans As Object = Nothing)
    ' Both the key and Tstamp must be present, so only a saved or loaded record can be removed;
    ' either one missing gives the same message.
    If Not _CodSetup.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabSETUP_AERONAVESSingular").ToLower))
    If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabSETUP_AERONAVESSingular").ToLower))
    DBSetupAeronave.Remove(Me, Trans)
  End Sub

End Class
