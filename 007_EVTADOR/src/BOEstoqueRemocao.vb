''' <summary>
''' Represents a removal record for a stock, keyed by CodEstoque and carrying a Datahora, with all
''' persistence handed to DBEstoqueRemocao. Carrega fills this instance from a CodEstoque. Salva and
''' Remove each require CodEstoque before calling through. RemoveAll passes its filter on only when
''' a date criterion is present.
''' </summary>
Public Class BOEstoqueRemocao
	Protected Friend _Clone As BOEstoqueRemocao

#Region "Campos"
  Protected Friend _CodEstoque As Integer?
  Protected Friend _Datahora As DateTime?
  Protected Friend _Tstamp As Integer?

	Public Property CodEstoque As Integer?
		Get
			Return _CodEstoque
		End Get
		Set(ByVal value As Integer?)
			_CodEstoque = value
		End Set
	End Property

  Public Property Datahora As DateTime?
    Get
      Return _Datahora
    End Get
    Set(value As DateTime?)
      _Datahora = value
    End Set
  End Property

	Public Property Tstamp As Integer?
		Get
			Return _Tstamp
		End Get
		Set(ByVal value As Integer?)
			_Tstamp = value
		End Set
	End Property
#End Region

  ''' <summary>
  ''' Clears all four fields to Nothing, including _Clone.
  ''' </summary>
  Protected Sub ZeraObjeto()
    _CodEstoque = Nothing
    _Datahora = Nothing
    _Tstamp = Nothing
    _Clone = Nothing
  End Sub

#Region "CRUD Methods"

	Public Function Carrega(ByVal CodEstoque As Integer, Optional ByVal Opcoes As BOOpcoes = Nothing) As Boolean
		Return DBEstoqueRemocao.Carrega(Me, CodEstoque, Opcoes)
	End Function

	''' <summary>
	''' Returns an array, whereas CarregaDT returns a DataTable from DBEstoqueRemocao for the same
	''' filter.
	''' </summary>
	Public Shared Function CarregaArray(ByVal Filtro As FiltroEstoqueRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As BOEstoqueRemocao()
		Return DBEstoqueRemocao.CarregaArray(Filtro, Opcoes, MaxReg)
	End Function

	Public Shared Function CarregaDT(ByVal Filtro As FiltroEstoqueRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing, Optional ByVal MaxReg As Integer = 0) As DataTable
		Return DBEstoqueRemocao.CarregaDT(Filtro, Opcoes, MaxReg)
	End Function

	''' <summary>
	''' Only CodEstoque is required; Datahora may still be Nothing when DBEstoqueRemocao.Salva
	''' receives the object.
	''' </summary>
	Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = Nothing)

    If _CodEstoque Is Nothing Then

      Throw New ApplicationException("Cod Estoque: Campo obrigatório não preenchido.")

    End If

    DBEstoqueRemocao.Salva(Me, Opcoes)

  End Sub

  Public Sub Remove(Optional ByVal Opcoes As BOOpcoes = Nothing)

    If _CodEstoque Is Nothing Then

      Throw New ApplicationException("Este estoqueremocao ainda não foi salvo no banco de dados para poder ser removido.")

    Else

      DBEstoqueRemocao.Remove(Me, Opcoes)

    End If

  End Sub

  ''' <summary>
  ''' At least one of Datahora, DatahoraI or DatahoraF must be set, so a filter carrying no date
  ''' criterion throws before DBEstoqueRemocao.RemoveAll is reached.
  ''' </summary>
  Public Shared Sub RemoveAll(ByVal Filtro As FiltroEstoqueRemocao, Optional ByVal Opcoes As BOOpcoes = Nothing)

    If Filtro.Datahora Is Nothing AndAlso Filtro.DatahoraI Is Nothing AndAlso Filtro.DatahoraF Is Nothing Then
      Throw New ApplicationException("Data hora é um filtro obrigatório.")
    End If

    DBEstoqueRemocao.RemoveAll(Filtro, Opcoes)
  End Sub
#End Region

End Class
