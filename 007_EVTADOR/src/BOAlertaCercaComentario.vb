#Region "Imports"
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Newtonsoft.Json

Imports TeldeRex
#End Region

''' <summary>
''' Business record for one row of ALERTAS_CERCA_COMENTARIOS. CodAcc is the row key used by Carrega
''' and Remove. CodAc and CodUsuario are the fields Salva requires.
''' </summary>
Public Class BOAlertaCercaComentario
#Region "Campos Tabela ALERTAS_CERCA_COMENTARIOS"
	''' <summary>
	''' Database this record reads and writes. The lazy AlertaCerca and Usuario references copy it
	''' before each load, so they follow the record onto DataWarehouse.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

	Protected Friend _CodAc As System.Nullable(Of Integer)
	Protected Friend _refCodAc As EVTADOR.BOAlertaCerca
	Protected Friend _CodAcc As System.Nullable(Of Integer)
	Protected Friend _CodUsuario As System.Nullable(Of Integer)
	Protected Friend _refCodUsuario As EVTADOR.BOUsuario
	Protected Friend _Comentario As String
	Protected Friend _Datahora As System.Nullable(Of DateTime)
	Protected Friend _Tstamp As System.Nullable(Of Integer)

	''' <summary>
	''' Stays False except in CriaComentario, which sets it True only for DataWarehouse copies,
	''' together with a preset CodAcc.
	''' </summary>
	Public SaveAs As Boolean = False
#End Region

#Region "Propriedades Tabela ALERTAS_CERCA_COMENTARIOS"
	''' <summary>
	''' Conforme o DB das BOs é setado individualmente para cada objeto
	''' </summary>
	''' <remarks>10/12/2012</remarks>
	Public Property [CurrentDB]() As eDatabases
		Get
			Return Me._DefaultDB
		End Get
		Set(ByVal value As eDatabases)
			Me._DefaultDB = value
		End Set
	End Property


#Region "Coluna CodAc"
	''' <remarks>19/10/2017</remarks>
	Public Property CodAc() As System.Nullable(Of Integer)
		Get
			Return Me._CodAc
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))

			Me._CodAc = Value

		End Set
	End Property
	''' <summary>
	''' Retorna o objeto apontado pela coluna CodAc, carregando-o caso necessário
	''' </summary>
	''' <remarks>19/10/2017</remarks>
	Public ReadOnly Property AlertaCerca() As EVTADOR.BOAlertaCerca
		Get
			' Reloads the referenced alert when no reference exists yet, when either code is null,
			' or when the codes differ. Example: a reference loaded for CodAc 5 is reloaded after
			' CodAc is set to 7. With CodAc null an empty BOAlertaCerca comes back, never Nothing.
			Dim bCarrega As Boolean = False

			' O array ainda naão foi iniciado
			If Me._refCodAc Is Nothing Then
				Me._refCodAc = New BOAlertaCerca
				Me._refCodAc.CurrentDB = Me._DefaultDB
				bCarrega = True
			End If

			'O campo da Tabela possui valor nulo, então o objeto é resetado
			If Not bCarrega And Not Me._CodAc.HasValue Then
				bCarrega = True
			End If

			'O campo da Tabela possui valor nulo, então o objeto carregado deve ser resetado
			If Not bCarrega And Not Me._refCodAc.CodAc.HasValue Then
				bCarrega = True
			End If

			' Reached only when both codes have values, so the Value reads below cannot throw.
			If Not bCarrega Then
				' Ambos os campos possuem valor, então devem ser comparados e carregados caso necessário
				If Me._refCodAc.CodAc.Value <> Me._CodAc.Value Then
					bCarrega = True
				End If
			End If

			If bCarrega Then
				If Not Me._CodAc.HasValue Then
					'o campo ta nulo, reseta o objeto
					Me._refCodAc = New BOAlertaCerca
					Me._refCodAc.CurrentDB = Me._DefaultDB
				Else
					' Novo array
					Me._refCodAc.CurrentDB = Me._DefaultDB
					' CurrentDB is set first so the load runs against this record's database. The
					' object is returned whether or not Carrega finds the row.
					Me._refCodAc.Carrega(CInt(Me._CodAc))
				End If
			End If
			Return Me._refCodAc
		End Get
	End Property

#End Region

