' Holds one user's acknowledgement of the checklist alert for a team, identified by its own code
' and also looked up by the user and team pair. Loading, listing, saving and removing are passed
' to DBChecklistCienciaAlerta along with this instance. Equipe and Usuario load the related
' objects from the stored codes and reuse them while the codes still match. RegistraCiencia is the
' transactional entry point: it loads by user and team, keeps the latest date and saves.
Namespace Checklist

	Public Class BOChecklistCienciaAlerta

#Region "Atributos da Tabela"

		''' <summary>
		''' Team code; Salva refuses to run while it is empty. The cached _refCodEquipe is reused
		''' only while its own code equals this one.
		''' </summary>
		Protected Friend _CodEquipe As Nullable(Of Integer)
		Protected Friend _refCodEquipe As BOEquipe
		Protected Friend _CodChecklistCienciaAlerta As Nullable(Of Integer)
		Protected Friend _CodUsuario As Nullable(Of Integer)
		Protected Friend _refCodUsuario As BOUsuario
		Protected Friend _Datahora As Nullable(Of DateTime)
		''' <summary>
		''' Remove requires this as well as the key, so an object that lacks it cannot be removed
		''' even when its key is set.
		''' </summary>
		Protected Friend _Tstamp As Nullable(Of Integer)

#End Region

