Imports TeldeRex

Public Class BOPessoa

#Region "Propriedades"
	#Region "Propriedades - Instâncias Locais"

		''' <summary>
		''' Variavel interna que armazena o valor de Ativo
		''' </summary>
		''' <remarks></remarks>
		Protected friend _Ativo As Nullable(Of Boolean)
		
		''' <summary>
		''' Variavel interna que armazena o valor de Celular
		''' </summary>
		''' <remarks></remarks>
		Protected friend _Celular AS String
		
		''' <summary>
		''' Variavel interna que armazena o valor de CodBairro
		''' </summary>
		''' <remarks></remarks>
		Protected friend _CodBairro AS Nullable(Of Integer)
		
		''' <summary>
		''' Variavel interna que armazena o valor de CodCentral
		''' </summary>
		''' <remarks></remarks>
		Protected friend _CodCentral AS Nullable(Of Integer)
		
		''' <summary>
		''' Variavel interna que armazena o valor de CodPessoa
		''' </summary>
		''' <remarks></remarks>
		Protected friend _CodPessoa AS Nullable(Of Integer)
		
		''' <summary>
		''' Variavel interna que armazena o valor de Endereco
		''' </summary>
		''' <remarks></remarks>
		Protected friend _Endereco AS String
		
		''' <summary>
		''' Variavel interna que armazena o valor de Email
		''' </summary>
		''' <remarks></remarks>
		Protected friend _Email As String
		
		''' <summary>
		''' Variavel interna que armazena o valor de CodFP
		''' </summary>
		''' <remarks></remarks>
		Protected friend _CodFP AS Nullable(Of Integer)
		
		''' <summary>
		''' Variavel interna que armazena o valor de Nome
		''' </summary>
		''' <remarks></remarks>
		Protected friend _Nome AS String
		
		''' <summary>
		''' Variavel interna que armazena o valor de NumRegistro
		''' </summary>
		''' <remarks></remarks>
		Protected friend _NumRegistro AS String
		
		''' <summary>
		''' Variavel interna que armazena o valor de Numeral
		''' </summary>
		''' <remarks></remarks>
		Protected friend _Numeral AS String
		
		''' <summary>
		''' Variavel interna que armazena o valor de OrgaoEmissor
		''' </summary>
		''' <remarks></remarks>
		Protected friend _OrgaoEmissor AS String
		
		''' <summary>
		''' Variavel interna que armazena o valor de Peso
		''' </summary>
		''' <remarks></remarks>
		Protected friend _Peso AS Nullable(Of Integer)
		
		''' <summary>
		''' Variavel interna que armazena o valor de Telefone
		''' </summary>
		''' <remarks></remarks>
		Protected friend _Telefone AS String
		
		''' <summary>
		''' Variavel interna que armazena o valor de Tstamp
		''' </summary>
		''' <remarks></remarks>
		Protected friend _Tstamp AS Nullable(Of Integer)
		
		''' <summary>
		''' Variavel interna que armazena o valor de UfEmissor
		''' </summary>
		''' <remarks></remarks>
		Protected friend _UfEmissor AS String
		Protected friend _EscalasAlocadas As New Collections.Generic.SortedDictionary(Of String, BOEscala)
		Protected friend _Alocacoes As New Collections.Generic.SortedDictionary(Of Double, BOEscalaAlocacao)
		
		Protected friend _Regras As Collections.Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade)
		Protected friend _RegrasFuncao As Collections.Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade)
		Protected friend _Afastamentos As Collections.Generic.SortedDictionary(Of Integer, BOAfastamento)
		Protected friend _Treinamentos As Collections.Generic.SortedDictionary(Of String, BOEscala)
		
		Public ReadOnly Property Treinamentos As Collections.Generic.SortedDictionary(Of String, BOEscala)
			Get
				If _Treinamentos Is Nothing Then
					Dim FiltroAlocacao As New FiltroEscalaAlocacao
					_Treinamentos = New Collections.Generic.SortedDictionary(Of String, BOEscala)
					FiltroAlocacao.CodPessoaEmTreinamento = Me.CodPessoa
					Dim Alocacoes As BOEscalaAlocacao()= BOEscalaAlocacao.CarregaTreinamentos(CodPessoa)

					For Each _Alocacao As BOEscalaAlocacao In Alocacoes
						' The key is fields 2 and 4 of the comma-separated Chave. For example,
						' "a,b,c,d,e" gives "c,e". A Chave with fewer than five fields throws, and
						' a repeated key makes Add throw.
						Dim data() As String =_Alocacao.Escala.Chave.Split(",")
								_Treinamentos.Add(data(2) & "," & data(4), _Alocacao.Escala)
					Next
				
				End If
				Return _Treinamentos
			End Get
		End Property
		
		''' <summary>
		''' Collection de Afastamentos desta Pessoa
		''' </summary>
		Public ReadOnly Property Afastamentos As Collections.Generic.SortedDictionary(Of Integer, BOAfastamento)
			Get
				If _Afastamentos Is Nothing Then
					' This comes from the cache of the latest generated escala and may be Nothing,
					' which IsPessoaAfastada checks before iterating.
					_Afastamentos = BOEscalaGeracao.LatestEscala.CacheAfastamento(CodPessoa)
				End If
				Return _Afastamentos
			End Get
		End Property
		
		Public Function IsPessoaAfastada(HoraParaVerificar As DateTime) As Boolean
			' The first leave whose period contains the given time returns True. With no leaves,
			' the result is False.
			If Not Afastamentos Is Nothing Then
				Dim _Afastamento As Generic.KeyValuePair(Of Integer, BOAfastamento)
				For Each _Afastamento In Afastamentos
					If _Afastamento.Value.Contem(HoraParaVerificar) Then
						Return True
					End If
				Next
			End If
			Return False
		End Function
		
		Public ReadOnly Property PessoaTreinadora As Boolean
			Get
				Dim Regras As BOEscalaRegraEntidade() = BOEscalaRegra.CacheRegrasPessoas(CodPessoa)
				If Regras Is Nothing Then
					Return False
				End If
				For Counter As Integer = 0 To Regras.Length - 1
					' Rule 28 holds the training type. Only its first parameter key is checked.
					If Regras(Counter).CodEscalasRegras = BOEscalaRegra.ParticipaTreinamento Then
						' Tipo de treinamento = 1
						For Each _Param As Generic.KeyValuePair(Of Integer, BOEscalaRegraFk) In Regras(Counter).Parameters
							If _Param.Key = "1" Then
								Return True
							End If
							Return False 'vai entrar aqui somente na primeira que estiver em _Param
						Next
					End If
				Next
				Return False
			End Get
		End Property
		
		Public ReadOnly Property PessoaEmTreinamento As Boolean
			Get
				Dim Regras As BOEscalaRegraEntidade() = BOEscalaRegra.CacheRegrasPessoas(CodPessoa)
				If Regras Is Nothing Then
					Return False
				End If
				For Counter As Integer = 0 To Regras.Length - 1
					If Regras(Counter).CodEscalasRegras = BOEscalaRegra.ParticipaTreinamento Then
						' Tipo de treinamento = 2
						For Each _Param As Generic.KeyValuePair(Of Integer, BOEscalaRegraFk) In Regras(Counter).Parameters
							If _Param.Key = "2" Then
								Return True
							End If
							Return False 'vai entrar aqui somente na primeira que estiver em _Param
						Next
					End If
				Next
				Return False
			End Get
		End Property
		
		''' <summary>
		''' The person's rule values by name, as "True"/"False" text. PERMITE_SUPERVISAO is "True" when
		''' the person's rules hold PodeFazerSupervisãoBase (31).
		''' </summary>
		Protected Friend ReadOnly Property _theDicionario As Generic.Dictionary(Of String, String)
			Get
				Dim Regras As BOEscalaRegraEntidade() = BOEscalaRegra.CacheRegrasPessoas(CodPessoa)
				Dim PermiteSupervisao As Boolean = Regras IsNot Nothing AndAlso Regras.Any(Function(r) r.CodEscalasRegras.GetValueOrDefault() = BOEscalaRegra.PodeFazerSupervisãoBase)
				Return New Generic.Dictionary(Of String, String) From {{"PERMITE_SUPERVISAO", PermiteSupervisao.ToString}}
			End Get
		End Property
		
		Public ReadOnly Property Regras As Collections.Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade)
			Get
				' When CodPessoa has no value, nothing is loaded and Nothing is returned.
				If _Regras Is Nothing And CodPessoa.HasValue Then
					Dim FiltroEntidade As New FiltroEscalaRegraEntidade
					_Regras = New Collections.Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade)
					FiltroEntidade.CodPessoa = _CodPessoa
					Dim RegrasCarregadas As BOEscalaRegraEntidade() = BOEscalaRegraEntidade.CarregaArray(FiltroEntidade)
					For Counter As Integer = 0 To RegrasCarregadas.Length - 1
						' Rules are keyed by Peso, so two rules with the same Peso make Add throw.
						' Iteration order is ascending Peso.
						_Regras.Add(RegrasCarregadas(Counter).Peso, RegrasCarregadas(Counter))
					Next
				End If
				Return _Regras
			End Get
		End Property
		
		Public ReadOnly Property RegrasFuncao As Collections.Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade)
			Get
				' This is guarded by CodPessoa but filtered by CodFP, so the rules of the person's
				' role are loaded only for a person with a code.
				If _RegrasFuncao Is Nothing And CodPessoa.HasValue Then
					Dim FiltroEntidade As New FiltroEscalaRegraEntidade
					_RegrasFuncao = New Collections.Generic.SortedDictionary(Of Integer, BOEscalaRegraEntidade)
					FiltroEntidade.CodFp = CodFP
					Dim Regras As BOEscalaRegraEntidade() = BOEscalaRegraEntidade.CarregaArray(FiltroEntidade)
					For Counter As Integer = 0 To Regras.Length - 1
						_RegrasFuncao.Add(Regras(Counter).Peso, Regras(Counter))
					Next
				End If
				Return _RegrasFuncao
			End Get
		End Property
		
		
		''' <summary>
		''' Returns the value associated to a particular Rule for this Person. This is either the value
		''' stored for this Person or for the Function associated to this person. If no value was found
		''' NULL will be returned.
		''' </summary>
		Public ReadOnly Property ValorRegra(codRegra As Integer) As String
			Get
				' The person's own rules are searched before the role's rules. Within each set,
				' the match with the lowest Peso wins.
				For Each _Regra As Generic.KeyValuePair(Of Integer, BOEscalaRegraEntidade) In Regras
					If _Regra.Value.CodEscalasRegras = codRegra Then
						Return _Regra.Value.Argumento.ToString
					End If
				Next
				For Each _Regra As Generic.KeyValuePair(Of Integer, BOEscalaRegraEntidade) In RegrasFuncao
					If _Regra.Value.CodEscalasRegras = codRegra Then
						Return _Regra.Value.Argumento.ToString
					End If
				Next
				Return Nothing
			End Get
		End Property
		
		''' <summary>
		''' Collection of Scales to which this Person is allocated. Scales are not hierarchically
		''' related to other objects so modifying their contents will have no effect on other pieces
		''' of data in the object model..
		''' </summary>
		Public ReadOnly Property EscalasAlocadas As Collections.Generic.SortedDictionary(Of String, BOEscala)
			Get
				Return _EscalasAlocadas
			End Get
			
		End Property
		
		''' <summary>
		''' A collection of allocation this person has in a scale. Whereas EscalasAlocadas
		''' retrieves scales to which the current person is allocated, this collection retrieves the
		''' allocation information abut the person.
		''' </summary>
		Public ReadOnly Property Alocacoes As Collections.Generic.SortedDictionary(Of Double, BOEscalaAlocacao)
			Get
				' _Alocacoes is created at its declaration, so this load runs only after the field
				' has been set to Nothing.
				If _Alocacoes Is Nothing Then
					Dim FiltroEscala As New FiltroEscalaAlocacao
					_Alocacoes = New Collections.Generic.SortedDictionary(Of Double, BOEscalaAlocacao)
					FiltroEscala.CodPessoa = Me.CodPessoa
					Dim theAlocacoes As BOEscalaAlocacao() = BOEscalaAlocacao.CarregaArray(FiltroEscala, BOEscalaGeracao.LatestEscala, 0, Nothing)
					For Each Allocation As BOEscalaAlocacao In theAlocacoes
						' Allocations are keyed by CodEscalasAlocacao converted to Double, and a
						' repeated code makes Add throw.
						_Alocacoes.Add(CDbl(Allocation.CodEscalasAlocacao), Allocation)
					Next
				End If
				Return _Alocacoes
			End Get
		End Property
		
		Public ReadOnly Property NomePessoaParaGrid As String
			Get
				Dim Nome As String = ""
				Dim NomeParaGrid As String = ""

				' An empty name gives the literal text "NULL". Otherwise the text before the first
				' "/" is used, or else the first word. For example, "First Last/Tag" gives "First
				' Last", and "First Last" gives "First".
				If _Nome = String.Empty Then
					Return "NULL"
				Else
					Nome = _Nome
					If Nome.Split("/").Length > 1 Then
						NomeParaGrid = Nome.Split("/")(0)
					ElseIf Nome.Split(" ").Length > 1 Then
						NomeParaGrid = Nome.Split(" ")(0)
					Else
						NomeParaGrid = Nome
					End If
				End If
				
				Return NomeParaGrid
			End Get
		End Property


		''' <summary>
		''' The mandatory duration - in hours - between two shifts.
		''' </summary>
		Public ReadOnly Property DuracaoDescanso As Integer
			Get
			Return 48
			End Get
		End Property
		
		''' <summary>
		''' The maximum number of working hours in any 7 day contiguious working period.
		''' </summary>
		Public ReadOnly Property MaxHorasTrabalhadas As Integer
			Get
				' Max hours in any 7 consecutive day period.
				Return 96 'horas de trabalho por semana (48*2)
			End Get
		End Property
		
		Public Property GerarEscalas AS Nullable(Of Boolean)
			Get
				Return _GerarEscalas
			End Get
			Set (value AS Nullable(Of Boolean))
				_GerarEscalas = value
			End Set
		End Property
		
		''' <summary>
		''' Variavel interna que determina qual GerarEscalas foi previamente carregado
		''' </summary>
		''' <remarks></remarks>
		Protected Friend _GerarEscalas AS Nullable(Of Boolean)

		Public Property Email AS String
			Get
				Return _Email
			End Get
			Set(value As String)
				' A Nothing value throws at .Length before the size check. The same applies to
				' every length-checked setter below.
				If value.Length > 100 Then
					Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),ML.Valor("frmPessoasColEMAIL"),"100",value))
				End If
				_Email = value
			End Set
		End Property

		Public Property CurrentDB As eDatabases
			Get
				Return _DefaultDB
			End Get
			Set(value As eDatabases)
				_DefaultDB = value
			End Set
		End Property
		protected friend _DefaultDB As eDatabases = eDatabases.Producao
		
		''' <summary>
		''' Propriedade Celular 
		''' </summary>
		Public Property Celular AS String
			Get
				Return _Celular
			End Get
			Set (value AS String)
				If value.Length > 11 Then
					Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),ML.Valor("frmPessoasColCELULAR"),"11",value))
				End If
				_Celular = value
			End Set
		End Property
		
		Public Property CodBairro AS Nullable(Of Integer)
			Get
				Return _CodBairro
			End Get
			Set (value AS Nullable(Of Integer))
				_CodBairro = value
			End Set
		End Property
		
		Public ReadOnly Property Bairro AS BOBairro
			Get
				' The cached BOBairro is reused only when both codes have values and they match.
				' With no _CodBairro, a new empty BOBairro is returned. Otherwise the cached
				' object is reloaded in place.
				Dim RecarregarBO As Boolean = False
				If _refCodBairro Is Nothing Then
					_refCodBairro = New BOBairro
					_refCodBairro.CurrentDB = _DefaultDB
					RecarregarBO = True
				End If
				
				If Not RecarregarBO And Not _CodBairro.HasValue Then
					RecarregarBO = True
				End If
				
				If Not RecarregarBO And Not _refCodBairro.CodBairro.HasValue Then
					RecarregarBO = True
				End If
				
				If Not RecarregarBO Then
					If _refCodBairro.CodBairro.Value <> _CodBairro.Value Then
						RecarregarBO = True
					End If
				End If

				If RecarregarBO Then
					If Not _CodBairro.HasValue Then
							_refCodBairro = New BOBairro
							_refCodBairro.CurrentDB = _DefaultDB
						Else
							_refCodBairro.CurrentDB = _DefaultDB
							_refCodBairro.Carrega(_CodBairro.Value)
						End If
				End If

				
				
				Return _refCodBairro
			End Get
		End Property
		Protected Friend _refCodBairro AS BOBairro
		
		Public Property Peso AS Nullable(Of Integer)
			Get
				Return _Peso
			End Get
			Set (value AS Nullable(Of Integer))
				_Peso = value
			End Set
		End Property
		
		Public Property CodCentral AS Nullable(Of Integer)
			Get
				Return _CodCentral
			End Get
			Set (value AS Nullable(Of Integer))
				_CodCentral = value
			End Set
		End Property
		
		Public ReadOnly Property Central AS BOCentral
			Get
				' This uses the same reuse-or-reload rule as Bairro, applied to the code of
				' Central.
				Dim RecarregarBO As Boolean = False
				If _refCodCentral Is Nothing Then
					_refCodCentral = New BOCentral
					_refCodCentral.CurrentDB = _DefaultDB
					RecarregarBO = True
				End If

				If Not RecarregarBO And Not _CodCentral.HasValue Then
					RecarregarBO = True
				End If
				
				If Not RecarregarBO And Not _refCodCentral.CodCentral.HasValue Then
					RecarregarBO = True
				End If
				
				If Not RecarregarBO Then
					If _refCodCentral.CodCentral.Value <> _CodCentral.Value Then
						RecarregarBO = True
					End If
				End If

				If RecarregarBO Then
					If Not _CodCentral.HasValue Then
							_refCodCentral = New BOCentral
							_refCodCentral.CurrentDB = _DefaultDB
						Else
							_refCodCentral.CurrentDB = _DefaultDB
							_refCodCentral.Carrega(_CodCentral.Value)
						End If
				End If

				
				Return _refCodCentral
			End Get
		End Property
		Protected Friend _refCodCentral AS BOCentral
		
		Protected friend _PreferenciasEscala As System.Collections.ArrayList

		'Esta coleção serve para melhorar a performance da tela de banco de horas
		Protected friend _PreferenciasEscalaPorIndice As System.Collections.Generic.SortedDictionary(Of Integer, BOTurnoPreferenciaProfissional)
		
		Public ReadOnly Property PreferenciasEscalaPorIndice As System.Collections.Generic.SortedDictionary(Of Integer, BOTurnoPreferenciaProfissional)
			Get
				If _PreferenciasEscalaPorIndice Is Nothing Then
					_PreferenciasEscalaPorIndice = New Collections.Generic.SortedDictionary(Of Integer, BOTurnoPreferenciaProfissional)
					For Each _preferenciaescala As BOTurnoPreferenciaProfissional In Me.PreferenciasEscala
						If _PreferenciasEscalaPorIndice.ContainsKey(_preferenciaescala.CodTurno) = False Then
							' Only the first preference for each CodTurno is kept, and later
							' duplicates are skipped. A preference with a null CodTurno throws at
							' .Value.
							_PreferenciasEscalaPorIndice.Add(_preferenciaescala.CodTurno.Value, _preferenciaescala)
						End If
					Next
				End If
				Return _PreferenciasEscalaPorIndice
			End Get
		End Property
		
		''' <summary>
		''' Propriedade CodPessoa CodPessoa
		''' </summary>
		Public Property CodPessoa AS Nullable(Of Integer)
			Get
				Return _CodPessoa
			End Get
			Set (value AS Nullable(Of Integer))
				_CodPessoa = value
			End Set
		End Property
		
		''' <summary>
		''' Propriedade Endereco Endereco
		''' </summary>
		Public Property Endereco as String
			Get
				Return _Endereco
			End Get
			Set(value as String)
				If value.Length > 100 Then
					Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),ML.Valor("frmPessoasColENDERECO"),"100",value))
				End If
				_Endereco = value
			End Set
		End Property
		
		Public Property CodFP AS Nullable(Of Integer)
			Get
				Return _CodFP
			End Get
			Set (value AS Nullable(Of Integer))
				_CodFP = value
			End Set
		End Property
		
		''' <summary>
		''' Propriedade Nome Nome
		''' </summary>
		Public Property Nome as String
			Get
				Return _Nome
			End Get
			Set(value as String)
				If value.Length > 100 Then
					Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),ML.Valor("frmPessoasColNOME"),"100",value))
				End If
				_Nome = value
			End Set
		End Property
		
		''' <summary>
		''' Propriedade NumRegistro NumRegistro
		''' </summary>
		Public Property NumRegistro as String
			Get
				Return _NumRegistro
			End Get
			Set(value as String)
				If value.Length > 30 Then
					Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),ML.Valor("frmPessoasColNUM_REGISTRO"),"30",value))
				End If
				_NumRegistro = value
			End Set
		End Property
		
		''' <summary>
		''' Propriedade Numeral Numeral
		''' </summary>
		Public Property Numeral as String
			Get
				Return _Numeral
			End Get
			Set(value as String)
				If value.Length > 10 Then
					Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),ML.Valor("frmPessoasColNUMERAL"),"10",value))
				End If
				_Numeral = value
			End Set
		End Property
		
		''' <summary>
		''' Propriedade OrgaoEmissor OrgaoEmissor
		''' </summary>
		Public Property OrgaoEmissor as String
			Get
				Return _OrgaoEmissor
			End Get
			Set(value as String)
				If value.Length > 30 Then
					Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),ML.Valor("frmPessoasColORGAO_EMISSOR"),"30",value))
				End If
				_OrgaoEmissor = value
			End Set
		End Property
		
		''' <summary>
		''' Propriedade Telefone Telefone
		''' </summary>
		Public Property Telefone as String
			Get
				Return _Telefone
			End Get
			Set(value as String)
				If value.Length > 11 Then
					Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),ML.Valor("frmPessoasColTELEFONE"),"11",value))
				End If
				_Telefone = value
			End Set
		End Property
		
		''' <summary>
		''' Propriedade Tstamp Tstamp
		''' </summary>
		Public Property Tstamp AS Nullable(Of Integer)
			Get
				Return _Tstamp
			End Get
			Set (value AS Nullable(Of Integer))
				_Tstamp = value
			End Set
		End Property
		
		''' <summary>
		''' Propriedade UfEmissor UfEmissor
		''' </summary>
		Public Property UfEmissor as String
			Get
				Return _UfEmissor
			End Get
			Set(value as String)
				If value.Length > 2 Then
					Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"),ML.Valor("frmPessoasColUF_EMISSOR"),"2",value))
				End If
				_UfEmissor = value
			End Set
		End Property
		
		Public ReadOnly Property FuncaoProfissional AS BOFuncaoProfissional
			Get
				' This uses the same reuse-or-reload rule as Bairro, applied to the role code.
				Dim RecarregarBO As Boolean = False
				If _refCodFP Is Nothing Then
					_refCodFP = New BOFuncaoProfissional
					_refCodFP.CurrentDB = _DefaultDB
					RecarregarBO = True
				End If

				If Not RecarregarBO And Not _CodFP.HasValue Then
					RecarregarBO = True
				End If
				
				If Not RecarregarBO And Not _refCodFP.CodFp.HasValue Then
					RecarregarBO = True
				End If
				
				If Not RecarregarBO Then
					If _refCodFP.CodFp.Value <> _CodFP.Value Then
						RecarregarBO = True
					End If
				End If
				
				If RecarregarBO Then
					If Not _CodFP.HasValue Then
							_refCodFP = New BOFuncaoProfissional
							_refCodFP.CurrentDB = _DefaultDB
						Else
							_refCodFP.CurrentDB = _DefaultDB
							_refCodFP.Carrega(_CodFP.Value)
						End If
				End If

				
				Return _refCodFP
			End Get
		End Property
		Protected Friend _refCodFP AS BOFuncaoProfissional
		
		Public Property Ativo AS Nullable(Of Boolean)
			Get
				Return _Ativo
			End Get
			Set (value AS Nullable(Of Boolean))
				_Ativo = value
			End Set
		End Property
		
	#End Region

