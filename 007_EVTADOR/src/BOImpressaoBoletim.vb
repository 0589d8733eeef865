' Models a single print-request record: which patient and team it is for, who asked, and whether a
' physical copy, download or email was requested and then done. Each instance is filled through
' DBImpressaoBoletim.Carrega, changed through length-checked setters, checked for required fields
' in Salva, and written back through DBImpressaoBoletim. Related team, patient and user objects
' are built on first read from the matching code fields, using the same CurrentDB as this record.
' The shared MarcaCopiaFisica and MarcaEmail methods load a record from either database and stamp
' a delivery at most once.
Imports TeldeRex

Public Class BOImpressaoBoletim

#Region "propriedades internas"
	''' <summary>
	''' Starts as Producao on every new instance; CarregaQQDatabase changes it to DataWarehouse when
	''' the record is not found in Producao.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

	Protected Friend _Assinatura() As Byte
	Protected Friend _CodCliente As String
	Protected Friend _CodEquipeSolicitacao As System.Nullable(Of Integer)
	''' <summary>
	''' Cached related object for _CodEquipeSolicitacao; the EquipeSolicitacao getter rebuilds it
	''' when its own key no longer matches, and Carrega clears it.
	''' </summary>
	Protected Friend _refCodEquipeSolicitacao As BOEquipe
	Protected Friend _CodImpressaoBoletim As System.Nullable(Of Integer)
	Protected Friend _CodPaciente As System.Nullable(Of Integer)
	Protected Friend _refCodPaciente As BOPaciente
	Protected Friend _CodUsuarioCopiaFisica As System.Nullable(Of Integer)
	Protected Friend _refCodUsuarioCopiaFisica As BOUsuario
	Protected Friend _CodUsuarioEmail As System.Nullable(Of Integer)
	Protected Friend _refCodUsuarioEmail As BOUsuario
	Protected Friend _DatahoraCopiaFisica As System.Nullable(Of Date)
	Protected Friend _DatahoraDownload As System.Nullable(Of Date)
	Protected Friend _DatahoraEmail As System.Nullable(Of Date)
	Protected Friend _DatahoraSolicitacao As System.Nullable(Of Date)
	Protected Friend _DestinatarioEmail As String
	Protected Friend _DestinatarioEndereco As String
	Protected Friend _Documento As String
	Protected Friend _MensagemEmail As String
	Protected Friend _Responsavel As String
	Protected Friend _SolicitacaoCopiaFisica As System.Nullable(Of Boolean)
	Protected Friend _SolicitacaoDownload As System.Nullable(Of Boolean)
	Protected Friend _SolicitacaoEmail As System.Nullable(Of Boolean)
	Protected Friend _TipoPessoa As System.Nullable(Of Integer)
	Protected Friend _Tstamp As System.Nullable(Of Integer)

#End Region

#Region "Propriedades publicas"
	''' <summary>
	''' CarregaQQDatabase switches this value between its two Carrega attempts, and every lazy
	''' getter copies it into the related object before loading it.
	''' </summary>
	Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property

	Public Property Assinatura() As Byte()
		Get
			Return _Assinatura
		End Get
		Set(Value() As Byte)
			_Assinatura = Value
		End Set
	End Property

	Public Property CodCliente() As String
		Get
			Return _CodCliente
		End Get
		Set(ByVal value As String)
			' The limit is inclusive: a 25-character code is stored, while a 26-character one
			' throws with the field key, the limit "25" and the rejected value in the message.
			If value.Length > 25 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmImpressoesBoletinsColCOD_CLIENTE"), "25", value))
			End If
			_CodCliente = value
		End Set
	End Property

	Public Property CodEquipeSolicitacao() As System.Nullable(Of Integer)
		Get
			Return _CodEquipeSolicitacao
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))
			_CodEquipeSolicitacao = Value
		End Set
	End Property

	''' <summary>
	''' Lazily resolves the team for _CodEquipeSolicitacao and reloads it whenever the cache is
	''' empty, the code is unset, the cached team has no key, or the keys differ; for example, code
	''' 7 with a cached team 5 triggers Carrega(7).
	''' </summary>
	Public ReadOnly Property EquipeSolicitacao() As BOEquipe
		Get
			Dim bCarrega As Boolean = False
			If _refCodEquipeSolicitacao Is Nothing Then
				_refCodEquipeSolicitacao = New BOEquipe
				_refCodEquipeSolicitacao.CurrentDB = _DefaultDB
				bCarrega = True
			End If

			' An unset code always forces the branch below, which swaps the cache for a blank
			' object on every read.
			If bCarrega = False And _CodEquipeSolicitacao.HasValue = False Then
				bCarrega = True
			End If

			' A cached team with no key may come from an earlier blank object, so it is treated as
			' stale rather than compared.
			If bCarrega = False And _refCodEquipeSolicitacao.CodEquipe.HasValue = False Then
				bCarrega = True
			End If

			If bCarrega = False Then
				' Both Value reads are safe here, because the two checks above have already
				' confirmed that each nullable has a value.
				If _refCodEquipeSolicitacao.CodEquipe.Value <> _CodEquipeSolicitacao.Value Then
					bCarrega = True
				End If
			End If

			' The return value of Carrega is not checked, so an unknown code returns the object in
			' whatever state that call leaves it.
			If bCarrega Then
				If _CodEquipeSolicitacao.HasValue = False Then
					_refCodEquipeSolicitacao = New BOEquipe
					_refCodEquipeSolicitacao.CurrentDB = _DefaultDB
				Else
					' CurrentDB is copied again before loading so a cached object follows any
					' later change of this record's database.
					_refCodEquipeSolicitacao.CurrentDB = _DefaultDB
					_refCodEquipeSolicitacao.Carrega(_CodEquipeSolicitacao.Value)
				End If
			End If

			Return _refCodEquipeSolicitacao
		End Get
	End Property

	Public Property CodImpressaoBoletim() As System.Nullable(Of Integer)
		Get
			Return _CodImpressaoBoletim
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))
			_CodImpressaoBoletim = Value
		End Set
	End Property

	Public Property CodPaciente() As System.Nullable(Of Integer)
		Get
			Return _CodPaciente
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))
			_CodPaciente = Value
		End Set
	End Property

	''' <summary>
	''' Uses the same reload rules as EquipeSolicitacao, keyed on _CodPaciente against the cached
	''' patient's CodPaciente: code 12 with cached patient 12 reuses the cache, and code 12 with
	''' cached patient 9 reloads.
	''' </summary>
	Public ReadOnly Property Paciente() As BOPaciente
		Get
			Dim bCarrega As Boolean = False
			If _refCodPaciente Is Nothing Then
				_refCodPaciente = New BOPaciente
				_refCodPaciente.CurrentDB = _DefaultDB
				bCarrega = True
			End If

			If bCarrega = False And _CodPaciente.HasValue = False Then
				bCarrega = True
			End If

			If bCarrega = False And _refCodPaciente.CodPaciente.HasValue = False Then
				bCarrega = True
			End If

			If bCarrega = False Then
				If _refCodPaciente.CodPaciente.Value <> _CodPaciente.Value Then
					bCarrega = True
				End If
			End If

			If bCarrega Then
				If _CodPaciente.HasValue = False Then
					_refCodPaciente = New BOPaciente
					_refCodPaciente.CurrentDB = _DefaultDB
				Else
					_refCodPaciente.CurrentDB = _DefaultDB
					_refCodPaciente.Carrega(_CodPaciente.Value)
				End If
			End If

			Return _refCodPaciente
		End Get
	End Property

	Public Property CodUsuarioCopiaFisica() As System.Nullable(Of Integer)
		Get
			Return _CodUsuarioCopiaFisica
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))
			_CodUsuarioCopiaFisica = Value
		End Set
	End Property

	''' <summary>
	''' Uses the same reload rules, keyed on _CodUsuarioCopiaFisica against the cached user's
	''' CodUsuario; MarcaCopiaFisica reads it to name who already sent the copy.
	''' </summary>
	Public ReadOnly Property UsuarioCopiaFisica() As BOUsuario
		Get
			Dim bCarrega As Boolean = False
			If _refCodUsuarioCopiaFisica Is Nothing Then
				_refCodUsuarioCopiaFisica = New BOUsuario
				_refCodUsuarioCopiaFisica.CurrentDB = _DefaultDB
				bCarrega = True
			End If

			If bCarrega = False And _CodUsuarioCopiaFisica.HasValue = False Then
				bCarrega = True
			End If

			If bCarrega = False And _refCodUsuarioCopiaFisica.CodUsuario.HasValue = False Then
				bCarrega = True
			End If

			If bCarrega = False Then
				If _refCodUsuarioCopiaFisica.CodUsuario.Value <> _CodUsuarioCopiaFisica.Value Then
					bCarrega = True
				End If
			End If

			If bCarrega Then
				If _CodUsuarioCopiaFisica.HasValue = False Then
					_refCodUsuarioCopiaFisica = New BOUsuario
					_refCodUsuarioCopiaFisica.CurrentDB = _DefaultDB
				Else
					_refCodUsuarioCopiaFisica.CurrentDB = _DefaultDB
					_refCodUsuarioCopiaFisica.Carrega(_CodUsuarioCopiaFisica.Value)
				End If
			End If

			Return _refCodUsuarioCopiaFisica
		End Get
	End Property

	Public Property CodUsuarioEmail() As System.Nullable(Of Integer)
		Get
			Return _CodUsuarioEmail
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))
			_CodUsuarioEmail = Value
		End Set
	End Property

	''' <summary>
	''' Uses the same reload rules, keyed on _CodUsuarioEmail against the cached user's CodUsuario;
	''' MarcaEmail reads it to name who already sent the email.
	''' </summary>
	Public ReadOnly Property UsuarioEmail() As BOUsuario
		Get
			Dim bCarrega As Boolean = False
			If _refCodUsuarioEmail Is Nothing Then
				_refCodUsuarioEmail = New BOUsuario
				_refCodUsuarioEmail.CurrentDB = _DefaultDB
				bCarrega = True
			End If

			If bCarrega = False And _CodUsuarioEmail.HasValue = False Then
				bCarrega = True
			End If

			If bCarrega = False And _refCodUsuarioEmail.CodUsuario.HasValue = False Then
				bCarrega = True
			End If

			If bCarrega = False Then
				If _refCodUsuarioEmail.CodUsuario.Value <> _CodUsuarioEmail.Value Then
					bCarrega = True
				End If
			End If

			If bCarrega Then
				If _CodUsuarioEmail.HasValue = False Then
					_refCodUsuarioEmail = New BOUsuario
					_refCodUsuarioEmail.CurrentDB = _DefaultDB
				Else
					_refCodUsuarioEmail.CurrentDB = _DefaultDB
					_refCodUsuarioEmail.Carrega(_CodUsuarioEmail.Value)
				End If
			End If

			Return _refCodUsuarioEmail
		End Get
	End Property

	Public Property DatahoraCopiaFisica() As System.Nullable(Of Date)
		Get
			Return _DatahoraCopiaFisica
		End Get
		Set(ByVal Value As System.Nullable(Of Date))
			_DatahoraCopiaFisica = Value
		End Set
	End Property

	Public Property DatahoraDownload() As System.Nullable(Of Date)
		Get
			Return _DatahoraDownload
		End Get
		Set(ByVal Value As System.Nullable(Of Date))
			_DatahoraDownload = Value
		End Set
	End Property

	Public Property DatahoraEmail() As System.Nullable(Of Date)
		Get
			Return _DatahoraEmail
		End Get
		Set(ByVal Value As System.Nullable(Of Date))
			_DatahoraEmail = Value
		End Set
	End Property

	Public Property DatahoraSolicitacao() As System.Nullable(Of Date)
		Get
			Return _DatahoraSolicitacao
		End Get
		Set(ByVal Value As System.Nullable(Of Date))
			_DatahoraSolicitacao = Value
		End Set
	End Property

	Public Property DestinatarioEmail() As String
		Get
			Return _DestinatarioEmail
		End Get
		Set(ByVal value As String)
			' A 500-character value is accepted and a 501-character value throws; the same
			' inclusive rule applies to the other text setters, with their own limits.
			If value.Length > 500 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmImpressoesBoletinsColDESTINATARIO_EMAIL"), "500", value))
			End If
			_DestinatarioEmail = value
		End Set
	End Property

	Public Property DestinatarioEndereco() As String
		Get
			Return _DestinatarioEndereco
		End Get
		Set(ByVal value As String)
			If value.Length > 500 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmImpressoesBoletinsColDESTINATARIO_ENDERECO"), "500", value))
			End If
			_DestinatarioEndereco = value
		End Set
	End Property

	Public Property Documento() As String
		Get
			Return _Documento
		End Get
		Set(ByVal value As String)
			' Documento accepts up to 20 characters; Salva also rejects it when empty.
			If value.Length > 20 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmImpressoesBoletinsColDOCUMENTO"), "20", value))
			End If
			_Documento = value
		End Set
	End Property

	Public Property MensagemEmail() As String
		Get
			Return _MensagemEmail
		End Get
		Set(ByVal value As String)
			If value.Length > 500 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmImpressoesBoletinsColMENSAGEM_EMAIL"), "500", value))
			End If
			_MensagemEmail = value
		End Set
	End Property

	Public Property Responsavel() As String
		Get
			Return _Responsavel
		End Get
		Set(ByVal value As String)
			' Responsavel accepts up to 100 characters; Salva also rejects it when empty.
			If value.Length > 100 Then
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmImpressoesBoletinsColRESPONSAVEL"), "100", value))
			End If
			_Responsavel = value
		End Set
	End Property

	Public Property SolicitacaoCopiaFisica() As System.Nullable(Of Boolean)
		Get
			Return _SolicitacaoCopiaFisica
		End Get
		Set(ByVal Value As System.Nullable(Of Boolean))
			_SolicitacaoCopiaFisica = Value
		End Set
	End Property

	Public Property SolicitacaoDownload() As System.Nullable(Of Boolean)
		Get
			Return _SolicitacaoDownload
		End Get
		Set(ByVal Value As System.Nullable(Of Boolean))
			_SolicitacaoDownload = Value
		End Set
	End Property

	Public Property SolicitacaoEmail() As System.Nullable(Of Boolean)
		Get
			Return _SolicitacaoEmail
		End Get
		Set(ByVal Value As System.Nullable(Of Boolean))
			_SolicitacaoEmail = Value
		End Set
	End Property

	Public Property TipoPessoa() As System.Nullable(Of Integer)
		Get
			Return _TipoPessoa
		End Get
		Set(ByVal Value As System.Nullable(Of Integer))
			_TipoPessoa = Value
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

#Region "Methodos"
	Public SaveAs As Boolean = False

	''' <summary>
	''' Resets every data field and cached related object, but keeps _DefaultDB and SaveAs; text
	''' fields become String.Empty rather than Nothing, so Salva's empty-text checks treat them as
	''' unfilled.
	''' </summary>
	Protected Sub ZeraObjeto()
		_Assinatura = Nothing
		_CodCliente = String.Empty
		_CodEquipeSolicitacao = Nothing
		_refCodEquipeSolicitacao = Nothing
		_CodImpressaoBoletim = Nothing
		_CodPaciente = Nothing
		_refCodPaciente = Nothing
		_CodUsuarioCopiaFisica = Nothing
		_refCodUsuarioCopiaFisica = Nothing
		_CodUsuarioEmail = Nothing
		_refCodUsuarioEmail = Nothing
		_DatahoraCopiaFisica = Nothing
		_DatahoraDownload = Nothing
		_DatahoraEmail = Nothing
		_DatahoraSolicitacao = Nothing
		_DestinatarioEmail = String.Empty
		_DestinatarioEndereco = String.Empty
		_Documento = String.Empty
		_MensagemEmail = String.Empty
		_Responsavel = String.Empty
		_SolicitacaoCopiaFisica = Nothing
		_SolicitacaoDownload = Nothing
		_SolicitacaoEmail = Nothing
		_TipoPessoa = Nothing
		_Tstamp = Nothing
	End Sub

	' <summary>
	' Carrega um BOImpressaoBoletim com os dados da chave informada
	' </summary>
	' <param name="CodImpressaoBoletim">Chavi de impressões de boletins.</param>
	' <returns>O registro carregado.</returns>
	Protected Shared Function CarregaQQDatabase(ByVal CodImpressaoBoletim As Integer) As BOImpressaoBoletim
		' A new instance starts on Producao, so the first attempt searches Producao and the second
		' searches DataWarehouse.
		Dim BOImp As EVTADOR.BOImpressaoBoletim = New EVTADOR.BOImpressaoBoletim
		If BOImp.Carrega(CodImpressaoBoletim) = False Then
			' On success the returned object keeps DataWarehouse as CurrentDB, and the related
			' objects it later loads inherit that database.
			BOImp.CurrentDB = EVTADOR.eDatabases.DataWarehouse
			If BOImp.Carrega(CodImpressaoBoletim) = False Then
				' Thrown only when neither database returns the record.
				Throw New ApplicationException("Registro de impressão não encontrado!")
			End If
		End If
		Return BOImp
	End Function

	''' <summary>
	''' Records the physical-copy delivery once. codImpressaoBoletim must have a value, or .Value
	''' throws before any load, and the record must already pass every Salva check, because it is
	''' saved again.
	''' </summary>
	Public Shared Sub MarcaCopiaFisica(ByVal codImpressaoBoletim As System.Nullable(Of Integer), ByVal codUsuario As System.Nullable(Of Integer), ByVal dataHoraAtual As Date)
		Try
			Dim BOImp As EVTADOR.BOImpressaoBoletim = CarregaQQDatabase(codImpressaoBoletim.Value)

			' An existing timestamp blocks a second marking; the message names the earlier sender
			' and the date and time of that delivery.
			If BOImp.DatahoraCopiaFisica.HasValue = True Then
				Dim que As String
				' Shows the linked person's name when the user has one, and otherwise shows the
				' user's login.
				If BOImp.UsuarioCopiaFisica.CodPessoa.HasValue Then
					que = BOImp.UsuarioCopiaFisica.Pessoa.Nome
				Else
					que = BOImp.UsuarioCopiaFisica.Login
				End If
				Throw New ApplicationException(String.Format("A cópia física já foi enviada por {0} em {1} {2}.", que, BOImp.DatahoraCopiaFisica.Value.ToShortDateString, BOImp.DatahoraCopiaFisica.Value.ToShortTimeString))
			End If

			' Only the user and the time change; every other field keeps its loaded value when
			' Salva runs.
			BOImp.CodUsuarioCopiaFisica = codUsuario
			BOImp.DatahoraCopiaFisica = dataHoraAtual
			BOImp.Salva()

		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Works like MarcaCopiaFisica, but checks and stamps the email delivery fields instead; a
	''' second call on the same record throws the "already sent" message.
	''' </summary>
	Public Shared Sub MarcaEmail(ByVal codImpressaoBoletim As System.Nullable(Of Integer), ByVal codUsuario As System.Nullable(Of Integer), ByVal dataHoraAtual As Date)
		Try
			Dim BOImp As EVTADOR.BOImpressaoBoletim = CarregaQQDatabase(codImpressaoBoletim.Value)

			If BOImp.DatahoraEmail.HasValue = True Then
				Dim que As String
				If BOImp.UsuarioEmail.CodPessoa.HasValue Then
					que = BOImp.UsuarioEmail.Pessoa.Nome
				Else
					que = BOImp.UsuarioEmail.Login
				End If
				Throw New ApplicationException(String.Format("O email já foi enviado por {0} em {1} {2}.", que, BOImp.DatahoraEmail.Value.ToShortDateString, BOImp.DatahoraEmail.Value.ToShortTimeString))
			End If

			BOImp.CodUsuarioEmail = codUsuario
			BOImp.DatahoraEmail = dataHoraAtual
			BOImp.Salva()

		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' The result of the data-layer load becomes the return value; the cached related objects are
	''' then dropped so none from an earlier record survive, and the next read of each one rebuilds
	''' it from the newly loaded codes.
	''' </summary>
	Public Function Carrega(ByVal CodImpressaoBoletim As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
		Carrega = DBImpressaoBoletim.Carrega(Me, CodImpressaoBoletim, Trans)
		_refCodEquipeSolicitacao = Nothing
		_refCodPaciente = Nothing
		_refCodUsuarioCopiaFisica = Nothing
		_refCodUsuarioEmail = Nothing
	End Function


	''' <summary>
	''' Loads by patient code through the data layer and converts its result with CBool; unlike
	''' Carrega, it leaves the cached related objects in place.
	''' </summary>
	Public Function CarregaAK1(ByVal CodPaciente As System.Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean
		CarregaAK1 = CBool(DBImpressaoBoletim.CarregaAK1(Me, CodPaciente, Trans))
	End Function


	''' <summary>
	'''	Carrega uma coleção de objetos BOImpressaoBoletim passados como parâmetro
	''' de acordo com um filtro [Obsoleto], usar CarregaArray
	''' </summary>
	''' <param name="Filtro">Objeto Filtro contendo as possíveis condições para filtragem dos dados a serem carregados</param>
	'''	<param name="nMaxReg">Número máximo de registros a serem retornados. Se este parâmetro for omitido
	''' então todos os registros serão retornados</param>
	'''	<param name="Trans">Usado internamente para participar de uma transação iniciada por um objeto de negócio</param>
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroImpressaoBoletim, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		' Passes Nothing as the exception list, so it behaves as CarregaListaAK1Excecao with no
		' exclusions.
		DBImpressaoBoletim.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
	End Sub

	''' <summary>
	''' Fills oList through the data layer using Filtro, oExceptionList, the nMaxReg limit, the
	''' transaction and the chosen database.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroImpressaoBoletim, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
		DBImpressaoBoletim.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
	End Sub

	Public Shared Function CarregaArray(ByVal Filtro As FiltroImpressaoBoletim, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOImpressaoBoletim()
		' Returns the array built by the data layer for the filter; nMaxReg defaults to 0.
		CarregaArray = DBImpressaoBoletim.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
	End Function

	''' <summary>
	''' Checks required fields in a fixed order and throws on the first one missing, so nothing
	''' reaches the data layer until every listed field is filled.
	''' </summary>
	Public Sub Salva(Optional ByVal Trans As Object = Nothing)
		' Verifica se campos obrigatórios foram preenchidos
		If _Assinatura Is Nothing Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmImpressoesBoletinsColASSINATURA")))
		End If
		If _CodPaciente.HasValue = False Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmImpressoesBoletinsColCOD_PACIENTE")))
		End If
		If _DatahoraSolicitacao.HasValue = False Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmImpressoesBoletinsColDATAHORA_SOLICITACAO")))
		End If
		' With VB's = operator a Nothing string equals String.Empty, so both an unset and an empty
		' Documento or Responsavel fail here.
		If _Documento = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmImpressoesBoletinsColDOCUMENTO")))
		End If
		If _Responsavel = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmImpressoesBoletinsColRESPONSAVEL")))
		End If
		If _SolicitacaoCopiaFisica.HasValue = False Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmImpressoesBoletinsColSOLICITACAO_COPIA_FISICA")))
		End If
		If _SolicitacaoDownload.HasValue = False Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmImpressoesBoletinsColSOLICITACAO_DOWNLOAD")))
		End If
		If _SolicitacaoEmail.HasValue = False Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmImpressoesBoletinsColSOLICITACAO_EMAIL")))
		End If
		If _TipoPessoa.HasValue = False Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmImpressoesBoletinsColTIPO_PESSOA")))
		End If

		' The optional transaction object is passed through unchanged to the data layer.
		DBImpressaoBoletim.Salva(Me, Trans)
	End Sub

	''' <summary>
	''' Allows removal only for a record that carries both a key and a timestamp; a newly
	''' constructed instance fails both checks.
	''' </summary>
	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Verifica se o objeto já foi salvo
		If _CodImpressaoBoletim.HasValue = False Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabIMPRESSOES_BOLETINSSingular").ToLower))
		End If
		' A missing timestamp raises the same "not yet saved" message as a missing key.
		If _Tstamp.HasValue = False Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabIMPRESSOES_BOLETINSSingular").ToLower))
		End If

		' Validation has passed here, so the instance and the optional transaction go to the data
		' layer.
		DBImpressaoBoletim.Remove(Me, Trans)
	End Sub
#End Region
End Class