#Region "Coluna CodAcc"
	''' <remarks>19/10/2017</remarks>
	Public Property CodAcc() As System.Nullable(Of Integer)
		Get
			Return Me._CodAcc
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))

			Me._CodAcc = Value

		End Set
	End Property
#End Region

#Region "Coluna CodUsuario"
	''' <remarks>19/10/2017</remarks>
	Public Property CodUsuario() As System.Nullable(Of Integer)
		Get
			Return Me._CodUsuario
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))

			Me._CodUsuario = Value

		End Set
	End Property
	''' <summary>
	''' Retorna o objeto apontado pela coluna CodUsuario, carregando-o caso necessário
	''' </summary>
	''' <remarks>19/10/2017</remarks>
	Public ReadOnly Property Usuario() As EVTADOR.BOUsuario
		Get
			' Same reload rules as AlertaCerca, keyed on CodUsuario. A null CodUsuario yields an
			' empty BOUsuario, and a changed code triggers a fresh Carrega.
			Dim bCarrega As Boolean = False

			' O array ainda naão foi iniciado
			If Me._refCodUsuario Is Nothing Then
				Me._refCodUsuario = New BOUsuario
				Me._refCodUsuario.CurrentDB = Me._DefaultDB
				bCarrega = True
			End If

			'O campo da Tabela possui valor nulo, então o objeto é resetado
			If Not bCarrega And Not Me._CodUsuario.HasValue Then
				bCarrega = True
			End If

			'O campo da Tabela possui valor nulo, então o objeto carregado deve ser resetado
			If Not bCarrega And Not Me._refCodUsuario.CodUsuario.HasValue Then
				bCarrega = True
			End If

			If Not bCarrega Then
				' Ambos os campos possuem valor, então devem ser comparados e carregados caso necessário
				If Me._refCodUsuario.CodUsuario.Value <> Me._CodUsuario.Value Then
					bCarrega = True
				End If
			End If

			If bCarrega Then
				If Not Me._CodUsuario.HasValue Then
					'o campo ta nulo, reseta o objeto
					Me._refCodUsuario = New BOUsuario
					Me._refCodUsuario.CurrentDB = Me._DefaultDB
				Else
					' Novo array
					Me._refCodUsuario.CurrentDB = Me._DefaultDB
					Me._refCodUsuario.Carrega(CInt(Me._CodUsuario))
				End If
			End If
			Return Me._refCodUsuario
		End Get
	End Property

#End Region

#Region "Coluna Comentario"
	''' <summary>
	''' Setting Nothing throws NullReferenceException from the length check. Up to 500 characters
	''' are accepted; 501 raises ApplicationException with the field label, the limit and the
	''' rejected text.
	''' </summary>
	Public Property Comentario() As String
		Get
			Return Me._Comentario
		End Get
		Set(ByVal Value As String)
			' Verifica o tamanho máximo que o campo aceita
			'  respeitando a quantidade de caracteres especificados no DB
			If Value.Length > 500 Then
				Throw New System.ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAlertasCercasComentariosColCOMENTARIO"), "500", Value))
			End If

			Me._Comentario = Value

		End Set
	End Property
#End Region

#Region "Coluna Datahora"
	Public Property Datahora() As System.Nullable(Of DateTime)
		Get
			Return Me._Datahora
		End Get
		Set(ByVal Value As System.Nullable(Of DateTime))

			Me._Datahora = Value

		End Set
	End Property
#End Region

#Region "Coluna Tstamp"
	''' <summary>
	''' Coluna criada automáticamente para controle pelo MSSQL
	''' </summary>
	Public Property Tstamp() As System.Nullable(Of Integer)
		Get
			Return Me._Tstamp
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))

			Me._Tstamp = Value

		End Set
	End Property
#End Region

#End Region

#Region "Construtores e Destrutor"
	''' <summary>
	''' Zera os atributos do objeto 
	''' </summary>
	''' <remarks>10/07/2007</remarks>
	Protected Sub ZeraObjeto()
		Me._CodAc = Nothing
		Me._refCodAc = Nothing

		Me._CodAcc = Nothing

		Me._CodUsuario = Nothing
		Me._refCodUsuario = Nothing

		' Comentario resets to String.Empty rather than Nothing, written to the field directly
		' without the length check.
		Me._Comentario = String.Empty

		Me._Datahora = Nothing

		Me._Tstamp = Nothing

	End Sub
#End Region

