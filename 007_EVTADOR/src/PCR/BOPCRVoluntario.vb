' Holds one volunteer record (name, birth date, mobile area code and number, council data, active
' flag and stamp), whose setters reject malformed values, and passes loading, listing, saving and
' removal to DBPCRVoluntario. Saving, key generation and device registration also change
' BOPCRDispositivo rows inside a single database transaction. Deactivating a volunteer unregisters
' their open devices. NovaChave unregisters registered devices and gives a fresh unique key to an
' orphan or new device row. RegistraDispositivo binds an installation to the device row found by
' that key. Salva opens its own transaction only when none is passed, while NovaChave and
' RegistraDispositivo always open and end their own.
Imports TeldeRex

Namespace PCR
''' --------------------------------------------------------------------------------
''' <summary>
'''   Classe de interface com o DB da VIEW VIEW_PCRVoluntario
'''   
'''   Chaves de pesquisa:
'''   Chave primária, Não possui.
'''   AK1: Slow - NUnica - Nome (AK-NONULL: DataNascimento (Desc))
''' </summary>
''' --------------------------------------------------------------------------------
Public Class BOPCRVoluntario

#Region "Atributos de DB"

    ''' <summary>
    ''' Nothing means not filled in; Salva refuses to save while this has no value.
    ''' </summary>
    Protected Friend _Ativo As Boolean?

    Protected Friend _CelularDDD As String

    Protected Friend _CelularNumero As String

    ''' <summary>
    ''' Key used by Carrega and by every device filter in this class; Remove requires it to have a
    ''' value.
    ''' </summary>
    Protected Friend _CodPCRVoluntario As Integer?

    Protected Friend _Conselho As String

    Protected Friend _DataNascimento As Date?

    Protected Friend _Email As String

    Protected Friend _Nome As String

    Protected Friend _NumeroConselho As String

    Protected Friend _Tstamp As Integer?

#End Region

#Region "Propriedades"

	Public Property Ativo As Boolean?
		Get
			Return Me._Ativo
		End Get
		Set(value As Boolean?)
			Me._Ativo = value
		End Set
	End Property

	Public Property CelularDDD As String
		Get
			Return Me._CelularDDD
		End Get
		Set
			' An empty or Nothing value skips validation and is stored as is; otherwise the value
			' must be exactly 2 characters long and equal to what BOMisc.SomenteDigitos returns
			' for it.
			If Not String.IsNullOrEmpty(Value) Then
				If (Value.Length <> 2) OrElse (BOMisc.SomenteDigitos(Value) <> Value) Then
					Throw New System.ApplicationException(String.Format("DDD de Celular só pode aceitar valores com 2 caracteres numéricos. O valor '{0}' não é válido.", Value))
				End If
			End If

			Me._CelularDDD = Value
		End Set
	End Property

	Public Property CelularNumero As String
		Get
			Return Me._CelularNumero
		End Get
		Set
			' Same rule as the area code but with 9 characters, so an 8-character value such as
			' "12345678" fails on length alone.
			If Not String.IsNullOrEmpty(Value) Then
				If (Value.Length <> 9) OrElse (BOMisc.SomenteDigitos(Value) <> Value) Then
					Throw New System.ApplicationException(String.Format("Número de Celular só pode aceitar valores com 9 caracteres numéricos. O valor '{0}' não é válido.", Value))
				End If
			End If

			Me._CelularNumero = Value
		End Set
	End Property

	Public Property CodPCRVoluntario As Integer?
		Get
			Return Me._CodPCRVoluntario
		End Get
		Set(value As Integer?)
			Me._CodPCRVoluntario = value
		End Set
	End Property

	Public Property Conselho As String
		Get
			Return Me._Conselho
		End Get
		Set
			' Length is read without a Nothing check, so callers must assign a string here; 30
			' characters pass and 31 throw.
			If (Value.Length > 30) Then
				Throw New System.ApplicationException(String.Format("Conselho só pode aceitar valores de até 30 caracteres. O valor '{0}' não é válido.", Value))
			End If

			Me._Conselho = Value
		End Set
	End Property

	Public Property DataNascimento As Date?
		Get
			Return Me._DataNascimento
		End Get
		Set(value As Date?)
			Me._DataNascimento = value
		End Set
	End Property

	Public Property Email As String
		Get
			Return Me._Email
		End Get
		Set
			' Nothing is accepted; only strings longer than 100 characters are rejected.
			If (Value IsNot Nothing AndAlso Value.Length > 100) Then
				Throw New System.ApplicationException(String.Format("Email só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", Value))
			End If

			Me._Email = Value
		End Set
	End Property

	Public Property Nome As String
		Get
			Return Me._Nome
		End Get
		Set
			' As with Conselho, the value must be a string; the limit is 100 characters.
			If (Value.Length > 100) Then
				Throw New System.ApplicationException(String.Format("Nome só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", Value))
			End If

			Me._Nome = Value
		End Set
	End Property

	Public Property NumeroConselho As String
		Get
			Return Me._NumeroConselho
		End Get
		Set
			' Nothing is accepted here, unlike Conselho, which this otherwise mirrors.
			If (Value IsNot Nothing AndAlso Value.Length > 30) Then
				Throw New System.ApplicationException(String.Format("Número do Conselho só pode aceitar valores de até 30 caracteres. O valor '{0}' não é válido.", Value))
			End If

			Me._NumeroConselho = Value
		End Set
	End Property

	Public Property Tstamp As Integer?
		Get
			Return Me._Tstamp
		End Get
		Set(value As Integer?)
			Me._Tstamp = value
		End Set
	End Property

