' Represents one observation tied to a chamado and a usuario. It keeps the column values in
' nullable fields and hands all database work to DBObservacao. Instance methods load a record by
' CodObs, check and save it, or remove it, while the shared methods return filtered sets as a
' DataTable or an array. The Chamado and Usuario properties lazily load the related objects from
' the code fields, using this object's database selector. SalvaObs saves the observation and an
' optional BOClassificacaoChamado in one transaction, and opens its own transaction on CurrentDB
' when the caller passes none.
Imports SAPHDAO
Imports System.Data
Imports SAPHDAO.DBControl
Imports SyleNia
Imports TeldeRex

Public Class BOObservacao
	''' <summary>
	''' Chooses the database this object works against. It defaults to Producao, is copied into
	''' BOChamado and BOUsuario before each lazy load, and is where SalvaObs creates its own
	''' transaction.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao


	Protected Friend _CodChamado 			As Integer? 
	Protected Friend _refCodChamado			As BOChamado
	Protected Friend _CodObs 			As Integer? 
	Protected Friend _CodUsuario 			As Integer? 
	Protected Friend _refCodUsuario			As BOUsuario
	Protected Friend _Datahora 			As DateTime? 
	Protected Friend _Obs 			As String 
	''' <summary>
	''' Remove refuses to run unless both this and _CodObs hold values.
	''' </summary>
	Protected Friend _Tstamp 			As Integer? 
	Protected Friend _TipoObservacao 			As Integer? 

	Public SaveAs As Boolean = False

#Region "Propriedades"

	Public Property CurrentDB As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal value As eDatabases)
			_DefaultDB = value
		End Set
	End Property


	Public Property CodChamado As Integer? 
		Get
			CodChamado = _CodChamado
		End Get
		Set ( value As Integer? )
			_CodChamado = value
		End Set
	End Property

	''' <summary>
	''' Reloads when there is no cached chamado, no _CodChamado, no code on the cached object, or
	''' when the two codes differ; otherwise it returns the cache. For example, with _CodChamado 5
	''' and a cached chamado 5 nothing is read, but after CodChamado is set to 7 the next read calls
	''' Carrega(7). With no _CodChamado it returns a fresh, empty BOChamado instead.
	''' </summary>
	Public ReadOnly Property Chamado As BOChamado
		Get
			Dim bCarrega As Boolean = False
			If _refCodChamado Is Nothing Then
				_refCodChamado = New BOChamado
				_refCodChamado.CurrentDB = _DefaultDB
				bCarrega = True
			End If
	
			If bCarrega = False And Not _CodChamado.HasValue Then
				bCarrega = True
			End If
	
			If bCarrega = False And Not _refCodChamado.CodChamado.HasValue Then
				bCarrega = True
			End If
	
			If bCarrega = False Then
				' Reached only when both codes have values, so both .Value reads are safe from a
				' missing value here.
				If _refCodChamado.CodChamado.Value <> _CodChamado.Value Then
					bCarrega = True
				End If
			End If
	
			If bCarrega Then
				If _CodChamado.HasValue = False Then
					_refCodChamado = New BOChamado
					_refCodChamado.CurrentDB = _DefaultDB
				Else
					_refCodChamado.CurrentDB = _DefaultDB
					_refCodChamado.Carrega( _CodChamado.Value )
				End If
			End If
	
			Chamado = _refCodChamado
		End Get
	End Property

	Public Property CodObs As Integer? 
		Get
			CodObs = _CodObs
		End Get
		Set ( value As Integer? )
			_CodObs = value
		End Set
	End Property

	Public Property CodUsuario As Integer? 
		Get
			CodUsuario = _CodUsuario
		End Get
		Set ( value As Integer? )
			_CodUsuario = value
		End Set
	End Property

	''' <summary>
	''' Uses the same reload rules as Chamado, keyed on _CodUsuario and the cached BOUsuario's
	''' CodUsuario.
	''' </summary>
	Public ReadOnly Property Usuario As BOUsuario
		Get
			Dim bCarrega As Boolean = False
			If _refCodUsuario Is Nothing Then
				_refCodUsuario = New BOUsuario
				_refCodUsuario.CurrentDB = _DefaultDB
				bCarrega = True
			End If
	
			If bCarrega = False And Not _CodUsuario.HasValue Then
				bCarrega = True
			End If
	
			If bCarrega = False And Not _refCodUsuario.CodUsuario.HasValue Then
				bCarrega = True
			End If
	
			If bCarrega = False Then
				If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then
					bCarrega = True
				End If
			End If
	
			If bCarrega Then
				If _CodUsuario.HasValue = False Then
					_refCodUsuario = New BOUsuario
					_refCodUsuario.CurrentDB = _DefaultDB
				Else
					_refCodUsuario.CurrentDB = _DefaultDB
					_refCodUsuario.Carrega( _CodUsuario.Value )
				End If
			End If
	
			Usuario = _refCodUsuario
		End Get
	End Property

	Public Property Datahora As DateTime? 
		Get
			Datahora = _Datahora
		End Get
		Set ( value As DateTime? )
			_Datahora = value
		End Set
	End Property

	Public Property Obs As String 
		Get
			Obs = _Obs
		End Get
		Set ( value As String )
			_Obs = value
		End Set
	End Property

	Public Property Tstamp As Integer? 
		Get
			Tstamp = _Tstamp
		End Get
		Set ( value As Integer? )
			_Tstamp = value
		End Set
	End Property

	Public Property TipoObservacao As Integer? 
		Get
			TipoObservacao = _TipoObservacao
		End Get
		Set ( value As Integer? )
			_TipoObservacao = value
		End Set
	End Property


#End Region

#Region "Metodos"

	Protected Sub ZeraObjeto()
		_CodChamado  = Nothing
		_refCodChamado = Nothing
		_CodObs  = Nothing
		_CodUsuario  = Nothing
		_refCodUsuario = Nothing
		_Datahora  = Nothing
		_Obs  = String.Empty
		_Tstamp  = Nothing
		_TipoObservacao  = Nothing
	End Sub

	''' <summary>
	''' Returns whatever DBObservacao.Carrega reports. The cached related objects are then dropped,
	''' so the next Chamado or Usuario read rebuilds them from the codes just loaded.
	''' </summary>
	Public Function Carrega( ByVal CodObs As Integer, _
			Optional ByVal Trans As Object = Nothing ) As Boolean
		Carrega = DBObservacao.Carrega(Me,  CodObs, Trans)
		_refCodChamado = Nothing
		_refCodUsuario = Nothing
	End Function

	Public Sub Salva( Optional ByVal Trans As Object = Nothing )

		' Each missing required field throws an ApplicationException before anything reaches
		' DBObservacao. The message is a localized template filled with the localized column name.
		If Not _CodChamado.HasValue Then
			Throw New ApplicationException( String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido" ) , 
												ML.Valor("frmObservacoesColCOD_CHAMADO") ) )
		End If

		If Not _CodUsuario.HasValue Then
			Throw New ApplicationException( String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido" ) , 
												ML.Valor("frmObservacoesColCOD_USUARIO") ) )
		End If

		If Not _Datahora.HasValue Then
			Throw New ApplicationException( String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido" ) , 
												ML.Valor("frmObservacoesColDATAHORA") ) )
		End If

		' VB string equality treats Nothing as equal to String.Empty, so a null text is rejected
		' as well as an empty one.
		If _Obs = String.Empty Then
			Throw New ApplicationException( String.Format( ML.Valor("WCampoObrigatorioNaoPreenchido" ) , 
												ML.Valor("frmObservacoesColOBS") ) )
		End If

		' A missing type falls back to Normal, so callers set it only for other kinds, such as the
		' Sistema entries written by SalvaObsAudio.
		If Not _TipoObservacao.HasValue Then
			_TipoObservacao = eTipoObservacao.Normal
		End If

		DBObservacao.Salva(Me, Trans )

	End Sub

	Public Sub Remove( Optional ByVal Trans As Object = Nothing )

		' Removal needs both the key and the timestamp. A missing one raises the same
		' not-yet-saved message.
		If Not _CodObs.HasValue Then
			Throw New ApplicationException( String.Format( ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido") , 
												ML.Valor("TabOBSERVACOESSingular").ToLower ) )
		End If

		If Not _Tstamp.HasValue Then
			Throw New ApplicationException( String.Format( ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido") , 
												ML.Valor("TabOBSERVACOESSingular").ToLower ) )
		End If

		DBObservacao.Remove(Me, Trans )

	End Sub

	''' <summary>
	''' Being shared, this uses the UseDB argument (Producao by default) rather than any instance's
	''' CurrentDB. Filtro, nMaxReg and Trans pass straight through.
	''' </summary>
	Public Shared Function CarregaDT( ByVal Filtro as FiltroObservacao, Optional ByVal nMaxReg As Integer = 0, _
			Optional ByVal Trans As Object = Nothing, _
			Optional ByVal UseDB As eDatabases = eDatabases.Producao ) As DataTable

		Return DBObservacao.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
	End Function

	Public Shared Function CarregaArray( ByVal Filtro as FiltroObservacao, Optional ByVal nMaxReg As Integer = 0, _
			Optional ByVal Trans As Object = Nothing, _
			Optional ByVal UseDB As eDatabases = eDatabases.Producao ) As BOObservacao()

		return DBObservacao.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
	End Function

	Public Sub SalvaObs( Optional oTrans As Object = Nothing, Optional oCC As BOClassificacaoChamado = Nothing, _
			Optional oCCRemove As Boolean = False )
		' Records whether the caller owns the transaction. Only when it does not does this method
		' create and finalize one.
		Dim vTemTrans = (oTrans IsNot Nothing)

		Try
			If Not vTemTrans Then oTrans = DBControl.CriaTransacao( CurrentDB )
			
			Salva( oTrans )
	
			' The classification is removed or saved in the same transaction as the observation. A
			' failure there goes to the Catch along with any failure from Salva.
			If oCC IsNot Nothing Then
				If oCCRemove Then
					oCC.Remove( oTrans )
				Else
					oCC.Salva( oTrans )
				End if
			End If

			If Not vTemTrans Then DBControl.FinalizaTransacao( oTrans, True )
		Catch ex As Exception
			' Only a transaction created here that still has a connection is finalized with False.
			' A caller's transaction is left to the caller, and the exception is rethrown
			' unchanged.
			If Not vTemTrans AndAlso oTrans IsNot Nothing AndAlso oTrans.Connection IsNot Nothing Then
				DBControl.FinalizaTransacao( oTrans, False )
			End If
			Throw
		Finally
			If Not vTemTrans AndAlso oTrans IsNot Nothing AndAlso oTrans.Connection IsNot Nothing Then
				DBControl.FinalizaTransacao( oTrans, False )
			End If
		End Try
	End Sub

	''' <summary>
	''' Writes a Sistema-type observation through Salva on the given database. When Database has no
	''' value, nothing is saved and no error is raised. Salva's checks still apply, so an empty Obs
	''' throws.
	''' </summary>
	Public Shared Sub SalvaObsAudio( ByVal CodChamado As Integer, ByVal CodUsuario As Integer, ByVal Data As DateTime, _
				ByVal Obs As String, Database As eDatabases?, Optional ByVal Trans As Object = Nothing )
		If Database.HasValue Then
			Dim oObs As New BOObservacao() With { .CurrentDB = Database.Value, _
															.CodChamado = CodChamado, _
															.CodUsuario = CodUsuario, _
															.Datahora = Data, _
															.Obs = Obs, _
															.TipoObservacao = eTipoObservacao.Sistema }
			oObs.Salva(Trans)
		End If
	End Sub

#End Region

End Class