#End Region

#Region "Metodos"

	#Region "Metodos - Outras Funcionalidades"
		Public Overrides function ToString() As String
			Return Nome
		End function
		''' <summary>
		''' Zera todas as variáveis da instância. Cuidado ao usar isso, pois se já está carregado, isso
		''' pode causar perca de informação.
		''' </summary>
		Protected Sub ZeraObjeto()
					' _Peso, _Email, _GerarEscalas and the loaded collections are not reset here.
					_Celular = string.Empty
					_CodBairro = Nothing
					_refCodBairro = Nothing
					_CodCentral = Nothing
					_refCodCentral = Nothing
					_CodPessoa = Nothing
					_Endereco = string.Empty
					_refCodFP = Nothing
					_CodFP = Nothing
					_Nome = string.Empty
					_NumRegistro = string.Empty
					_Numeral = string.Empty
					_OrgaoEmissor = string.Empty
					_Telefone = string.Empty
					_Tstamp = Nothing
					_UfEmissor = string.Empty
					_Ativo = Nothing
		End Sub
		
		Public Shared Sub SalvarPesos(Pessoas As BOPessoa())
			DBPessoa.SalvarPesos(Pessoas)
		End Sub

		''' <summary>
		''' Carrega um Array Dinamico de Pessoa
		''' </summary>
		''' <param name="Filtro">Objeto com os dados a serem usados como FILTRO</param>
		''' <param name="nMaxReg">Número máximo de registros a serem carregados (0 = todos)</param>
		''' <returns>Array Dinamico de Pessoa</returns>
		''' <remarks></remarks>
		Public Overloads Shared Function CarregaArray(Filtro AS FiltroPessoa, Optional nMaxReg AS Integer = 0, Optional ByVal Trans As Object = Nothing) As BOPessoa()
		 	Return DBPessoa.CarregaArray(Filtro,nMaxReg, Trans)
		End Function

		''' <summary>
		''' Carrega um Objeto Pessoa
		''' </summary>
		''' <param name="CodPessoa">Variável</param>
		''' <returns>True ou False</returns>
		''' <remarks></remarks>
		Public Function Carrega(CodPessoa As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
			Dim bRet As Boolean = DBPessoa.Carrega(Me, CodPessoa, Trans)
			
			' Only the three lookup references are reset. Regras, Afastamentos, Treinamentos,
			' preferences and allocations keep whatever they already loaded.
			_refCodBairro = Nothing 
			_refCodCentral = Nothing 
			_refCodFP = Nothing 
			Return bRet

		End Function


		''' <summary>
		''' Carrega um Objeto Pessoa usando um indice de chave alternada
		''' <paramref name="Funcao">informa função</paramref>
		''' <paramref name="FiltroNome">informa nome com percent (%) </paramref>
		''' </summary>
		''' <returns>True ou False</returns>
		''' <remarks></remarks>
		Public Function CarregaAK1(Funcao as Nullable(Of Integer), FiltroNome as String, Optional ByVal Trans As Object = Nothing) As Boolean
			Dim bRet As Boolean = DBPessoa.CarregaAK1(Me, Funcao, FiltroNome, Trans)
			
			_refCodBairro = Nothing
			_refCodCentral = Nothing
			_refCodFP = Nothing
			Return bRet
		End Function
		
		''' <summary>
		''' Recupera a lista de preferências de escala desta pessoa
		''' </summary>
		Public Function PreferenciasEscala() As ArrayList
			If _PreferenciasEscala Is Nothing Then
				_PreferenciasEscala = DBTurnoPreferenciaProfissional.CarregaCache(CodPessoa)
			End If
			Return _PreferenciasEscala
		End Function

		''' <summary>
		''' Carrega um Objeto Pessoa usando um indice de chave alternada
		''' <paramref name="NumRegistro">informa NumRegistro</paramref>
		''' </summary>
		''' <returns>True ou False</returns>
		''' <remarks></remarks>
		Public Function CarregaAK2(NumRegistro as String, Optional ByVal Trans As Object = Nothing) As Boolean
			' The lookup references are not reset here. Their getters still reload whenever the
			' loaded code differs from the cached one.
			Return DBPessoa.CarregaAK2(Me, NumRegistro, Trans)
		End Function
		Public Shared Sub CarregaListaAK1(oList As Object, Filtro AS FiltroPessoa, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
			' This delegates to the exception-list variant with no exception list.
			DBPessoa.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
		End Sub
		
		Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro AS FiltroPessoa, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
			DBPessoa.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
		End Sub
		
	#End Region

	#Region "Metodos - Instânciação"
		''' <summary>
		''' Normaliza os pesos 
		''' </summary>
		Public Sub RefreshPesos(PreferenciaProfissional As BOTurnoPreferenciaProfissional())
			If PreferenciaProfissional IsNot Nothing Then
				For I As Integer = LBound(PreferenciaProfissional) To UBound(PreferenciaProfissional)
					' Each preference's Peso is set to its array index, so the array order is the
					' priority order. For example, a three-item array gets 0, 1 and 2. A Nothing
					' array is left alone.
					PreferenciaProfissional(I).Peso = I
				Next
			End If
		End Sub
		''' <summary>
		''' Salva todas as propriedades desta instância de Pessoa para o banco de dados.
		''' </summary>
		''' <param name="PreferenciaProfissional">A cadeia de preferências que esta pessoa tem para os turnos cadastrados.</param>
		''' <remarks></remarks>
		Public Sub Salva(PreferenciaProfissional As BOTurnoPreferenciaProfissional(), Optional ByVal Trans As Object = Nothing)
			' In Visual Basic, a Nothing string compares equal to String.Empty, so a null name is
			' rejected here too. The same applies to NumRegistro below.
			If _Nome = String.Empty Then
				Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPessoasColNOME")))
			End If
			If Not _CodFP.HasValue Then
				Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPessoasColFUNCAO")))
			End If

			If Not _CodCentral.HasValue Then
				Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPessoasColCOD_CENTRAL")))
			End If
			
			If _NumRegistro = String.Empty Then
				Throw new ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmPessoasColNUM_REGISTRO")))
			End If
			
			Dim numeroRegistro As Long
			If ((long.TryParse(_NumRegistro,numeroRegistro))) Then
				' The registration number is stored back in its parsed Long form. For example,
				' "00123" becomes "123" and " 42 " becomes "42". Any text that does not parse as a
				' Long is rejected.
				_NumRegistro = numeroRegistro
			Else
				Throw New ApplicationException(String.Format(ML.Valor("WCampoValorInvalido"), ML.Valor("frmPessoasColNUM_REGISTRO")))
			End If
			
			' Peso is required only when GerarEscalas is set to True. When GerarEscalas is null,
			' the inner AndAlso is false, so a missing Peso is accepted.
			If Not _GerarEscalas.HasValue OrElse _GerarEscalas.Value Then
				If Not _Peso.HasValue AndAlso _GerarEscalas.HasValue Then
					Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmUsuariosColPESO")))
				End If
			End If
			
			' The role check runs only for a person who already has a CodPessoa. If the stored
			' role differs from _CodFP, saving is blocked while the person belongs to any team.
			If VerificaSemudouFuncao(_CodPessoa) Then
				VerificaVinculoPessoaEquipe()
			End If
			RefreshPesos(PreferenciaProfissional)
			DBPessoa.Salva(Me, PreferenciaProfissional, Trans)
			' DBPessoa.Salva runs first, so this branch tests CodPessoa as it stands after that
			' save, not as it was on entry.
			If CodPessoa Is Nothing Then
				DBPessoa.SalvaRegras(Me,Trans)
			Else
				' Existing person, relying on trick to save regras.
				' Save regras
				Dim oRegras As New Generic.Dictionary(Of Integer, BOEscalaRegraEntidade)
				Dim KeyPair As Generic.KeyValuePair(Of Integer, BOEscalaRegraEntidade)
				For Each KeyPair In Regras
					oRegras.Add(KeyPair.Key, KeyPair.Value)
				Next
				DBPessoa.RemoveRegras(Me, Trans)
				' Reloading resets the cached Bairro, Central and FuncaoProfissional references
				' and refreshes the fields from the database after RemoveRegras. The copied rules
				' are then re-added to the emptied dictionary.
				Carrega(CodPessoa, Trans)
				Regras.Clear()
				For Each KeyPair In oRegras
					' The entity key is cleared on every copied rule before SalvaRegras, so none
					' of them keeps the key of a row that RemoveRegras just deleted.
					KeyPair.Value.CodEscalasEntidade = Nothing
					Regras.Add(KeyPair.Key, KeyPair.Value)
				Next
				DBPessoa.SalvaRegras(Me, Trans)
			End If
		End Sub

		''' <summary>
		''' Remove o registro da tabela de Partição.
		''' </summary>
		Public Sub Remove(Optional ByVal Trans As Object = Nothing)
			' Removal requires both a code and a timestamp, so an object that was never saved or
			' loaded cannot be removed.
			If Not _CodPessoa.HasValue Then
				Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabPESSOASSingular").ToLower))
			End If
			If Not _Tstamp.HasValue Then
				Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabPESSOASSingular").ToLower))
			End If

			DBPessoa.Remove(Me, Trans)
		End Sub
	#End Region

	#Region "Métodos - Algoritmos e Métodos de Negócio"
		''' <summary>
		''' Computa e retorna o total de horas alocadas fora da semana para esta pessoa usando o conjunto de escalas alocadas.
		''' </summary>
		''' <remarks></remarks>
		Public Function ComputarHorasAlocadasFimDeSemana(Optional theEscala As BOEscala = Nothing) As Double
			Dim theHoras As Double = 0
			For Each theAlocacao As Generic.KeyValuePair(Of String, BOEscala) In EscalasAlocadas
				' The weekend is decided by the start time only, so a shift starting on Friday
				' night counts as a weekday shift. A null HorarioInicio throws.
				If theAlocacao.Value.HorarioInicio.Value.DayOfWeek = DayOfWeek.Saturday Or theAlocacao.Value.HorarioInicio.Value.DayOfWeek = DayOfWeek.Sunday Then
					 theHoras += theAlocacao.Value(CodPessoa)
				End If
			Next
			
			If theEscala Is Nothing Then
				Return theHoras
			Else
				' As in the total, the optional escala is counted as a candidate and is not added
				' to EscalasAlocadas.
				Return theHoras + theEscala(CodPessoa)
			End If
		End Function

		''' <summary>
		''' Computa e retorna o total de horas alocadas para esta pessoa usando o conjunto de escalas alocadas.
		''' </summary>
		''' <remarks></remarks>
		Public Function ComputarHorasAlocadasTotal(Optional theEscala As BOEscala = Nothing) As Double
			Dim theHoras As Double = 0
			For Each theAlocacao As Generic.KeyValuePair(Of String, BOEscala) In EscalasAlocadas
					 theHoras += theAlocacao.Value(CodPessoa)
			Next
			
			If theEscala Is Nothing Then
				Return theHoras
			Else
				Return theHoras + theEscala(CodPessoa)
			End If
		End Function

	#End Region

	#Region "Métodos - Outras Funcionalidades"
		Public Shared Function CarregaPessoasForaInfoEquipe(CodDecisao as Integer, FiltroNomePessoa as String, FiltroFuncao as Nullable(Of Integer), Optional Trans As Object = nothing) As List(Of Tuple(Of string, string, string))
			return DBPessoa.CarregaPessoasForaInfoEquipe(CodDecisao, FiltroNomePessoa, FiltroFuncao, Trans)
		End Function
		
	#End Region

