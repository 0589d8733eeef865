' Represents one database row that grants a checklist permission to a user, scoped by city, by
' region, as a member (Integrante) or with no scope. All row-level loading and saving goes through
' DBChecklistPermissaoUsuario. Reference properties lazily load the related user, permission, city
' and region from the key fields, reloading whenever a key no longer matches its cached object.
' SalvaLista makes the stored users for one permission and scope equal a given list inside a
' single transaction, and enforces that a user holds at most one permission of type Integrante.
' PossuiAlgumDireito is a one-row existence check by user and permission type.
Namespace Checklist
Public Class BOChecklistPermissaoUsuario
	''' <summary>
	''' These nullable keys and flags are Nothing until set or loaded. Protected Friend exposes them
	''' to subclasses and the rest of the assembly.
	''' </summary>
	Protected Friend _CodUsuario As Integer?
	Protected Friend _CodChecklistPermissaoUsuario As Integer?
	Protected Friend _CodChecklistPermissao As Integer?
	Protected Friend _CodCidade As Integer?
	Protected Friend _CodRegiao As Integer?
	Protected Friend _refCodChecklistPermissao As BOChecklistPermissao
	Protected Friend _refCodCidade As BOCidade
	Protected Friend _refCodRegiao As BORegiao
	Protected Friend _refCodUsuario As BOUsuario
	''' <summary>
	''' This flag scopes the grant to membership. SalvaLista filters on it for
	''' eChecklistTipoVinculo.Integrante.
	''' </summary>
	Protected Friend _Integrante As Boolean?
	Protected Friend _Tstamp As Integer?
	Public Sub New()
	End Sub
	Public Property CodUsuario() As Integer?
		Get
			Return _CodUsuario
		End Get
		Set(value As Integer?)
			_CodUsuario = value
		End Set
	End Property
	Public Property CodChecklistPermissaoUsuario() As Integer?
		Get
			Return _CodChecklistPermissaoUsuario
		End Get
		Set(value As Integer?)
			_CodChecklistPermissaoUsuario = value
		End Set
	End Property
	Public Property CodChecklistPermissao() As Integer?
		Get
			Return _CodChecklistPermissao
		End Get
		Set(value As Integer?)
			_CodChecklistPermissao = value
		End Set
	End Property
	Public Property CodCidade() As Integer?
		Get
			Return _CodCidade
		End Get
		Set(value As Integer?)
			_CodCidade = value
		End Set
	End Property
	Public Property CodRegiao() As Integer?
		Get
			Return _CodRegiao
		End Get
		Set(value As Integer?)
			_CodRegiao = value
		End Set
	End Property
	''' <summary>
	''' Reloads when nothing is cached, a key is Nothing or the keys differ. For example, if
	''' _CodUsuario is 7 and the cache holds user 4, it calls Carrega(7) on the cached instance.
	''' With _CodUsuario Nothing, an empty BOUsuario is returned.
	''' </summary>
	Public ReadOnly Property Usuario() As BOUsuario
		Get
			Dim reler As Boolean = False
			If _refCodUsuario Is Nothing Then
				_refCodUsuario = New BOUsuario()
				reler = True
			End If
			If reler = False And _CodUsuario Is Nothing Then reler = True
			If reler = False And _refCodUsuario.CodUsuario Is Nothing Then reler = True
			If reler = False Then If _refCodUsuario.CodUsuario <> _CodUsuario Then reler = True
			If reler Then
				If _CodUsuario Is Nothing Then
					_refCodUsuario = New BOUsuario()
				Else
					_refCodUsuario.Carrega(CType(_CodUsuario, Integer), Nothing)
				End If
			End If
			Return _refCodUsuario
		End Get
	End Property
	''' <summary>
	''' Uses the same cache-or-reload rule as Usuario, keyed on _CodChecklistPermissao. SalvaLista
	''' reads TipoPermissao through this property.
	''' </summary>
	Public ReadOnly Property ChecklistPermissao() As BOChecklistPermissao
		Get
			Dim reler As Boolean = False
			If _refCodChecklistPermissao Is Nothing Then
				_refCodChecklistPermissao = New BOChecklistPermissao()
				reler = True
			End If
			If reler = False And _CodChecklistPermissao Is Nothing Then reler = True
			If reler = False And _refCodChecklistPermissao.CodChecklistPermissao Is Nothing Then reler = True
			If reler = False Then If _refCodChecklistPermissao.CodChecklistPermissao <> _CodChecklistPermissao Then reler = True
			If reler Then
				If _CodChecklistPermissao Is Nothing Then
					_refCodChecklistPermissao = New BOChecklistPermissao()
				Else
					_refCodChecklistPermissao.Carrega(CType(_CodChecklistPermissao, Integer), Nothing)
				End If
			End If
			Return _refCodChecklistPermissao
		End Get
	End Property
	''' <summary>
	''' Uses the same rule, keyed on _CodCidade. An unscoped row yields an empty BOCidade.
	''' </summary>
	Public ReadOnly Property Cidade() As BOCidade
		Get
			Dim reler As Boolean = False
			If _refCodCidade Is Nothing Then
				_refCodCidade = New BOCidade()
				reler = True
			End If
			If reler = False And _CodCidade Is Nothing Then reler = True
			If reler = False And _refCodCidade.CodCidade Is Nothing Then reler = True
			If reler = False Then If _refCodCidade.CodCidade <> _CodCidade Then reler = True
			If reler Then
				If _CodCidade Is Nothing Then
					_refCodCidade = New BOCidade()
				Else
					_refCodCidade.Carrega(CType(_CodCidade, Integer), Nothing)
				End If
			End If
			Return _refCodCidade
		End Get
	End Property
	''' <summary>
	''' Uses the same rule, keyed on _CodRegiao.
	''' </summary>
	Public ReadOnly Property Regiao() As BORegiao
		Get
			Dim reler As Boolean = False
			If _refCodRegiao Is Nothing Then
				_refCodRegiao = New BORegiao()
				reler = True
			End If
			If reler = False And _CodRegiao Is Nothing Then reler = True
			If reler = False And _refCodRegiao.CodRegiao Is Nothing Then reler = True
			If reler = False Then If _refCodRegiao.CodRegiao <> _CodRegiao Then reler = True
			If reler Then
				If _CodRegiao Is Nothing Then
					_refCodRegiao = New BORegiao()
				Else
					_refCodRegiao.Carrega(CType(_CodRegiao, Integer), Nothing)
				End If
			End If
			Return _refCodRegiao
		End Get
	End Property
	Public Property Integrante() As Boolean?
		Get
			Return _Integrante
		End Get
		Set(value As Boolean?)
			_Integrante = value
		End Set
	End Property
	Public Property Tstamp() As Integer?
		Get
			Return _Tstamp
		End Get
		Set(value As Integer?)
			_Tstamp = value
		End Set
	End Property
	''' <summary>
	''' Clears every key, flag, Tstamp and cached reference.
	''' </summary>
	Protected Sub ZeraObjeto()
		_CodUsuario = Nothing
		_CodChecklistPermissaoUsuario = Nothing
		_CodChecklistPermissao = Nothing
		_CodCidade = Nothing
		_CodRegiao = Nothing
		_Integrante = Nothing
		_refCodChecklistPermissao = Nothing
		_refCodCidade = Nothing
		_refCodRegiao = Nothing
		_refCodUsuario = Nothing
		_Tstamp = Nothing
	End Sub
	Public Function Carrega(CodChecklistPermissaoUsuario As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBChecklistPermissaoUsuario.Carrega(Me, CodChecklistPermissaoUsuario, Trans)
	End Function
	''' <summary>
	''' Integrante is declared nullable but is read with .Value, so passing Nothing throws
	''' InvalidOperationException before the DB layer is called.
	''' </summary>
	Public Function CarregaAK1(CodUsuario As Integer, CodChecklistPermissao As Integer, Integrante As Boolean?, CodCidade As Integer?, CodRegiao As Integer?, Optional ByVal Trans As Object = Nothing) As Boolean
		Return DBChecklistPermissaoUsuario.CarregaAK1(Me, CodUsuario, CodChecklistPermissao, Integrante.Value, CodCidade, CodRegiao, Trans)
	End Function
	''' <summary>
	''' Passes Nothing as the exception list. An omitted nMaxReg arrives as 0.
	''' </summary>
	Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroChecklistPermissaoUsuario, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing)
		DBChecklistPermissaoUsuario.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub
	Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroChecklistPermissaoUsuario, oExceptionList As Object, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing)
		DBChecklistPermissaoUsuario.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub
	Public Shared Function CarregaArray(Filtro As FiltroChecklistPermissaoUsuario, Optional ByVal nMaxReg As Integer = Nothing, Optional ByVal Trans As Object = Nothing) As BOChecklistPermissaoUsuario()
		Return DBChecklistPermissaoUsuario.CarregaArray(Filtro, nMaxReg, Trans)
	End Function
	''' <summary>
	''' Only user and permission are required. City, region and Integrante may stay Nothing.
	''' </summary>
	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		If _CodUsuario Is Nothing Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", TeldeRex.ML.Valor("frmChecklistPermissaoUsuariosColCodUsuario")))
		If _CodChecklistPermissao Is Nothing Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", TeldeRex.ML.Valor("frmChecklistPermissaoUsuariosColCodChecklistPermissao")))
		DBChecklistPermissaoUsuario.Salva(Me, Trans)
	End Sub
	''' <summary>
	''' Both the primary key and Tstamp must be set, otherwise an ApplicationException reports that
	''' the row was never saved.
	''' </summary>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		If _CodChecklistPermissaoUsuario Is Nothing Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSingular")))
		If _Tstamp Is Nothing Then Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", TeldeRex.ML.Valor("TabCHECKLIST_PERMISSOES_USUARIOSingular")))
		DBChecklistPermissaoUsuario.Remove(Me, Trans)
	End Sub
	''' <summary>
	''' Makes the stored rows for modeloPermissao's permission and scope match usuarios. For
	''' example, stored users {1,2} and usuarios {2,3} remove user 1, keep user 2 untouched and
	''' insert user 3. modeloPermissao is used as the insert template and is modified in place.
	''' </summary>
	Public Shared Sub SalvaLista(tipoVinculo As eChecklistTipoVinculo, modeloPermissao As BOChecklistPermissaoUsuario, usuarios As List(Of Integer))
		' This is declared outside Try so the Catch block can roll back the same transaction.
		Dim transCH As Object = Nothing
		Try
			transCH = DBControl.CriaTransacao(eDatabases.CHK)
			Dim filtro As New FiltroChecklistPermissaoUsuario With {.CodChecklistPermissao = modeloPermissao.CodChecklistPermissao}
			' Narrows the query to the scope being edited. For any other tipoVinculo value, only
			' the permission filter applies, so every user row for that permission is compared.
			Select Case tipoVinculo
				Case eChecklistTipoVinculo.CidadeEquipe : filtro.CodCidade = modeloPermissao.CodCidade
				Case eChecklistTipoVinculo.Integrante : filtro.Integrante = True
				Case eChecklistTipoVinculo.RegiaoEquipe : filtro.CodRegiao = modeloPermissao.CodRegiao
				Case eChecklistTipoVinculo.SemVinculo : filtro.SemVinculo = True
			End Select
			' The snapshot is taken once, so rows inserted later in this call are not in it.
			Dim lista As List(Of BOChecklistPermissaoUsuario) = CarregaArray(filtro, , transCH).ToList
			For Each permissaoUsuario In lista
				' Any stored user missing from the new list loses this grant within the
				' transaction.
				If Not usuarios.Contains(permissaoUsuario.CodUsuario) Then
					permissaoUsuario.Remove(transCH)
				End If
			Next
			For Each cp In usuarios
				' Only users without an existing row in the snapshot are inserted, so kept users
				' keep their key and Tstamp.
				If Not lista.Any(Function(x) x.CodUsuario = cp) Then

					' Reading ChecklistPermissao may trigger a lazy Carrega, which runs with
					' Nothing rather than transCH as its transaction.
					If modeloPermissao.ChecklistPermissao.TipoPermissao = eChecklistTipoPermissao.Integrante Then
						'Remove todas outras permissões, pois usuário só pode ter uma permissão de 'INTEGRANTE'
						For Each pu In CarregaArray(New FiltroChecklistPermissaoUsuario With {
							.CodUsuario = cp,
							.TipoPermissao = eChecklistTipoPermissao.Integrante
						}, , transCH)
							pu.Remove(transCH)
						Next
					End If

					' Clearing the key and Tstamp makes each Salva store a new row from the
					' template rather than reuse the previous user's identity.
					modeloPermissao.CodChecklistPermissaoUsuario = Nothing
					modeloPermissao.Tstamp = Nothing
					modeloPermissao.CodUsuario = cp
					modeloPermissao.Salva(transCH)
				End If
			Next
			' The commit happens only after every removal and insert has succeeded.
			DBControl.FinalizaTransacao(transCH, True)
		Catch ex As Exception
			' Any failure rolls back every removal and insert made so far, then rethrows the
			' original exception unchanged.
			DBControl.FinalizaTransacao(transCH, False)
			Throw
		End Try
	End Sub
	''' <summary>
	''' Limits the query to one row outside any transaction, and returns True when the user holds at
	''' least one permission of the given type.
	''' </summary>
	Public Shared Function PossuiAlgumDireito(codUsuario As Integer, tipoPermissao As eChecklistTipoPermissao) As Boolean
		Return DBChecklistPermissaoUsuario.CarregaArray(New FiltroChecklistPermissaoUsuario With {.CodUsuario = codUsuario, .TipoPermissao = tipoPermissao}, 1, Nothing).Count > 0
	End Function
End Class
End Namespace