#End Region

#Region "Carrega/Salva"

	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Inicializa os atributos do objeto com valores nulos.
	''' </summary>
	''' --------------------------------------------------------------------------------
	Protected Sub ZeraObjeto()
		' Strings are reset to String.Empty rather than Nothing, and Salva's IsNullOrWhiteSpace
		' checks treat that as missing, so a reset object cannot be saved until its required
		' fields are filled.
		Me._Ativo = Nothing
		Me._CelularDDD = String.Empty
		Me._CelularNumero = String.Empty
		Me._CodPCRVoluntario = Nothing
		Me._Conselho = String.Empty
		Me._DataNascimento = Nothing
		Me._Email = String.Empty
		Me._Nome = String.Empty
		Me._NumeroConselho = String.Empty
		Me._Tstamp = Nothing
	End Sub

	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Carrega o objeto.
	''' </summary>
	''' 
	''' <Param name="Trans">Transação (optional).</Param>
	''' 
	''' <returns>Carrega(Boolean)</returns>
	''' 
	''' --------------------------------------------------------------------------------
	Public Function Carrega(ByVal CodPCRVoluntario As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' The Boolean comes straight from DBPCRVoluntario.Carrega; NovaChave and
        ' RegistraDispositivo treat False as volunteer not found.
        Return DBPCRVoluntario.Carrega(Me, CodPCRVoluntario, Trans)
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''   Carrega Através da Chave AK1
    ''' </summary>
    ''' <Param name="Trans">Transação (optional).</Param>
    ''' <returns>CarregaAK1(Boolean)</returns>
    ''' --------------------------------------------------------------------------------
    Public Function CarregaAK1(ByVal Nome As String, ByVal DataNascimento As Date, Optional ByVal Trans As Object = Nothing) As Boolean
        ' Loads by the alternate key, name plus birth date, instead of the numeric code.
        Return DBPCRVoluntario.CarregaAK1(Me, Nome, DataNascimento, Trans)
	End Function

	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Carrega lista de objetos segundo uma condição e com tamanho máximo definido.
	''' </summary>
	''' <param name="oList">Lista de objetos a ser carregada.</param>
	''' <param name="Filtro">Objeto Filtro.</param>
	''' <param name="nMaxReg">Número máximo de registros (Optional. Default = todos).</param>
	''' <param name="Trans">Transação (optional).</param>
	''' --------------------------------------------------------------------------------
	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroPCRVoluntario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
		' Passes Nothing for the third argument and always targets eDatabases.Producao; nMaxReg 0
		' means no limit.
		DBPCRVoluntario.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, eDatabases.Producao)
	End Sub

	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Carrega lista de objetos segundo uma condição e com tamanho máximo definido.
	''' </summary>
	''' <param name="Filtro">Objeto Filtro.</param>
	''' <param name="nMaxReg">Número máximo de registros (Optional. Default = todos).</param>
	''' <param name="Trans">Transação (optional).</param>
	''' --------------------------------------------------------------------------------
	Public Shared Function CarregaList(ByVal Filtro As FiltroPCRVoluntario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As List(Of BOPCRVoluntario)
		Return DBPCRVoluntario.CarregaList(Filtro, nMaxReg, Trans)
	End Function

	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Carrega lista de objetos segundo uma condição e com tamanho máximo definido.
	''' </summary>
	''' <param name="Filtro">Objeto Filtro.</param>
	''' <param name="nMaxReg">Número máximo de registros (Optional. Default = todos).</param>
	''' <param name="Trans">Transação (optional).</param>
	''' --------------------------------------------------------------------------------
	Public Shared Function CarregaArray(ByVal Filtro As FiltroPCRVoluntario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOPCRVoluntario()
		' Same query as CarregaList, copied into an array.
		Return DBPCRVoluntario.CarregaList(Filtro, nMaxReg, Trans).ToArray()
	End Function

	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Salva o objeto.
	''' </summary>
	''' 
	''' <Param name="Trans">Transação (optional).</Param>
	''' 
	''' <returns>Lista com os códigos dos dispositivos desregistrados.</returns>
	''' 
    ''' --------------------------------------------------------------------------------
    Public Function Salva(Optional ByVal Trans As Object = Nothing) As List(Of Integer)
		' The transaction belongs to whoever created it: a caller-supplied one is never committed
		' or rolled back here.
		Dim TransacaoInterna = (Trans Is Nothing)

		Try
			If TransacaoInterna Then Trans = DBControl.CriaTransacao(eDatabases.Producao)

			' Checks run after the transaction opens, so a missing field goes through the Catch,
			' rolls back an internal transaction and rethrows. Email and NumeroConselho are not
			' required.
			If String.IsNullOrWhiteSpace(_Nome) Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmPCRVoluntarioColNome")))
			If Not _DataNascimento.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmPCRVoluntarioColDataNascimento")))
			If String.IsNullOrWhiteSpace(_CelularDDD) Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmPCRVoluntarioColCelularDDD")))
			If String.IsNullOrWhiteSpace(_CelularNumero) Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmPCRVoluntarioColCelularNumero")))
			If String.IsNullOrWhiteSpace(_Conselho) Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmPCRVoluntarioColConselho")))
			If Not _Ativo.HasValue Then Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmPCRVoluntarioColAtivo")))

			' The record is written before devices are unregistered, so both changes commit or
			' fail together.
			DBPCRVoluntario.Salva(Me, Trans)

			Dim lstDispositivos As New List(Of Integer)

			' Only an inactive volunteer loses devices: each device with no unregistration date is
			' unregistered and its code returned. An active volunteer gets an empty list. For
			' example, deactivating a volunteer with open devices 5 and 8 returns {5, 8}.
			If Not Ativo.GetValueOrDefault(False) Then
				For Each dispositivo In BOPCRDispositivo.CarregaList(New FiltroPCRDispositivo With {.CodPCRVoluntario = CodPCRVoluntario, .DataDesregistroNull = True}, 0, Trans)
					dispositivo.Desregistra(Trans)
					lstDispositivos.Add(dispositivo.CodPCRDispositivo.Value)
				Next
			End If

			If TransacaoInterna Then DBControl.FinalizaTransacao(Trans, True)

			Return lstDispositivos
		Catch ex As Exception
			' The bare Throw keeps the original exception and stack trace for the caller.
			If TransacaoInterna Then DBControl.FinalizaTransacao(Trans, False)

			Throw
		End Try
	End Function

	Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Both code and stamp must have values before the delete is passed to DBPCRVoluntario.
		If Not _CodPCRVoluntario.HasValue OrElse Not _Tstamp.HasValue Then Throw New ApplicationException("Este voluntário ainda não foi salvo no banco de dados para poder ser removido.")
		DBPCRVoluntario.Remove(Me, Trans)
	End Sub

	''' <summary>
	''' Returns the codes of devices unregistered while a new registration key is issued.
	''' </summary>
	Public Function NovaChave() As List(Of Integer)
		Dim chave As String
		Dim oTransacao As Object = Nothing

		Try
            Dim lstDispositivosIDs As New List(Of Integer)

            chave = BOPCR.GeraChave()

            oTransacao = DBControl.CriaTransacao(eDatabases.Producao)

            ' The volunteer is reloaded inside the transaction, so the Ativo test uses the stored
            ' row rather than this object's current fields; a missing code or row throws, and the
            ' Catch wraps it.
            If Not CodPCRVoluntario.HasValue OrElse Not Carrega(CodPCRVoluntario.Value, oTransacao) Then Throw New ApplicationException("Voluntário não encontrado!")
            If Not Ativo.GetValueOrDefault(False) Then Throw New ApplicationException("Voluntário inativo!")

            ' desregistra os dispositivos atualmente registrados
            For Each oDispositivo In BOPCRDispositivo.CarregaList(New FiltroPCRDispositivo With {.CodPCRVoluntario = CodPCRVoluntario, .DataDesregistroNull = True, .DataRegistroNull = False}, 0, oTransacao)
                ' Only rows that were registered and are still open are unregistered here, and
                ' their codes make up the result.
                oDispositivo.Desregistra(oTransacao)
                lstDispositivosIDs.Add(oDispositivo.CodPCRDispositivo.Value)
            Next
            ' agora tenta reaproveitar o ultimo orfao
            Dim oPCRDispositivoAssociacao As BOPCRDispositivo = BOPCRDispositivo.CarregaList(New FiltroPCRDispositivo With {.CodPCRVoluntario = CodPCRVoluntario, .DataDesregistroNull = True, .DataRegistroNull = True}, 0, oTransacao).FirstOrDefault
            ' caso nao tenha sido encontrado previamente um dispositivo orfao, cria um
            If (oPCRDispositivoAssociacao Is Nothing) Then
                ' An orphan is a row with neither registration nor unregistration date; the first
                ' one found is reused, and only when none exists is a new row built with just the
                ' volunteer code.
                oPCRDispositivoAssociacao = New BOPCRDispositivo With {.CodPCRVoluntarion = CodPCRVoluntario}
            End If
            ' Records when the key was issued, using BOMisc.DataHoraAtual.
            oPCRDispositivoAssociacao.DataChave = BOMisc.DataHoraAtual(Nothing, Nothing)
            ' Keys are regenerated until no device row of any state already holds the same key, so
            ' RegistraDispositivo can find exactly one row by key.
            Do
                chave = BOPCR.GeraChave()
            Loop While BOPCRDispositivo.CarregaList(New FiltroPCRDispositivo With {.Chave = chave}, 0, oTransacao).Count <> 0

            oPCRDispositivoAssociacao.Chave = chave
            ' Saved in the same transaction as the unregistrations, so the new key and the
            ' released devices commit or roll back together.
            oPCRDispositivoAssociacao.Salva(oTransacao)

            DBControl.FinalizaTransacao(oTransacao, True)

            Return lstDispositivosIDs
        Catch ex As Exception
			' Any failure, including the not-found and inactive checks, rolls back and is rethrown
			' wrapped, with the original as InnerException.
			DBControl.FinalizaTransacao(oTransacao, False)

			Throw New ApplicationException("Não foi possível gerar uma nova chave para o voluntário.", ex)
		End Try
	End Function

	''' <summary>
	''' Returns the loaded volunteer on success. Returns Nothing when no row matches the key, the
	''' volunteer row is missing, or the volunteer is inactive, and those cases still commit with
	''' nothing changed.
	''' </summary>
	Public Shared Function RegistraDispositivo(ByVal chave As String, ByVal instalacao As String, Optional ByVal registroMultiplo As Boolean = False) As BOPCRVoluntario
		Dim oTransacao As Object = Nothing

		Try
			Dim oPCRVoluntario As BOPCRVoluntario = Nothing

			oTransacao = DBControl.CriaTransacao(eDatabases.Producao)

			' só permite o registro de chave não usada (geralmente o primeiro cadastro)
			' apenas se o parâmetro registroMultiplo estiver desligado
			' permite que a o registro multiplo seja acionado gerando uma nova chave de registro pela intranet
			Dim filtroChave As New FiltroPCRDispositivo With {.Chave = chave}
			' With registroMultiplo off, only a row never registered matches, so a key works once.
			' With it on, an already registered key can move its row to another installation.
			If Not registroMultiplo Then
				filtroChave.DataRegistroNull = True
			End If
			Dim oPCRDispositivoAssociacao As BOPCRDispositivo = BOPCRDispositivo.CarregaList(filtroChave, 0, oTransacao).FirstOrDefault

			If Not oPCRDispositivoAssociacao Is Nothing Then
				oPCRVoluntario = New BOPCRVoluntario

				If oPCRVoluntario.Carrega(oPCRDispositivoAssociacao.CodPCRVoluntarion.Value, oTransacao) Then
					' Ativo is nullable, and in this If a Nothing value counts as False, so an
					' unset flag is treated as inactive.
					If oPCRVoluntario.Ativo Then
						' Every open row with this installation, for any volunteer, is
						' unregistered first. That leaves the installation tied only to the row
						' saved below, even if that row was one of those just unregistered.
						For Each item As BOPCRDispositivo In BOPCRDispositivo.CarregaArray(New FiltroPCRDispositivo With {.Instalacao = instalacao, .DataDesregistroNull = True}, 0, oTransacao)
							item.Desregistra(oTransacao)
						Next

						' Clearing DataDesregistro undoes the unregistration above when the target
						' row already held this installation.
						oPCRDispositivoAssociacao.DataRegistro = BOMisc.DataHoraAtual(Nothing, Nothing)
						oPCRDispositivoAssociacao.DataDesregistro = Nothing
						oPCRDispositivoAssociacao.Instalacao = instalacao

						oPCRDispositivoAssociacao.Salva(oTransacao)
					Else
						oPCRVoluntario = Nothing
					End If
				Else
					oPCRVoluntario = Nothing
				End If
			End If

			' Commits on the Nothing paths too; only an exception rolls back.
			DBControl.FinalizaTransacao(oTransacao, True)

			Return oPCRVoluntario
		Catch ex As Exception
			DBControl.FinalizaTransacao(oTransacao, False)

			' The original error is kept as InnerException under a generic message.
			Throw New ApplicationException("Não foi possível registrar o voluntário.", ex)
		End Try
	End Function

	Public Function ExisteDispositivoRegistrado() As Boolean
		' True when at least one device row for this volunteer has a registration date and no
		' unregistration date; no transaction is passed to the query.
		Return (BOPCRDispositivo.CarregaList(New FiltroPCRDispositivo With {.CodPCRVoluntario = CodPCRVoluntario, .DataRegistroNull = False, .DataDesregistroNull = True}, 0, Nothing).Count <> 0)
	End Function

#End Region
End Class
End Namespace
