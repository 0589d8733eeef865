''' <summary>
''' Carries one row of a team selection query: Base, optional CodChamado, CodEquipe, Equipe,
''' Datahora, Descricao, Evento and TipoEquipe, all as plain get/set properties with no validation.
''' The nested Filtro class holds the query criteria: two integer lists (TiposEquipes and Bases),
''' the Boolean flags IncluirTerceirizadas and IncluirNaoAcionaveisPelaCentral, and an optional
''' Situacao. CarregaList is the only method. It passes a Filtro unchanged to
''' DBConsultaEquipeSelecao.CarregaList and returns that list as is, so the meaning of a Nothing or
''' empty list, or of an unset Situacao, is decided entirely there. The class has no Carrega, Salva,
''' Remove or timestamp, so it only receives query results and never writes them back.
''' </summary>
Public Class BOConsultaEquipeSelecao
	Private _Base As String
	Private _CodChamado As Nullable(Of Integer)
	Private _CodEquipe As Integer
	Private _Datahora As Date
	Private _Descricao As String
	Private _Equipe As String
	Private _Evento As Integer
	Private _TipoEquipe As String
	Public Property Base As String
		Get
			Return _Base
		End Get

		Set(ByVal value As String)
			_Base = value
		End Set
	End Property

	Public Property CodChamado As Nullable(Of Integer)
		Get
			Return _CodChamado
		End Get

		Set(ByVal value As Nullable(Of Integer))
			_CodChamado = value
		End Set
	End Property

	Public Property CodEquipe As Integer
		Get
			Return _CodEquipe
		End Get

		Set(ByVal value As Integer)
			_CodEquipe = value
		End Set
	End Property

	Public Property Datahora As Date
		Get
			Return _Datahora
		End Get

		Set(ByVal value As Date)
			_Datahora = value
		End Set
	End Property

	Public Property Descricao As String
		Get
			Return _Descricao
		End Get

		Set(ByVal value As String)
			_Descricao = value
		End Set
	End Property

	Public Property Equipe As String
		Get
			Return _Equipe
		End Get

		Set(ByVal value As String)
			_Equipe = value
		End Set
	End Property

	Public Property Evento As Integer
		Get
			Return _Evento
		End Get

		Set(ByVal value As Integer)
			_Evento = value
		End Set
	End Property

	Public Property TipoEquipe As String
		Get
			Return _TipoEquipe
		End Get

		Set(ByVal value As String)
			_TipoEquipe = value
		End Set
	End Property


#Region "Filtros"
	Public Class Filtro
		Private _TiposEquipes As List(Of Integer)
		Private _Bases As List(Of Integer)
		Private _IncluirTerceirizadas As Boolean
		Private _IncluirNaoAcionaveisPelaCentral As Boolean
		Private _Situacao As Nullable(Of Integer)
		Public Property TiposEquipes As List(Of Integer)
			Get
				Return _TiposEquipes
			End Get

			Set(ByVal value As List(Of Integer))
				_TiposEquipes = value
			End Set
		End Property

		Public Property Bases As List(Of Integer)
			Get
				Return _Bases
			End Get

			Set(ByVal value As List(Of Integer))
				_Bases = value
			End Set
		End Property

		Public Property IncluirTerceirizadas As Boolean
			Get
				Return _IncluirTerceirizadas
			End Get

			Set(ByVal value As Boolean)
				_IncluirTerceirizadas = value
			End Set
		End Property

		Public Property IncluirNaoAcionaveisPelaCentral As Boolean
			Get
				Return _IncluirNaoAcionaveisPelaCentral
			End Get

			Set(ByVal value As Boolean)
				_IncluirNaoAcionaveisPelaCentral = value
			End Set
		End Property

		Public Property Situacao As Nullable(Of Integer)
			Get
				Return _Situacao
			End Get

			Set(ByVal value As Nullable(Of Integer))
				_Situacao = value
			End Set
		End Property

	End Class
#End Region
	Public Shared Function CarregaList(Filtro As Filtro) As List(Of BOConsultaEquipeSelecao)
		Return DBConsultaEquipeSelecao.CarregaList(Filtro)
	End Function
End Class