#Region "Métodos Públicos/Overrides"
#Region "Função de carregar os dados de ALERTAS_CERCA_COMENTARIOS"
	''' <summary>
	''' Carrega os Dados da Tabela ALERTAS_CERCA_COMENTARIOS, retorna TRUE se encontrou o registro
	''' </summary>
	''' <returns>TRUE caso encontrou o registro a ser carregado.
	''' <para>FALSE caso algo ocorreu, seja de conexão ou registro não encontrado</para></returns>
	''' <remarks>10/07/2007
	''' </remarks>
	Public Function [Carrega](ByVal CodAcc As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		' References are cleared after the load, even when it returns False, so the next
		' AlertaCerca or Usuario read loads against the codes now in the fields.
		Carrega = DBAlertaCercaComentario.Carrega(Me, CodAcc, Trans)
		' Limpa o array de objetos apontados para forçar o carregamento caso seja necessário
		Me._refCodAc = Nothing
		Me._refCodUsuario = Nothing
	End Function
#End Region

#Region "Funções de carregar os dados de ALERTAS_CERCA_COMENTARIOS por Alternate Key"
	''' <summary>
	''' Carrega os Dados da Tabela ALERTAS_CERCA_COMENTARIOS, retorna TRUE se encontrou o registro
	''' </summary>
	''' <returns>TRUE caso encontrou o registro a ser carregado.
	''' <para>FALSE caso algo ocorreu, seja de conexão ou registro não encontrado</para></returns>
	''' <remarks>10/07/2007
	''' </remarks>
	Public Function CarregaAK1(ByVal CodAc As System.Nullable(Of Integer), ByVal CodUsuario As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As Boolean
		' The alternate key is the CodAc and CodUsuario pair.
		Return DBAlertaCercaComentario.CarregaAK1(Me, CodAc, CodUsuario, Trans, UseDB)
	End Function

#End Region

#Region "Funções de carregar colecoes de ALERTAS_CERCA_COMENTARIOS segundo filtros"
	''' <summary>
	''' Retorna coleção de ALERTAS_CERCA_COMENTARIOS
	''' </summary>
	''' <param name="Filtro">Filtro</param>
	''' <param name="nMaxReg">Numero máximo de registros</param>
	''' <param name="Trans">Transação</param>
	''' <param name="UseDB">Usar Banco de Dados</param>
	''' <remarks>Pela Alternate Key</remarks>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroAlertaCercaComentario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBAlertaCercaComentario.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
	End Sub

	''' <summary>
	''' Retorna coleção de ALERTAS_CERCA_COMENTARIOS
	''' </summary>
	''' <param name="Filtro">Filtro</param>
	''' <param name="oExceptionList">Lista de excecao do filtro</param>
	''' <param name="nMaxReg">Numero máximo de registros</param>
	''' <param name="Trans">Transação</param>
	''' <param name="UseDB">Usar Banco de Dados</param>
	''' <remarks>Pela Alternate Key</remarks>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroAlertaCercaComentario, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBAlertaCercaComentario.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
	End Sub

	''' <summary>
	''' Retorna ARRAY de ALERTAS_CERCA_COMENTARIOS
	''' </summary>
	''' <param name="Filtro">Filtro a Aplicar. Pode ser NOTHING caso seja para carregar a coleção inteira</param>
	''' <param name="nMaxReg">Numero máximo de registros</param>
	''' <param name="Trans">Transação</param>
	''' <param name="UseDB">Usar Banco de Dados</param>
	''' <remarks>Retorna um Array fortemente tipado com os dados carregados.
	''' Cada objeto dessa coleção representa uma linha de resultados no DB</remarks>
	Public Shared Function [CarregaArray](ByVal Filtro As FiltroAlertaCercaComentario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAlertaCercaComentario()
		Return DBAlertaCercaComentario.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
	End Function


	''' <summary>
	''' Retorna ARRAY de ALERTAS_CERCA_COMENTARIOS
	''' </summary>
	''' <param name="UseDB">Usar Banco de Dados</param>
	''' <remarks>Retorna um Array fortemente tipado com os dados carregados.
	''' Cada objeto dessa coleção representa uma linha de resultados no DB</remarks>
	Public Shared Function [CarregaArray](ByVal lCodACs As List(Of Integer), Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOAlertaCercaComentario()
		Return DBAlertaCercaComentario.CarregaArray(lCodACs, nMaxReg, Trans, UseDB)
	End Function

#End Region

#Region "Função de gravar os dados de ALERTAS_CERCA_COMENTARIOS"
	''' <summary>
	''' Função de gravar os dados de ALERTAS_CERCA_COMENTARIOS
	''' </summary>
	Public Sub [Salva](Optional ByVal Trans As Object = Nothing)

		' Verifica preenchimento dos campos obrigatórios da Tabela ALERTAS_CERCA_COMENTARIOS
		If Not Me._CodAc.HasValue Then
			' A record without CodAc or CodUsuario never reaches the database layer. CodAcc,
			' Comentario and Datahora are not required here.
			Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAlertasCercasComentariosColCOD_AC")))
		End If
		If Not Me._CodUsuario.HasValue Then
			Throw New System.ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAlertasCercasComentariosColCOD_USUARIO")))
		End If
		DBAlertaCercaComentario.Salva(Me, Trans)

	End Sub
#End Region

#Region "Função de deletar os dados de ALERTAS_CERCA_COMENTARIOS"
	''' <summary>
	''' Função de deletar os dados de ALERTAS_CERCA_COMENTARIOS
	''' </summary>
	Public Sub [Remove](Optional ByVal Trans As Object = Nothing)
		' Verifica se tem o codigo chave para poder excluir
		If Not Me._CodAcc.HasValue Then
			' Both CodAcc and Tstamp must be set, so only a record loaded or saved with those
			' fields filled can be removed. Both failures give the same message.
			Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular").ToLower))
		End If
		If Not Me._Tstamp.HasValue Then
			Throw New System.ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabALERTAS_CERCA_COMENTARIOSSingular").ToLower))
		End If

		DBAlertaCercaComentario.Remove(Me, Trans)
	End Sub
#End Region

#Region "Atalhos"
	''' <summary>
	''' Cria novo comentário na Alerta Cerca informada, do Usuário especificado e o salva
	''' </summary>
	''' <remarks>03/03/2016</remarks>
    Public Shared Function [CriaComentario](CodAc As Integer, CodUsuario As Integer, Comentario As String,
      Optional ByVal database As eDatabases = eDatabases.Producao, Optional ByVal Trans As Object = Nothing) As BOAlertaCercaComentario

        ' Cria novo comentário
        Dim boAcom As New BOAlertaCercaComentario
		With boAcom
			.CodAc = CodAc

            ' Only DataWarehouse gets a preset CodAcc, its own CurrentDB and SaveAs. Any other
            ' value leaves CurrentDB at Producao and CodAcc unset. NovoCodAcc runs in its own
            ' Producao transaction, apart from Trans.
            If database = eDatabases.DataWarehouse Then
                ' Gera valor do CodACC (CodPrté existia assim, não me meto)
                .CodAcc = NovoCodAcc(CodUsuario)
                .CurrentDB = eDatabases.DataWarehouse
                .SaveAs = True ' Desbloqueia o tstamp
            End If

			.CodUsuario = CodUsuario
			.Datahora = DataHoraAtual()
            ' Assigned last, so Nothing or text over 500 characters throws here, after NovoCodAcc
            ' has already run and before anything is saved.
            .Comentario = Comentario
        End With

        ' Salva no Banco de Dados
        boAcom.Salva(Trans)

        Return boAcom
    End Function

    ''' <summary>
    ''' Obtains the CodAcc value Producao would assign. It saves an empty BOAlertaCerca and a
    ''' comment with the text "Fake" in a fresh Producao transaction, then reads the code back.
    ''' Passing Producao to CriaComentario keeps it from calling NovoCodAcc again.
    ''' </summary>
    Public Shared Function [NovoCodAcc](ByVal codUsuario As Integer) As Integer
        Dim myTrans = CriaTransacao(eDatabases.Producao)
        Dim codAccGerado As System.Nullable(Of Integer)
        Try
            ' Cria uma nova alerta cerca fake
            Dim boAc As New BOAlertaCerca
            boAc.Salva(myTrans)

            ' boAc.CodAc.Value here and codAccGerado.Value below throw InvalidOperationException if
            ' Salva leaves the code empty.
            codAccGerado = CriaComentario(boAc.CodAc.Value, codUsuario, "Fake", eDatabases.Producao, myTrans).CodAcc
        Finally
            ' The transaction is finalised with False before returning. The returned code is read from
            ' the object, not from the database.
            FinalizaTransacao(myTrans, False)
        End Try

        Return codAccGerado.Value
    End Function
#End Region
#End Region

End Class