#End Region

#Region "Funções de Tipos de Dado"
	Public Overloads Shared Function SetPeso(Filtro AS FiltroPessoa, Optional ByVal Trans As Object = Nothing) AS Integer
	 	Return DBPessoa.SetPeso(Filtro, Trans)
	End Function
	
	protected function VerificaSemudouFuncao(nCodPessoa as Nullable(Of Integer)) as Object
		If nCodPessoa Is Nothing Then
			return false
		end If
		
		Dim PessoaOriginal As new BOPessoa 
		' A separate instance is loaded so the stored role can be compared without overwriting the
		' unsaved values on this object.
		PessoaOriginal.Carrega(_CodPessoa)
		
		' If the stored CodFp is null, the comparison yields Nothing, which If treats as False, so
		' no change is reported.
		If PessoaOriginal.FuncaoProfissional.CodFp <> _CodFP.Value then
			Return True
		End If

		return false
	End Function

	protected sub VerificaVinculoPessoaEquipe()
		try 
			Dim oListaStringEquipeIntegrantes AS List(Of String) = new List(Of string)
			Dim i As integer = 0
			Dim vsNomeEquipes AS String = String.Empty
					
			oListaStringEquipeIntegrantes = BOIntegrante.CheckPessoaIntegrantes(_CodPessoa, Nothing)
			
			While i < oListaStringEquipeIntegrantes.Count
				vsNomeEquipes = vsNomeEquipes & oListaStringEquipeIntegrantes(i) & Environment.NewLine
				i = i + 1
			End While
		
			If Not String.IsNullOrEmpty(vsNomeEquipes) then
				
				' Each team name is listed on its own line after the message. The surrounding
				' Catch rethrows the exception unchanged.
				Throw new ApplicationException(String.Format("A função da pessoa não pode ser alterada devido a esta pessoa ser integrante da(s) Equipe:(s) {0}{1}", Environment.NewLine, vsNomeEquipes ))
			end If
		Catch e As Exception
			throw
		End Try
	End Sub
		
	''' <summary>
	''' Computa e retorna o total de horas alocadas para este profissional em um determinado turno 
	''' usando o conjunto de escalas alocadas e a escala teste.
	''' </summary>
	Public Function ComputarHorasAlocadasTurno(optional theEscala As BOEscala = Nothing, optional iCodTurno As Integer = - 1) As Double
		Dim theHoras As Double = 0
		For Each theAlocacao As Generic.KeyValuePair(Of String, BOEscala) In EscalasAlocadas
				' A positive iCodTurno sums only escalas of that turno, and the default of -1 sums
				' all of them. Zero or any other negative value adds nothing from the allocated
				' escalas.
				If iCodTurno > 0 Then
					If theAlocacao.value.CodTurno = iCodTurno Then
						theHoras += theAlocacao.Value(CodPessoa)
					End If
				Else 
					If iCodTurno = -1 Then
						theHoras += theAlocacao.Value(CodPessoa)
					End If
				End If
		Next
		If theEscala Is Nothing Then
			Return theHoras
		Else			
			' The candidate escala is added on top without being stored. For example, 36 allocated
			' hours plus a 12-hour candidate gives 48.
			Return theHoras + theEscala(CodPessoa)
		End If
	End Function
#End Region

#Region "New()"
	Public Sub New()
	End Sub
#End Region


End Class
