Imports SAPHPBO

''' --------------------------------------------------------------------------------
''' Controle de Remocao de FechamentoConsumo
''' --------------------------------------------------------------------------------
Public Class BOFechamentoConsumoRemocao

	#Region " Atributos "
	''' <summary>
	''' Removal log entry for a FechamentoConsumo record, keyed by CodFechamentoConsumo. Datahora is
	''' the time it occurred and is the field RemoveAll requires in its filter.
	''' </summary>
	Protected Friend _CodFechamentoConsumo As Nullable(Of Integer)
	Protected Friend _Datahora As Nullable(Of DateTime)
	Protected Friend _Tstamp As Nullable(Of Integer)

	#End Region

	#Region " Propriedades "
	''' <summary>
	''' Cod Fechamento Consumo: Não comentada
	''' </summary>
	Public Property CodFechamentoConsumo As Nullable(Of Integer)
		Get
			Return _CodFechamentoConsumo
		End Get
		Set(value As Nullable(Of Integer))
			_CodFechamentoConsumo = value
		End Set

	End Property
	''' <summary>
	''' Datahora: Data e Hrs que ocorreu
	''' </summary>
	Public Property Datahora As Nullable(Of DateTime)
		Get
			Return _Datahora
		End Get
		Set(value As Nullable(Of DateTime))
			_Datahora = value
		End Set

	End Property
	''' <summary>
	''' Tstamp: Timestamp do registro do SAP
	''' </summary>
	Public Property Tstamp As Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get
		Set(value As Nullable(Of Integer))
			_Tstamp = value
		End Set

	End Property


	#End Region


	''' <summary>
	''' Resets every field to Nothing. Remove then refuses to run because the key is empty.
	''' </summary>
	Protected Sub ZeraObjeto()
		_CodFechamentoConsumo = Nothing
		_Datahora = Nothing
		_Tstamp = Nothing

	End Sub
	''' <summary>
	''' Carrega o objeto BOFechamentoConsumoRemocao do banco de dados. Retorna True caso encontrou o registro (e carregou o objeto) ou false, caso não o tenha encontrado.
	''' </summary>
	Public Function Carrega(ByVal CodFechamentoConsumo As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
		' Fills this instance in place. The Boolean result is the only signal of whether the row
		' was found.
		Return DBFechamentoConsumoRemocao.Carrega(Me, CodFechamentoConsumo, Opcoes)
	End Function

	''' <summary>
	''' Carrega uma lista de objetos BOFechamentoConsumoRemocao de acordo com o Filtro.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroFechamentoConsumoRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOFechamentoConsumoRemocao()
		Return DBFechamentoConsumoRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
	End Function
	''' <summary>
	''' Carrega uma DataTable com o resultado de uma pesquisa em FechamentoConsumoRemocao.
		''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroFechamentoConsumoRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
		Return DBFechamentoConsumoRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
	End Function

	''' <summary>
	''' Salva o objeto BOFechamentoConsumoRemocao no Banco de Dados.
	''' </summary>
	Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
		' Only the key is mandatory. Datahora and Tstamp may be saved empty.
		If Not _CodFechamentoConsumo.HasValue Then
			Throw New ApplicationException("Cod Fechamento Consumo: Campo obrigatório não preenchido.")
		End If

		DBFechamentoConsumoRemocao.Salva(Me, Opcoes)
	End Sub

	''' <summary>
	''' Remove o objeto BOFechamentoConsumoRemocao do Banco de Dados.
	''' </summary>
	Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
		If Not _CodFechamentoConsumo.HasValue Then
			Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
		End If

		DBFechamentoConsumoRemocao.Remove(Me, Opcoes)
	End Sub

	''' <summary>
	''' Remove um conjunto de objetos BOFechamentoConsumoRemocao do Banco de Dados de acordo com um Filtro.
	''' </summary>
	Public Shared Sub RemoveAll(ByVal Filtro As FiltroFechamentoConsumoRemocao, Optional Opcoes As BOOpcoes = Nothing)
		' At least one of the exact time, the start bound or the end bound must be set, so a
		' filter without any date cannot reach the bulk delete. Filtro itself is read directly, so
		' it must not be Nothing.
		If (Not Filtro.Datahora.HasValue AndAlso Not Filtro.DatahoraI.HasValue AndAlso Not Filtro.DatahoraF.HasValue) Then
			Throw New ApplicationException("Data hora é um filtro obrigatório.")
		End If

		DBFechamentoConsumoRemocao.RemoveAll(Filtro, Opcoes)
	End Sub

End Class

''' --------------------------------------------------------------------------------
''' Controle de Remocao de MaterialConsumo
''' --------------------------------------------------------------------------------
Public Class BOMaterialConsumoRemocao

	#Region " Atributos "
	''' <summary>
	''' Removal log entry for a MaterialConsumo record, keyed by CodMc, with the same rules as
	''' BOFechamentoConsumoRemocao.
	''' </summary>
	Protected Friend _CodMc As Nullable(Of Integer)
	Protected Friend _Datahora As Nullable(Of DateTime)
	Protected Friend _Tstamp As Nullable(Of Integer)

	#End Region

	#Region " Propriedades "
	''' <summary>
	''' Cod Material Consumo: Não comentada
	''' </summary>
	Public Property CodMc As Nullable(Of Integer)
		Get
			Return _CodMc
		End Get
		Set(value As Nullable(Of Integer))
			_CodMc = value
		End Set

	End Property
	''' <summary>
	''' Datahora: Data e Hrs que ocorreu
	''' </summary>
	Public Property Datahora As Nullable(Of DateTime)
		Get
			Return _Datahora
		End Get
		Set(value As Nullable(Of DateTime))
			_Datahora = value
		End Set

	End Property
	''' <summary>
	''' Tstamp: Timestamp do registro do SAP
	''' </summary>
	Public Property Tstamp As Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get
		Set(value As Nullable(Of Integer))
			_Tstamp = value
		End Set

	End Property


	#End Region


	Protected Sub ZeraObjeto()
		_CodMc = Nothing
		_Datahora = Nothing
		_Tstamp = Nothing

	End Sub
	''' <summary>
	''' Carrega o objeto BOMaterialConsumoRemocao do banco de dados. Retorna True caso encontrou o registro (e carregou o objeto) ou false, caso não o tenha encontrado.
	''' </summary>
	Public Function Carrega(ByVal CodMc As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
		Return DBMaterialConsumoRemocao.Carrega(Me, CodMc, Opcoes)
	End Function

	''' <summary>
	''' Carrega uma lista de objetos BOMaterialConsumoRemocao de acordo com o Filtro.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialConsumoRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOMaterialConsumoRemocao()
		Return DBMaterialConsumoRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
	End Function
	''' <summary>
	''' Carrega uma DataTable com o resultado de uma pesquisa em MaterialConsumoRemocao.
		''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialConsumoRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
		Return DBMaterialConsumoRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
	End Function

	''' <summary>
	''' Salva o objeto BOMaterialConsumoRemocao no Banco de Dados.
	''' </summary>
	Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
		' Only the key is mandatory. Datahora and Tstamp may be saved empty.
		If Not _CodMc.HasValue Then
			Throw New ApplicationException("Cod Material Consumo: Campo obrigatório não preenchido.")
		End If

		DBMaterialConsumoRemocao.Salva(Me, Opcoes)
	End Sub

	''' <summary>
	''' Remove o objeto BOMaterialConsumoRemocao do Banco de Dados.
	''' </summary>
	Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
		If Not _CodMc.HasValue Then
			Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
		End If

		DBMaterialConsumoRemocao.Remove(Me, Opcoes)
	End Sub

	''' <summary>
	''' Remove um conjunto de objetos BOMaterialConsumoRemocao do Banco de Dados de acordo com um Filtro.
	''' </summary>
	Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialConsumoRemocao, Optional Opcoes As BOOpcoes = Nothing)
		' At least one date member of the filter must be set before the bulk delete runs.
		If (Not Filtro.Datahora.HasValue AndAlso Not Filtro.DatahoraI.HasValue AndAlso Not Filtro.DatahoraF.HasValue) Then
			Throw New ApplicationException("Data hora é um filtro obrigatório.")
		End If

		DBMaterialConsumoRemocao.RemoveAll(Filtro, Opcoes)
	End Sub

End Class

''' --------------------------------------------------------------------------------
''' Controle de Remocao de MaterialChecklist
''' --------------------------------------------------------------------------------
Public Class BOMaterialChecklistRemocao

	#Region " Atributos "
	''' <summary>
	''' Removal log entry for a MaterialChecklist record, keyed by CodMaterialChecklist, with the
	''' same rules as BOFechamentoConsumoRemocao.
	''' </summary>
	Protected Friend _CodMaterialChecklist As Nullable(Of Integer)
	Protected Friend _Datahora As Nullable(Of DateTime)
	Protected Friend _Tstamp As Nullable(Of Integer)

	#End Region

	#Region " Propriedades "
	''' <summary>
	''' Cod Material Checklist: Não comentada
	''' </summary>
	Public Property CodMaterialChecklist As Nullable(Of Integer)
		Get
			Return _CodMaterialChecklist
		End Get
		Set(value As Nullable(Of Integer))
			_CodMaterialChecklist = value
		End Set

	End Property
	''' <summary>
	''' Datahora: Data e Hrs que ocorreu
	''' </summary>
	Public Property Datahora As Nullable(Of DateTime)
		Get
			Return _Datahora
		End Get
		Set(value As Nullable(Of DateTime))
			_Datahora = value
		End Set

	End Property
	''' <summary>
	''' Tstamp: Timestamp do registro do SAP
	''' </summary>
	Public Property Tstamp As Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get
		Set(value As Nullable(Of Integer))
			_Tstamp = value
		End Set

	End Property


	#End Region


	Protected Sub ZeraObjeto()
		_CodMaterialChecklist = Nothing
		_Datahora = Nothing
		_Tstamp = Nothing

	End Sub
	''' <summary>
	''' Carrega o objeto BOMaterialChecklistRemocao do banco de dados. Retorna True caso encontrou o registro (e carregou o objeto) ou false, caso não o tenha encontrado.
	''' </summary>
	Public Function Carrega(ByVal CodMaterialChecklist As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
		Return DBMaterialChecklistRemocao.Carrega(Me, CodMaterialChecklist, Opcoes)
	End Function

	''' <summary>
	''' Carrega uma lista de objetos BOMaterialChecklistRemocao de acordo com o Filtro.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialChecklistRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOMaterialChecklistRemocao()
		Return DBMaterialChecklistRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
	End Function
	''' <summary>
	''' Carrega uma DataTable com o resultado de uma pesquisa em MaterialChecklistRemocao.
		''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialChecklistRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
		Return DBMaterialChecklistRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
	End Function

	''' <summary>
	''' Salva o objeto BOMaterialChecklistRemocao no Banco de Dados.
	''' </summary>
	Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
		' Only the key is mandatory. Datahora and Tstamp may be saved empty.
		If Not _CodMaterialChecklist.HasValue Then
			Throw New ApplicationException("Cod Material Checklist: Campo obrigatório não preenchido.")
		End If

		DBMaterialChecklistRemocao.Salva(Me, Opcoes)
	End Sub

	''' <summary>
	''' Remove o objeto BOMaterialChecklistRemocao do Banco de Dados.
	''' </summary>
	Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
		If Not _CodMaterialChecklist.HasValue Then
			Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
		End If

		DBMaterialChecklistRemocao.Remove(Me, Opcoes)
	End Sub

	''' <summary>
	''' Remove um conjunto de objetos BOMaterialChecklistRemocao do Banco de Dados de acordo com um Filtro.
	''' </summary>
	Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialChecklistRemocao, Optional Opcoes As BOOpcoes = Nothing)
		' At least one date member of the filter must be set before the bulk delete runs.
		If (Not Filtro.Datahora.HasValue AndAlso Not Filtro.DatahoraI.HasValue AndAlso Not Filtro.DatahoraF.HasValue) Then
			Throw New ApplicationException("Data hora é um filtro obrigatório.")
		End If

		DBMaterialChecklistRemocao.RemoveAll(Filtro, Opcoes)
	End Sub

End Class

''' --------------------------------------------------------------------------------
''' Materiais relacionados ao estoque.
''' --------------------------------------------------------------------------------
Public Class BOMaterialEstoque

	#Region " Atributos "
	''' <summary>
	''' Stock item. One row exists per pair of CodMt and CodEstoque, which is how CarregaAK1 looks
	''' it up. Each Cod* foreign key has a cached reference object in the matching _ref* field, and
	''' its read-only property reloads that object when the key no longer matches.
	''' </summary>
	Protected Friend _Ativo As Nullable(Of Boolean)
	Protected Friend _CodEstoque As Nullable(Of Integer)
	Protected Friend _refCodEstoque As BOEstoque
	Protected Friend _CodMaterialEstoque As Nullable(Of Integer)
	Protected Friend _CodMt As Nullable(Of Integer)
	Protected Friend _refCodMt As BOMaterialTipo
	Protected Friend _CodUm As Nullable(Of Integer)
	Protected Friend _refCodUm As BOUnidadeMetrica
	Protected Friend _EstoqueMaximo As Nullable(Of Decimal)
	Protected Friend _EstoqueMinimo As Nullable(Of Decimal)
	Protected Friend _PontoReposicao As Nullable(Of Decimal)
	Protected Friend _TipoChecklist As Nullable(Of Integer)
	Protected Friend _Tstamp As Nullable(Of Integer)

	#End Region

	#Region " Propriedades "
	''' <summary>
	''' Ativo: Material disponível para inclusão. Os materiais disponíveis poderão ser escolhidos nas telas para serem retirados do estoque e incluídos nas remessas de transporte.
	''' </summary>
	Public Property Ativo As Nullable(Of Boolean)
		Get
			Return _Ativo
		End Get
		Set(value As Nullable(Of Boolean))
			_Ativo = value
		End Set

	End Property
	''' <summary>
	''' Estoque : Estoque relacionado ao material.
	''' </summary>
	Public Property CodEstoque As Nullable(Of Integer)
		Get
			Return _CodEstoque
		End Get
		Set(value As Nullable(Of Integer))
			_CodEstoque = value
		End Set

	End Property
	''' <summary>
	''' Estoque : Objeto BOEstoque Relacionado (MC_ESTOQUE)
	''' </summary>
	Public ReadOnly Property Estoque As BOEstoque
		Get
			' The cached BOEstoque is rebuilt in four cases: no object exists yet, CodEstoque is
			' empty, the cached object has no key, or its key differs from CodEstoque. For
			' example, a cached object holding CodEstoque 7 while CodEstoque is now 9 causes a
			' load of 9.
			Dim PrecisaCarregar As Boolean = False
			If _refCodEstoque Is Nothing Then
				_refCodEstoque = New BOEstoque
				PrecisaCarregar = True
			End if
			' Plain And evaluates both sides. That is harmless here because HasValue never throws.
			If Not PrecisaCarregar And Not _CodEstoque.HasValue Then PrecisaCarregar = True
			If Not PrecisaCarregar And Not _refCodEstoque.CodEstoque.HasValue Then PrecisaCarregar = True
			' AndAlso must stay. Both keys are known to have values only while PrecisaCarregar is
			' still False. With And, .Value would be read on an empty Nullable and throw
			' InvalidOperationException.
			If Not PrecisaCarregar AndAlso _refCodEstoque.CodEstoque.Value <> _CodEstoque.Value Then PrecisaCarregar = True
	
			If PrecisaCarregar Then
				' With no CodEstoque the property returns a new empty BOEstoque rather than
				' Nothing. Callers always get an object, but it may carry no data.
				If Not _CodEstoque.HasValue Then
					_refCodEstoque = New BOEstoque
				Else
					' Default options are used here, unlike BOMaterialFabricante, which forces the
					' MAT database.
					_refCodEstoque.Carrega(_CodEstoque.Value)
				End If
			End If
			Return _refCodEstoque
		End Get

	End Property
	''' <summary>
	''' Cod Material Estoque: Chave primaria
	''' </summary>
	Public Property CodMaterialEstoque As Nullable(Of Integer)
		Get
			Return _CodMaterialEstoque
		End Get
		Set(value As Nullable(Of Integer))
			_CodMaterialEstoque = value
		End Set

	End Property
	''' <summary>
	''' Material Tipo : Material do Estoque.
	''' </summary>
	Public Property CodMt As Nullable(Of Integer)
		Get
			Return _CodMt
		End Get
		Set(value As Nullable(Of Integer))
			_CodMt = value
		End Set

	End Property
	''' <summary>
	''' Material Tipo : Objeto BOMaterialTipo Relacionado (MC_MT)
	''' </summary>
	Public ReadOnly Property MaterialTipo As BOMaterialTipo
		Get
			' Same reload rule as Estoque, keyed on CodMt.
			Dim PrecisaCarregar As Boolean = False
			If _refCodMt Is Nothing Then
				_refCodMt = New BOMaterialTipo
				PrecisaCarregar = True
			End if
			If Not PrecisaCarregar And Not _CodMt.HasValue Then PrecisaCarregar = True
			If Not PrecisaCarregar And Not _refCodMt.CodMt.HasValue Then PrecisaCarregar = True
			' AndAlso guards the .Value reads the same way as in Estoque.
			If Not PrecisaCarregar AndAlso _refCodMt.CodMt.Value <> _CodMt.Value Then PrecisaCarregar = True
	
			If PrecisaCarregar Then
				If Not _CodMt.HasValue Then
					_refCodMt = New BOMaterialTipo
				Else
					_refCodMt.Carrega(_CodMt.Value)
				End If
			End If
			Return _refCodMt
		End Get

	End Property
	''' <summary>
	''' Unidade Metrica : Unidade de Medida Metrica.
	''' </summary>
	Public Property CodUm As Nullable(Of Integer)
		Get
			Return _CodUm
		End Get
		Set(value As Nullable(Of Integer))
			_CodUm = value
		End Set

	End Property
	''' <summary>
	''' Unidade Metrica : Objeto BOUnidadeMetrica Relacionado (MC_UM)
	''' </summary>
	Public ReadOnly Property UnidadeMetrica As BOUnidadeMetrica
		Get
			' Same reload rule as Estoque, keyed on CodUm.
			Dim PrecisaCarregar As Boolean = False
			If _refCodUm Is Nothing Then
				_refCodUm = New BOUnidadeMetrica
				PrecisaCarregar = True
			End if
			If Not PrecisaCarregar And Not _CodUm.HasValue Then PrecisaCarregar = True
			If Not PrecisaCarregar And Not _refCodUm.CodUm.HasValue Then PrecisaCarregar = True
			' AndAlso guards the .Value reads the same way as in Estoque.
			If Not PrecisaCarregar AndAlso _refCodUm.CodUm.Value <> _CodUm.Value Then PrecisaCarregar = True
	
			If PrecisaCarregar Then
				If Not _CodUm.HasValue Then
					_refCodUm = New BOUnidadeMetrica
				Else
					_refCodUm.Carrega(_CodUm.Value)
				End If
			End If
			Return _refCodUm
		End Get

	End Property
	''' <summary>
	''' Estoque Maximo: Quantidade Máxima que pode ser armazenada.
	''' </summary>
	Public Property EstoqueMaximo As Nullable(Of Decimal)
		Get
			Return _EstoqueMaximo
		End Get
		Set(value As Nullable(Of Decimal))
			_EstoqueMaximo = value
		End Set

	End Property
	''' <summary>
	''' Estoque Minimo: Quantidade mínima
	''' </summary>
	Public Property EstoqueMinimo As Nullable(Of Decimal)
		Get
			Return _EstoqueMinimo
		End Get
		Set(value As Nullable(Of Decimal))
			_EstoqueMinimo = value
		End Set

	End Property
	''' <summary>
	''' Ponto de Reposição: Ponto que será ativado o aviso de reposição de estoque.
	''' </summary>
	Public Property PontoReposicao As Nullable(Of Decimal)
		Get
			Return _PontoReposicao
		End Get
		Set(value As Nullable(Of Decimal))
			_PontoReposicao = value
		End Set

	End Property
	''' <summary>
	''' Tipo Checklist: Quando o material está vinculado em um checklist: Manual: o operador deve solicitar o envio do material. Automático: Um processo envia o material automaticamente.
	''' </summary>
	Public Property TipoChecklist As Nullable(Of Integer)
		Get
			Return _TipoChecklist
		End Get
		Set(value As Nullable(Of Integer))
			_TipoChecklist = value
		End Set

	End Property
	''' <summary>
	''' Tstamp: Timestamp do registro do SAP
	''' </summary>
	Public Property Tstamp As Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get
		Set(value As Nullable(Of Integer))
			_Tstamp = value
		End Set

	End Property


	#End Region


	''' <summary>
	''' References are cleared along with the keys, so the next property read builds a fresh object.
	''' </summary>
	Protected Sub ZeraObjeto()
		_Ativo = Nothing
		_CodEstoque = Nothing
		_refCodEstoque = Nothing
		_CodMaterialEstoque = Nothing
		_CodMt = Nothing
		_refCodMt = Nothing
		_CodUm = Nothing
		_refCodUm = Nothing
		_EstoqueMaximo = Nothing
		_EstoqueMinimo = Nothing
		_PontoReposicao = Nothing
		_TipoChecklist = Nothing
		_Tstamp = Nothing

	End Sub
	''' <summary>
	''' Carrega o objeto BOMaterialEstoque do banco de dados. Retorna True caso encontrou o registro (e carregou o objeto) ou false, caso não o tenha encontrado.
	''' </summary>
	Public Function Carrega(ByVal CodMaterialEstoque As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
		Return DBMaterialEstoque.Carrega(Me, CodMaterialEstoque, Opcoes)
	End Function

	''' <summary>
	''' Carrega o objeto BOMaterialEstoque do banco de dados via sua chave unica 1 (CodMt, CodEstoque). Retorna True caso encontrou o registro (e carregou o objeto) ou false, caso não o tenha encontrado.
	''' </summary>
	Public Function CarregaAK1(ByVal CodMt As Nullable(Of Integer), ByVal CodEstoque As Nullable(Of Integer), Optional Opcoes As BOOpcoes = Nothing) As Boolean
		Return DBMaterialEstoque.CarregaAK1(Me, CodMt, CodEstoque, Opcoes)
	End Function

	''' <summary>
	''' Carrega uma lista de objetos BOMaterialEstoque de acordo com o Filtro.
	''' </summary>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroMaterialEstoque, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
		' Behaves like CarregaListaAK1Excecao called with Nothing as the exclusion list.
		DBMaterialEstoque.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
	End Sub
	''' <summary>
	''' Carrega uma lista de objetos BOMaterialEstoque de acordo com o Filtro, porém excluindo os itens pelo filtro da Exceção.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterialEstoque, ByVal oExceptionList As Object, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
		DBMaterialEstoque.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
	End Sub
	''' <summary>
	''' Carrega uma lista de objetos BOMaterialEstoque de acordo com o Filtro.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialEstoque, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOMaterialEstoque()
		Return DBMaterialEstoque.CarregaArray(Filtro, Opcoes, MaxReg)
	End Function
	''' <summary>
	''' Carrega uma DataTable com o resultado de uma pesquisa em MaterialEstoque.
		''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialEstoque, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
		Return DBMaterialEstoque.CarregaDT(Filtro, Opcoes, MaxReg)
	End Function
	''' <summary>
	''' Carrega uma DataTable com o resultado de uma pesquisa de exceção em MaterialEstoque.
		''' </summary>
	Public Shared Function CarregaDTExcecao(ByVal Filtro As FiltroMaterialEstoque, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
		Return DBMaterialEstoque.CarregaDTExcecao(Filtro, Opcoes, MaxReg)
	End Function


	''' <summary>
	''' Salva o objeto BOMaterialEstoque no Banco de Dados.
	''' </summary>
	Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
		' Checks run in this order and stop at the first missing field, so one call reports only
		' one message. EstoqueMaximo, PontoReposicao, Tstamp and CodMaterialEstoque are not
		' required for saving.
		If Not _Ativo.HasValue Then
			Throw New ApplicationException("Ativo: Campo obrigatório não preenchido.")
		End If
		If Not _CodEstoque.HasValue Then
			Throw New ApplicationException("Estoque : Campo obrigatório não preenchido.")
		End If
		If Not _CodMt.HasValue Then
			Throw New ApplicationException("Material Tipo : Campo obrigatório não preenchido.")
		End If
		If Not _CodUm.HasValue Then
			Throw New ApplicationException("Unidade Metrica : Campo obrigatório não preenchido.")
		End If
		If Not _EstoqueMinimo.HasValue Then
			Throw New ApplicationException("Estoque Minimo: Campo obrigatório não preenchido.")
		End If
		If Not _TipoChecklist.HasValue Then
			Throw New ApplicationException("Tipo Checklist: Campo obrigatório não preenchido.")
		End If

		DBMaterialEstoque.Salva(Me, Opcoes)
	End Sub

	''' <summary>
	''' Remove o objeto BOMaterialEstoque do Banco de Dados.
	''' </summary>
	Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
		' Only checks that a key is present. It does not look up the row first.
		If Not _CodMaterialEstoque.HasValue Then
			Throw New ApplicationException("Este materialestoque ainda não foi salvo no banco de dados para poder ser removido.")
		End If

		DBMaterialEstoque.Remove(Me, Opcoes)
	End Sub


End Class

''' --------------------------------------------------------------------------------
''' Controle de Remocao de MaterialEstoque
''' --------------------------------------------------------------------------------
Public Class BOMaterialEstoqueRemocao

	#Region " Atributos "
	''' <summary>
	''' Removal log entry for a BOMaterialEstoque record, keyed by CodMaterialEstoque, with the same
	''' rules as BOFechamentoConsumoRemocao.
	''' </summary>
	Protected Friend _CodMaterialEstoque As Nullable(Of Integer)
	Protected Friend _Datahora As Nullable(Of DateTime)
	Protected Friend _Tstamp As Nullable(Of Integer)

	#End Region

	#Region " Propriedades "
	''' <summary>
	''' Cod Material Estoque: Não comentada
	''' </summary>
	Public Property CodMaterialEstoque As Nullable(Of Integer)
		Get
			Return _CodMaterialEstoque
		End Get
		Set(value As Nullable(Of Integer))
			_CodMaterialEstoque = value
		End Set

	End Property
	''' <summary>
	''' Datahora: Data e Hrs que ocorreu
	''' </summary>
	Public Property Datahora As Nullable(Of DateTime)
		Get
			Return _Datahora
		End Get
		Set(value As Nullable(Of DateTime))
			_Datahora = value
		End Set

	End Property
	''' <summary>
	''' Tstamp: Timestamp do registro do SAP
	''' </summary>
	Public Property Tstamp As Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get
		Set(value As Nullable(Of Integer))
			_Tstamp = value
		End Set

	End Property


	#End Region


	Protected Sub ZeraObjeto()
		_CodMaterialEstoque = Nothing
		_Datahora = Nothing
		_Tstamp = Nothing

	End Sub
	''' <summary>
	''' Carrega o objeto BOMaterialEstoqueRemocao do banco de dados. Retorna True caso encontrou o registro (e carregou o objeto) ou false, caso não o tenha encontrado.
	''' </summary>
	Public Function Carrega(ByVal CodMaterialEstoque As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
		Return DBMaterialEstoqueRemocao.Carrega(Me, CodMaterialEstoque, Opcoes)
	End Function

	''' <summary>
	''' Carrega uma lista de objetos BOMaterialEstoqueRemocao de acordo com o Filtro.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialEstoqueRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOMaterialEstoqueRemocao()
		Return DBMaterialEstoqueRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
	End Function
	''' <summary>
	''' Carrega uma DataTable com o resultado de uma pesquisa em MaterialEstoqueRemocao.
		''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialEstoqueRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
		Return DBMaterialEstoqueRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
	End Function

	''' <summary>
	''' Salva o objeto BOMaterialEstoqueRemocao no Banco de Dados.
	''' </summary>
	Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
		' Only the key is mandatory. Datahora and Tstamp may be saved empty.
		If Not _CodMaterialEstoque.HasValue Then
			Throw New ApplicationException("Cod Material Estoque: Campo obrigatório não preenchido.")
		End If

		DBMaterialEstoqueRemocao.Salva(Me, Opcoes)
	End Sub

	''' <summary>
	''' Remove o objeto BOMaterialEstoqueRemocao do Banco de Dados.
	''' </summary>
	Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
		If Not _CodMaterialEstoque.HasValue Then
			Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
		End If

		DBMaterialEstoqueRemocao.Remove(Me, Opcoes)
	End Sub

	''' <summary>
	''' Remove um conjunto de objetos BOMaterialEstoqueRemocao do Banco de Dados de acordo com um Filtro.
	''' </summary>
	Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialEstoqueRemocao, Optional Opcoes As BOOpcoes = Nothing)
		' At least one date member of the filter must be set before the bulk delete runs.
		If (Not Filtro.Datahora.HasValue AndAlso Not Filtro.DatahoraI.HasValue AndAlso Not Filtro.DatahoraF.HasValue) Then
			Throw New ApplicationException("Data hora é um filtro obrigatório.")
		End If

		DBMaterialEstoqueRemocao.RemoveAll(Filtro, Opcoes)
	End Sub

End Class

''' --------------------------------------------------------------------------------
''' Materiais relacionados ao fabricante.
''' --------------------------------------------------------------------------------
Public Class BOMaterialFabricante

	#Region " Atributos "
	''' <summary>
	''' Manufacturer product code for a material type. CarregaAK1 treats CodMt, CodFabricante and
	''' Codigo together as its unique key. Related objects are cached and reloaded the same way as
	''' in BOMaterialEstoque.
	''' </summary>
	Protected Friend _Clone As BOMaterialFabricante
	Protected Friend _CodFabricante As Nullable(Of Integer)
	Protected Friend _refCodFabricante As BOFabricante
	Protected Friend _CodMaterialFabricante As Nullable(Of Integer)
	Protected Friend _CodMt As Nullable(Of Integer)
	Protected Friend _refCodMt As BOMaterialTipo
	''' <summary>
	''' Codigo: Código que o fabricante identifica o produto.
	''' </summary>
	Protected Friend _Codigo As String
	Protected Friend _Tstamp As Nullable(Of Integer)

	#End Region

	#Region " Propriedades "
	''' <summary>
	''' Fabricante : Fornecedor
	''' </summary>
	Public Property CodFabricante As Nullable(Of Integer)
		Get
			Return _CodFabricante
		End Get
		Set(value As Nullable(Of Integer))
			_CodFabricante = value
		End Set

	End Property
	''' <summary>
	''' Fabricante : Objeto BOFabricante Relacionado (MC_FABRICANTE)
	''' </summary>
	Public ReadOnly Property Fabricante As BOFabricante
		Get
			' Same reload rule as BOMaterialEstoque.Estoque, keyed on CodFabricante.
			Dim PrecisaCarregar As Boolean = False
			If _refCodFabricante Is Nothing Then
				_refCodFabricante = New BOFabricante
				PrecisaCarregar = True
			End if
			If Not PrecisaCarregar And Not _CodFabricante.HasValue Then PrecisaCarregar = True
			If Not PrecisaCarregar And Not _refCodFabricante.CodFabricante.HasValue Then PrecisaCarregar = True
			' AndAlso keeps .Value from being read on an empty Nullable.
			If Not PrecisaCarregar AndAlso _refCodFabricante.CodFabricante.Value <> _CodFabricante.Value Then PrecisaCarregar = True
	
			If PrecisaCarregar Then
				If Not _CodFabricante.HasValue Then
					_refCodFabricante = New BOFabricante
				Else
					' Always reads from the MAT database, regardless of the options used to load
					' this object.
					_refCodFabricante.Carrega(_CodFabricante.Value, New BOOpcoes With {.UseDB = eDatabases.MAT})
				End If
			End If
			Return _refCodFabricante
		End Get

	End Property
	''' <summary>
	''' Cod Material Fabricante: Chave Primaria do objeto
	''' </summary>
	Public Property CodMaterialFabricante As Nullable(Of Integer)
		Get
			Return _CodMaterialFabricante
		End Get
		Set(value As Nullable(Of Integer))
			_CodMaterialFabricante = value
		End Set

	End Property
	''' <summary>
	''' Material Tipo : Material Referenciado.
	''' </summary>
	Public Property CodMt As Nullable(Of Integer)
		Get
			Return _CodMt
		End Get
		Set(value As Nullable(Of Integer))
			_CodMt = value
		End Set

	End Property
	''' <summary>
	''' Material Tipo : Objeto BOMaterialTipo Relacionado (MC_MT)
	''' </summary>
	Public ReadOnly Property MaterialTipo As BOMaterialTipo
		Get
			' Same reload rule as BOMaterialEstoque.Estoque, keyed on CodMt.
			Dim PrecisaCarregar As Boolean = False
			If _refCodMt Is Nothing Then
				_refCodMt = New BOMaterialTipo
				PrecisaCarregar = True
			End if
			If Not PrecisaCarregar And Not _CodMt.HasValue Then PrecisaCarregar = True
			If Not PrecisaCarregar And Not _refCodMt.CodMt.HasValue Then PrecisaCarregar = True
			' AndAlso keeps .Value from being read on an empty Nullable.
			If Not PrecisaCarregar AndAlso _refCodMt.CodMt.Value <> _CodMt.Value Then PrecisaCarregar = True
	
			If PrecisaCarregar Then
				If Not _CodMt.HasValue Then
					_refCodMt = New BOMaterialTipo
				Else
					' Always reads from the MAT database, regardless of the options used to load
					' this object.
					_refCodMt.Carrega(_CodMt.Value, New BOOpcoes With {.UseDB = eDatabases.MAT})
				End If
			End If
			Return _refCodMt
		End Get

	End Property
	''' <summary>
	''' Codigo: Código que o fabricante identifica o produto.
	''' </summary>
	Public Property Codigo As String
		Get
			Return _Codigo
		End Get
		Set(value As String)
			' Up to 30 characters are accepted. A value of 31 or more throws and the previous
			' value is kept. Nothing may be assigned to clear the code.
			If value IsNot Nothing AndAlso value.Length > 30 Then
				throw New ApplicationException($"Codigo só pode aceitar valores de até 30 caracteres. O valor '{value}' não é válido.")
			End If
			_Codigo = value
		End Set

	End Property
	''' <summary>
	''' Tstamp: Timestamp do registro do SAP
	''' </summary>
	Public Property Tstamp As Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get
		Set(value As Nullable(Of Integer))
			_Tstamp = value
		End Set

	End Property


	#End Region


	Protected Sub ZeraObjeto()
		_CodFabricante = Nothing
		_refCodFabricante = Nothing
		_CodMaterialFabricante = Nothing
		_CodMt = Nothing
		_refCodMt = Nothing
		' Set to String.Empty directly on the field, bypassing the setter. Salva treats an empty
		' code like Nothing and skips the duplicate check.
		_Codigo = String.Empty
		_Tstamp = Nothing
		' Also drops _Clone, so a reset object keeps no earlier copy.
		_Clone = Nothing

	End Sub
	''' <summary>
	''' Carrega o objeto BOMaterialFabricante do banco de dados. Retorna True caso encontrou o registro (e carregou o objeto) ou false, caso não o tenha encontrado.
	''' </summary>
	Public Function Carrega(ByVal CodMaterialFabricante As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
		Return DBMaterialFabricante.Carrega(Me, CodMaterialFabricante, Opcoes)
	End Function

	''' <summary>
	''' Carrega o objeto BOMaterialFabricante do banco de dados via sua chave unica 1 (CodMt, CodFabricante, Codigo). Retorna True caso encontrou o registro (e carregou o objeto) ou false, caso não o tenha encontrado.
	''' </summary>
	Public Function CarregaAK1(ByVal FiltroCodigo As String, ByVal CodMt As Nullable(Of Integer), ByVal CodFabricante As Nullable(Of Integer), Optional Opcoes As BOOpcoes = Nothing) As Boolean
		Return DBMaterialFabricante.CarregaAK1(Me, FiltroCodigo, CodMt, CodFabricante, Opcoes)
	End Function

	''' <summary>
	''' Carrega uma lista de objetos BOMaterialFabricante de acordo com o Filtro.
	''' </summary>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroMaterialFabricante, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
		DBMaterialFabricante.CarregaListaAK1Excecao(oList, Filtro, Nothing, Opcoes, MaxReg)
	End Sub
	''' <summary>
	''' Carrega uma lista de objetos BOMaterialFabricante de acordo com o Filtro, porém excluindo os itens pelo filtro da Exceção.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroMaterialFabricante, ByVal oExceptionList As Object, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0)
		DBMaterialFabricante.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, Opcoes, MaxReg)
	End Sub
	''' <summary>
	''' Carrega uma lista de objetos BOMaterialFabricante de acordo com o Filtro.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialFabricante, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOMaterialFabricante()
		Return DBMaterialFabricante.CarregaArray(Filtro, Opcoes, MaxReg)
	End Function
	''' <summary>
	''' Carrega uma DataTable com o resultado de uma pesquisa em MaterialFabricante.
		''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialFabricante, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
		Return DBMaterialFabricante.CarregaDT(Filtro, Opcoes, MaxReg)
	End Function


	''' <summary>
	''' Salva o objeto BOMaterialFabricante no Banco de Dados.
	''' </summary>
	Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
		' CodFabricante and CodMt are required. Codigo may be left empty.
		If Not _CodFabricante.HasValue Then
			Throw New ApplicationException("Fabricante : Campo obrigatório não preenchido.")
		End If
		If Not _CodMt.HasValue Then
			Throw New ApplicationException("Material Tipo : Campo obrigatório não preenchido.")
		End If
		' The property is read, not the field. An empty or Nothing code saves without any
		' duplicate check.
		If Not String.IsNullOrEmpty(Codigo) Then
			
			Dim sb As New Text.StringBuilder
			' The filter holds only Codigo. A code already used under any other material or
			' manufacturer therefore also counts as a conflict, which goes beyond the three-column
			' key of CarregaAK1. The search uses the same Opcoes as the save.
			CarregaArray(New FiltroMaterialFabricante With {.Codigo = Codigo}, Opcoes).ToList.ForEach(
			Sub(x)
				' Skips this object's own row when it was already saved. For a new object every
				' match is a conflict. Equals compares the Nullable values, so key 12 matches 12.
				If _CodMaterialFabricante.HasValue AndAlso x.CodMaterialFabricante.Equals(_CodMaterialFabricante) Then Exit Sub
				' Reading MaterialTipo and Fabricante loads each related row from the MAT
				' database, which means two reads per conflicting row.
				sb.AppendLine($"Este código já está cadastrado para o material {x.MaterialTipo.Nome} do fabricante {x.Fabricante.Nome}.")
			End Sub)
			
			' All conflicts are collected first and reported in one exception, one line each.
			If sb.Length>0 Then Throw New ApplicationException(sb.ToString)
		End If

		DBMaterialFabricante.Salva(Me, Opcoes)
	End Sub

	''' <summary>
	''' Remove o objeto BOMaterialFabricante do Banco de Dados.
	''' </summary>
	Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
		' Only checks that a key is present. It does not look up the row first.
		If Not _CodMaterialFabricante.HasValue Then
			Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
		End If

		DBMaterialFabricante.Remove(Me, Opcoes)
	End Sub


End Class

''' --------------------------------------------------------------------------------
''' Controle de Remocao de MaterialFabricante
''' --------------------------------------------------------------------------------
Public Class BOMaterialFabricanteRemocao

	#Region " Atributos "
	''' <summary>
	''' Removal log entry for a BOMaterialFabricante record, keyed by CodMaterialFabricante, with
	''' the same rules as BOFechamentoConsumoRemocao.
	''' </summary>
	Protected Friend _CodMaterialFabricante As Nullable(Of Integer)
	Protected Friend _Datahora As Nullable(Of DateTime)
	Protected Friend _Tstamp As Nullable(Of Integer)

	#End Region

	#Region " Propriedades "
	''' <summary>
	''' Cod Material Fabricante: Não comentada
	''' </summary>
	Public Property CodMaterialFabricante As Nullable(Of Integer)
		Get
			Return _CodMaterialFabricante
		End Get
		Set(value As Nullable(Of Integer))
			_CodMaterialFabricante = value
		End Set

	End Property
	''' <summary>
	''' Datahora: Data e Hrs que ocorreu
	''' </summary>
	Public Property Datahora As Nullable(Of DateTime)
		Get
			Return _Datahora
		End Get
		Set(value As Nullable(Of DateTime))
			_Datahora = value
		End Set

	End Property
	''' <summary>
	''' Tstamp: Timestamp do registro do SAP
	''' </summary>
	Public Property Tstamp As Nullable(Of Integer)
		Get
			Return _Tstamp
		End Get
		Set(value As Nullable(Of Integer))
			_Tstamp = value
		End Set

	End Property


	#End Region


	Protected Sub ZeraObjeto()
		_CodMaterialFabricante = Nothing
		_Datahora = Nothing
		_Tstamp = Nothing

	End Sub
	''' <summary>
	''' Carrega o objeto BOMaterialFabricanteRemocao do banco de dados. Retorna True caso encontrou o registro (e carregou o objeto) ou false, caso não o tenha encontrado.
	''' </summary>
	Public Function Carrega(ByVal CodMaterialFabricante As Integer, Optional Opcoes As BOOpcoes = Nothing) As Boolean
		Return DBMaterialFabricanteRemocao.Carrega(Me, CodMaterialFabricante, Opcoes)
	End Function

	''' <summary>
	''' Carrega uma lista de objetos BOMaterialFabricanteRemocao de acordo com o Filtro.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroMaterialFabricanteRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As BOMaterialFabricanteRemocao()
		Return DBMaterialFabricanteRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
	End Function
	''' <summary>
	''' Carrega uma DataTable com o resultado de uma pesquisa em MaterialFabricanteRemocao.
		''' </summary>
	Public Shared Function CarregaDT(ByVal Filtro As FiltroMaterialFabricanteRemocao, Optional Opcoes As BOOpcoes = Nothing, Optional MaxReg As Integer = 0) As DataTable
		Return DBMaterialFabricanteRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
	End Function

	''' <summary>
	''' Salva o objeto BOMaterialFabricanteRemocao no Banco de Dados.
	''' </summary>
	Public Sub Salva(Optional Opcoes As BOOpcoes = Nothing)
		' Only the key is mandatory. Datahora and Tstamp may be saved empty.
		If Not _CodMaterialFabricante.HasValue Then
			Throw New ApplicationException("Cod Material Fabricante: Campo obrigatório não preenchido.")
		End If

		DBMaterialFabricanteRemocao.Salva(Me, Opcoes)
	End Sub

	''' <summary>
	''' Remove o objeto BOMaterialFabricanteRemocao do Banco de Dados.
	''' </summary>
	Public Sub Remove(Optional Opcoes As BOOpcoes = Nothing)
		If Not _CodMaterialFabricante.HasValue Then
			Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
		End If

		DBMaterialFabricanteRemocao.Remove(Me, Opcoes)
	End Sub

	''' <summary>
	''' Remove um conjunto de objetos BOMaterialFabricanteRemocao do Banco de Dados de acordo com um Filtro.
	''' </summary>
	Public Shared Sub RemoveAll(ByVal Filtro As FiltroMaterialFabricanteRemocao, Optional Opcoes As BOOpcoes = Nothing)
		' At least one date member of the filter must be set before the bulk delete runs.
		If (Not Filtro.Datahora.HasValue AndAlso Not Filtro.DatahoraI.HasValue AndAlso Not Filtro.DatahoraF.HasValue) Then
			Throw New ApplicationException("Data hora é um filtro obrigatório.")
		End If

		DBMaterialFabricanteRemocao.RemoveAll(Filtro, Opcoes)
	End Sub

End Class
