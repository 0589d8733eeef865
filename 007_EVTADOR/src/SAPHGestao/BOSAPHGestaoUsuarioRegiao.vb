' Represents one link between a user and a region: nullable codes, a record key, a timestamp, and
' lazily loaded BOUsuario and BORegiao objects. Every load, save and remove is handed to
' DBSAPHGestaoUsuarioRegiao, with this object or a filter passed along. The Usuario and Regiao
' getters keep their cached objects in step with the current codes. Carrega clears those caches so
' the next getter call rebuilds them. Salva and the instance Remove check required fields before
' calling the data layer.
Imports EVTADOR.SAPHGestao

Namespace SAPHGestao

	Public Class BOSAPHGestaoUsuarioRegiao

		Protected Friend _CodUsuario As Nullable(Of Integer)
		''' <summary>
		''' Cached user for _CodUsuario. It is rebuilt by the Usuario getter whenever it no longer
		''' matches that code.
		''' </summary>
		Protected Friend _refCodUsuario As BOUsuario

		Protected Friend _CodUsuarioRegiao As Nullable(Of Integer)

		Protected Friend _CodRegiao As Nullable(Of Integer)
		Protected Friend _refCodRegiao As BORegiao

		Protected Friend _Tstamp As Nullable(Of Integer)


		Public Property CodUsuario() As Nullable(Of Integer)
			Get
				Return _CodUsuario
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_CodUsuario = Value
			End Set
		End Property

		''' <summary>
		''' Reloads when there is no cached object, _CodUsuario is null, the cached object has no
		''' code, or the codes differ. For example, if _CodUsuario is 5 and the cache holds user 3,
		''' it calls Carrega(5) on the same instance. When _CodUsuario is null, it returns a new
		''' empty BOUsuario rather than Nothing.
		''' </summary>
		Public ReadOnly Property Usuario() As BOUsuario
			Get
				Dim bRecarrega As Boolean = False

				If _refCodUsuario Is Nothing Then
					_refCodUsuario = New BOUsuario
					bRecarrega = True
				End If

				If Not bRecarrega And Not _CodUsuario.HasValue Then bRecarrega = True

				If Not bRecarrega And Not _refCodUsuario.CodUsuario.HasValue Then bRecarrega = True

				If Not bRecarrega Then
					' The checks above only leave bRecarrega False when both values are present,
					' so .Value cannot throw here.
					If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then bRecarrega = True
				End If

				If bRecarrega Then
					If Not _CodUsuario.HasValue Then
						_refCodUsuario = New BOUsuario
					Else
						' Loads into the existing cached instance instead of creating a new one.
						_refCodUsuario.Carrega(_CodUsuario.Value)
					End If
				End If
				Return _refCodUsuario
			End Get
		End Property

		Public Property CodUsuarioRegiao() As Nullable(Of Integer)
			Get
				Return _CodUsuarioRegiao
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_CodUsuarioRegiao = Value
			End Set
		End Property

		Public Property CodRegiao() As Nullable(Of Integer)
			Get
				Return _CodRegiao
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_CodRegiao = Value
			End Set
		End Property

		''' <summary>
		''' Same rules as Usuario, applied to _CodRegiao and BORegiao. A null code gives a new empty
		''' BORegiao.
		''' </summary>
		Public ReadOnly Property Regiao() As BORegiao
			Get
				Dim bRecarrega As Boolean = False

				If _refCodRegiao Is Nothing Then
					_refCodRegiao = New BORegiao
					bRecarrega = True
				End If

				If Not bRecarrega And Not _CodRegiao.HasValue Then bRecarrega = True

				If Not bRecarrega And Not _refCodRegiao.CodRegiao.HasValue Then bRecarrega = True

				If Not bRecarrega Then
					If _refCodRegiao.CodRegiao.Value <> _CodRegiao.Value Then bRecarrega = True
				End If

				If bRecarrega Then
					If Not _CodRegiao.HasValue Then
						_refCodRegiao = New BORegiao
					Else
						_refCodRegiao.Carrega(_CodRegiao.Value)
					End If
				End If
				Return _refCodRegiao
			End Get
		End Property

		Public Property Tstamp() As Nullable(Of Integer)
			Get
				Return _Tstamp
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_Tstamp = Value
			End Set
		End Property


		''' <summary>
		''' Clears the cached references along with the codes, so the next Usuario or Regiao access
		''' starts from a new object.
		''' </summary>
		Protected Sub ZeraObjeto()

			_CodUsuario = Nothing
			_refCodUsuario = Nothing

			_CodUsuarioRegiao = Nothing

			_CodRegiao = Nothing
			_refCodRegiao = Nothing

			_Tstamp = Nothing
		End Sub

		Public Function Carrega(ByVal CodUsuarioRegiao As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
			Dim bRetorno As Boolean

			bRetorno = DBSAPHGestaoUsuarioRegiao.Carrega(Me, CodUsuarioRegiao, Trans)

			' The load may have changed the codes. Dropping both caches makes the getters rebuild
			' them even when a code is unchanged but its related data is stale.
			_refCodUsuario = Nothing
			_refCodRegiao = Nothing

			Return bRetorno
		End Function


		''' <summary>
		''' Loads by the user and region pair. Unlike Carrega, it leaves the cached references in
		''' place, so the getters rely only on comparing codes to spot a change.
		''' </summary>
		Public Function CarregaAK1(ByVal CodUsuario As Nullable(Of Integer), ByVal CodRegiao As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean
			Return CBool(DBSAPHGestaoUsuarioRegiao.CarregaAK1(Me, CodUsuario, CodRegiao, Trans))
		End Function

		Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroSAPHGestaoUsuarioRegiao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
			' Same as the exception variant, called with no exception list.
			DBSAPHGestaoUsuarioRegiao.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
		End Sub

		Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroSAPHGestaoUsuarioRegiao, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
			DBSAPHGestaoUsuarioRegiao.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
		End Sub
		Public Shared Function CarregaArray(ByVal Filtro As FiltroSAPHGestaoUsuarioRegiao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOSAPHGestaoUsuarioRegiao()
			Return DBSAPHGestaoUsuarioRegiao.CarregaArray(Filtro, nMaxReg, Trans)
		End Function

		Public Shared Sub CarregaListaFKCodUsuario(ByVal oList As Object, ByVal CodUsuario As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroSAPHGestaoUsuarioRegiao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
			DBSAPHGestaoUsuarioRegiao.CarregaListaFKCodUsuario(oList, CodUsuario, Dentro, Filtro, nMaxReg, Trans)
		End Sub

		Public Shared Sub CarregaListaFKCodRegiao(ByVal oList As Object, ByVal CodRegiao As Nullable(Of Integer), ByVal Dentro As Boolean, ByVal Filtro As FiltroSAPHGestaoUsuarioRegiao, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
			DBSAPHGestaoUsuarioRegiao.CarregaListaFKCodRegiao(oList, CodRegiao, Dentro, Filtro, nMaxReg, Trans)
		End Sub

		Public Shared Sub SalvaListaCodUsuario(ByVal oList As Object, ByVal CodUsuario As Nullable(Of Integer))
			DBSAPHGestaoUsuarioRegiao.SalvaListaCodUsuario(oList, CodUsuario)
		End Sub

		Public Shared Sub SalvaListaCodRegiao(ByVal oList As Object, ByVal CodRegiao As Nullable(Of Integer))
			DBSAPHGestaoUsuarioRegiao.SalvaListaCodRegiao(oList, CodRegiao)
		End Sub

		Public Sub Salva(Optional ByVal Trans As Object = Nothing)
			' Both codes are checked before the data layer is called. A missing one raises
			' ApplicationException with a message from TeldeRex.ML, and nothing is written.
			If Not _CodUsuario.HasValue Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmUsuariosPerfisColCOD_USUARIO")))

			If Not _CodRegiao.HasValue Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmUsuariosPerfisColCOD_PERFIL")))

			DBSAPHGestaoUsuarioRegiao.Salva(Me, Trans)
		End Sub

		Public Sub Remove(Optional ByVal Trans As Object = Nothing)
			' A record without a key or a timestamp counts as never saved. Both cases raise the
			' same message.
			If Not _CodUsuarioRegiao.HasValue Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabUSUARIOS_PERFISSingular").ToLower))

			If Not _Tstamp.HasValue Then Throw New System.ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabUSUARIOS_PERFISSingular").ToLower))

			DBSAPHGestaoUsuarioRegiao.Remove(Me, Trans)
		End Sub
		Public Shared Sub Remove(ByVal filtro As FiltroSAPHGestaoUsuarioRegiao, Optional ByVal Trans As Object = Nothing)
			' A null or empty filter is rejected, so this call can never remove rows without
			' criteria.
			If filtro Is Nothing OrElse filtro.EhVazio Then Throw New ApplicationException("Remoção sem filtro não permitida.")
			DBSAPHGestaoUsuarioRegiao.Remove(filtro, Trans)
		End Sub
	End Class

End Namespace