#Region "Propriedades Públicas da Tabela"

		Public Property CodEquipe() As Nullable(Of Integer)
			Get
				Return _CodEquipe
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_CodEquipe = Value
			End Set
		End Property

		''' <summary>
		''' Reloads when there is no cache, no team code, a cached object without a code, or a code
		''' mismatch. For example, _CodEquipe 5 with a cached team 3 calls Carrega(5) on the same
		''' instance, while 5 and 5 return the cache without a query. With no team code it returns a
		''' new empty BOEquipe.
		''' </summary>
		Public ReadOnly Property Equipe() As BOEquipe
			Get
				Dim carrega As Boolean = False

				If _refCodEquipe Is Nothing Then
					_refCodEquipe = New BOEquipe
					carrega = True
				End If
				If Not carrega And Not _CodEquipe.HasValue Then
					carrega = True
				End If
				If Not carrega And Not _refCodEquipe.CodEquipe.HasValue Then
					carrega = True
				End If
				If Not carrega Then
					' Both values are known to exist here, because the earlier checks set carrega
					' whenever either is missing.
					If _refCodEquipe.CodEquipe.Value <> _CodEquipe.Value Then
						carrega = True
					End If
				End If
				If carrega Then
					If _CodEquipe Is Nothing Then
						_refCodEquipe = New BOEquipe
					Else
						_refCodEquipe.Carrega(_CodEquipe.Value)
					End If
				End If
				Return _refCodEquipe
			End Get
		End Property

		Public Property CodChecklistCienciaAlerta() As Nullable(Of Integer)
			Get
				Return _CodChecklistCienciaAlerta
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_CodChecklistCienciaAlerta = Value
			End Set
		End Property

		Public Property CodUsuario() As Nullable(Of Integer)
			Get
				Return _CodUsuario
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_CodUsuario = Value
			End Set
		End Property

		''' <summary>
		''' Same caching rule as Equipe, applied to the user code and BOUsuario.
		''' </summary>
		Public ReadOnly Property Usuario() As BOUsuario
			Get
				Dim carrega As Boolean = False

				If _refCodUsuario Is Nothing Then
					_refCodUsuario = New BOUsuario
					carrega = True
				End If
				If Not carrega And Not _CodUsuario.HasValue Then
					carrega = True
				End If
				If Not carrega And Not _refCodUsuario.CodUsuario.HasValue Then
					carrega = True
				End If
				If Not carrega Then
					If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then
						carrega = True
					End If
				End If
				If carrega Then
					If _CodUsuario Is Nothing Then
						_refCodUsuario = New BOUsuario
					Else
						_refCodUsuario.Carrega(_CodUsuario.Value)
					End If
				End If
				Return _refCodUsuario
			End Get
		End Property

		Public Property Datahora() As Nullable(Of Date)
			Get
				Return _Datahora
			End Get
			Set(ByVal Value As Nullable(Of Date))
				_Datahora = Value
			End Set
		End Property

		Public Property Tstamp() As Nullable(Of Integer)
			Get
				Return _Tstamp
			End Get
			Set(ByVal Value As Nullable(Of Integer))
				_Tstamp = Value
			End Set
		End Property

#End Region

#Region "Métodos Públicos e Privados da Tabela"

		''' <summary>
		''' Clears the cached references too, so the next Equipe or Usuario read reloads from the
		''' codes.
		''' </summary>
		Protected Sub ZeraObjeto()
			_CodUsuario = Nothing
			_refCodUsuario = Nothing
			_CodEquipe = Nothing
			_refCodEquipe = Nothing
			_CodChecklistCienciaAlerta = Nothing
			_Datahora = Nothing
			_Tstamp = Nothing
		End Sub

		Public Function Carrega(ByVal CodChecklistCienciaAlerta As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
			Return DBChecklistCienciaAlerta.Carrega(Me, CodChecklistCienciaAlerta, Trans)
		End Function

		Public Function CarregaAK1(ByVal CodUsuario As Integer, ByVal CodEquipe As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
			Return DBChecklistCienciaAlerta.CarregaAK1(Me, CodUsuario, CodEquipe, Trans)
		End Function

		Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroChecklistCienciaAlerta, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
			' The variant without exclusions passes Nothing as the exception list.
			DBChecklistCienciaAlerta.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
		End Sub

		Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistCienciaAlerta, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
			DBChecklistCienciaAlerta.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
		End Sub

		Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistCienciaAlerta, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistCienciaAlerta()
			Return DBChecklistCienciaAlerta.CarregaArray(Filtro, nMaxReg, Trans)
		End Function

		''' <summary>
		''' User and team are the only checks before the data layer is called; the key, date and
		''' stamp may still be empty.
		''' </summary>
		Public Sub Salva(Optional ByVal Trans As Object = Nothing)
			If Not _CodUsuario.HasValue Then Throw New ApplicationException("Usuário : Campo obrigatório não preenchido.")
			If Not _CodEquipe.HasValue Then Throw New ApplicationException("Termo: Campo obrigatório não preenchido.")
			DBChecklistCienciaAlerta.Salva(Me, Trans)
		End Sub

		Public Sub Remove(Optional ByVal Trans As Object = Nothing)
			If Not _CodChecklistCienciaAlerta.HasValue Then Throw New ApplicationException("Este termo ainda não foi salvo no banco de dados para poder ser removido.")
			If Not _Tstamp.HasValue Then Throw New ApplicationException("Este termo ainda não foi salvo no banco de dados para poder ser removido.")
			DBChecklistCienciaAlerta.Remove(Me, Trans)
		End Sub

		''' <summary>
		''' Builds a fresh record on every call, stamped with BOMisc.DataHoraAtual. It does not
		''' first look up the user and team pair and runs outside any transaction, unlike
		''' RegistraCiencia.
		''' </summary>
		Public Shared Sub AceitaTermo(ByVal CodUsuario As Integer, ByVal CodEquipe As Integer)
			Try
				Dim ciencia As New BOChecklistCienciaAlerta
				ciencia.CodUsuario = CodUsuario
				ciencia.CodEquipe = CodEquipe
				ciencia.Datahora = BOMisc.DataHoraAtual(Nothing, Nothing)
				ciencia.Salva()
			Catch ex As Exception
				Throw
			End Try
		End Sub

		''' <summary>
		''' 	Registra a ciencia breve dada pelo usuário sobre o alerta de checklists
		''' </summary>
		Public Shared Sub RegistraCiencia(codUsuario As Integer, codEquipe As Integer, datahora As Date)
			' Declared before Try so the Catch block can end the same transaction on failure.
			Dim t As Object = Nothing
			Try
				t = DBControl.CriaTransacao(eDatabases.CHK)
				Dim ciencia As New BOChecklistCienciaAlerta
				If ciencia.CarregaAK1(codUsuario, codEquipe, t) Then
					' Only moves the date forward. A stored 10:00 with datahora 09:00 stays 10:00,
					' while 11:00 replaces it, and a stored record without a date takes the new
					' one. The record is saved either way.
					If Not ciencia.Datahora.HasValue OrElse ciencia.Datahora.Value < datahora Then
						ciencia.Datahora = datahora
					End If
				Else
					ciencia.CodEquipe = codEquipe
					ciencia.CodUsuario = codUsuario
					ciencia.Datahora = datahora
				End If
				ciencia.Salva(t)
				' Ended with True only after Salva succeeds; any exception ends it with False and
				' is rethrown.
				DBControl.FinalizaTransacao(t, True)
			Catch ex As Exception
				DBControl.FinalizaTransacao(t, False)
				Throw
			End Try
		End Sub

#End Region

	End Class

End Namespace
