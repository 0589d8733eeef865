' Business object holding a unit code, a date-time and a stamp, with loading, listing, saving and
' deletion handed to DBUnidadeMetricaRemocao. Option Strict On here rules out the late binding
' that BOUnidadeMetrica relies on when it fills Object lists. RemoveAll deletes by filter and
' requires some date criterion before it reaches the data layer.
Option Strict On

Imports TeldeRex.ML

Partial Public Class BOUnidadeMetricaRemocao
	Protected Friend _Clone As BOUnidadeMetricaRemocao
	Protected Friend _CodUm As System.Nullable(Of Integer)
	Protected Friend _Datahora As System.Nullable(Of DateTime)
	Protected Friend _Tstamp As System.Nullable(Of Integer)

#Region "Propriedades"

	Public Property CodUm() As System.Nullable(Of Integer)
		Get
			Return _CodUm
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))
			_CodUm = Value
		End Set
	End Property

	Public Property Datahora() As System.Nullable(Of DateTime)
		Get
			Return _Datahora
		End Get
		Set(ByVal Value As System.Nullable(Of DateTime))
			_Datahora = Value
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
#End Region

	''' <summary>
	''' Resets the three data fields and _Clone to Nothing. This class has no string fields, so
	''' there is no String.Empty reset.
	''' </summary>
	Protected Sub ZeraObjeto()
		Me._CodUm = Nothing
		Me._Datahora = Nothing
		Me._Tstamp = Nothing

		Me._Clone = Nothing
	End Sub

	Public Function Carrega(ByVal CodUm As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		Return DBUnidadeMetricaRemocao.Carrega(Me, CodUm, Opcoes)
	End Function
	Public Shared Function CarregaArray(ByVal Filtro As FiltroUnidadeMetricaRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOUnidadeMetricaRemocao()
		Return DBUnidadeMetricaRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
	End Function

	Public Shared Function CarregaDT(ByVal Filtro As FiltroUnidadeMetricaRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
		Return DBUnidadeMetricaRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
	End Function

	''' <summary>
	''' CodUm is the only required field, so Datahora and Tstamp may still be unset when saving.
	''' </summary>
	Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)
		If Not Me._CodUm.HasValue Then
			Throw New System.ApplicationException("Cod Um: Campo obrigatório não preenchido.")
		End If
		DBUnidadeMetricaRemocao.Salva(Me, Opcoes)
	End Sub
	Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)
		If Not Me._CodUm.HasValue Then
			Throw New System.ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
		End If
		DBUnidadeMetricaRemocao.Remove(Me, Opcoes)
	End Sub
	''' <summary>
	''' At least one of Datahora, DatahoraI or DatahoraF must be set before the bulk delete runs.
	''' For example, a filter with only DatahoraF set passes. Filtro itself is dereferenced without
	''' a Nothing check.
	''' </summary>
	Public Shared Sub RemoveAll(ByVal Filtro As FiltroUnidadeMetricaRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)
		If Not Filtro.Datahora.HasValue AndAlso Not Filtro.DatahoraI.HasValue AndAlso Not Filtro.DatahoraF.HasValue Then
			Throw New System.ApplicationException("Data hora é um filtro obrigatório.")
		End If
		DBUnidadeMetricaRemocao.RemoveAll(Filtro, Opcoes)
	End Sub

End Class
