' Hospital business object: it holds one hospital row as nullable fields, checks string lengths
' when they are set and required fields before saving, and hands loading, saving, removal, listing
' and GPS updates to DBHospital. The related neighbourhood, info and user objects are loaded on
' first access from their code fields, and loaded again whenever the code no longer matches the
' cached object. CurrentDB sets which database those related objects use. Through IGeo and
' IInfoGPS the hospital takes part in map logic: SetInfoGPS supplies the GPS data that
' GeoReferenciado, Dentro and Salva's georeference check rely on.
Imports TeldeRex

<System.Serializable()> Public Class BOHospital
	Implements BOBaseLocal, IGeo, IInfoGPS

	''' <summary>
	''' Database copied into every related object created or reloaded by the Bairro, InfoHospital
	''' and Usuario getters.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
 Protected Friend _CodBairro As Integer? 
	Protected Friend _refCodBairro As BOBairro
	Protected Friend _CodHospital As Integer? 
 Protected Friend _CodInfoHospital As Integer? 
	Protected Friend _refCodInfoHospital As BOInfoHospital
 Protected Friend _CodUsuario As Integer? 
	Protected Friend _refCodUsuario As BOUsuario
 Protected Friend _Contador As Integer? 
 Protected Friend _Emails As String 
 Protected Friend _Endereco As String 
 Protected Friend _HoraFim As Date? 
 Protected Friend _HoraInicio As Date? 
 Protected Friend _Leitos As Integer? 
 Protected Friend _Nome As String 
 Protected Friend _Numeral As String 
 Protected Friend _Referencia As String 
 Protected Friend _Sigla As String 
 Protected Friend _Telefone As String 
 Protected Friend _TipoHospital As Integer? 
 Protected Friend _Tstamp As Integer? 
 Protected Friend _VagasEmergencia As Integer? 
 Protected Friend _Ativo As Boolean? 
 Protected Friend _Cnes As String 
 ''' <summary>
 ''' Exposed only through DesabilitadoPorFaltaDeTurnos, and ZeraObjeto does not reset it.
 ''' </summary>
 Protected Friend _DesabilitadoPorFaltaDeTurnosOuPessoas As Boolean = False

''' <summary>
''' Source of the Telefone property. ZeraObjeto replaces it with an empty list.
''' </summary>
Public lTelefones As List(Of BOTelefone)
 
 Protected Friend SaveAs As Boolean = False

    ''' <summary>
    ''' Set only through SetInfoGPS and left untouched by ZeraObjeto. When it is Nothing, the
    ''' hospital counts as not georeferenced and Dentro returns False.
    ''' </summary>
    Protected Friend _InfoGPS As BOInfoGPS

    Public Property DesabilitadoPorFaltaDeTurnos As Boolean
        Get
            Return _DesabilitadoPorFaltaDeTurnosOuPessoas
        End Get
        Set(ByVal Value As Boolean)
            _DesabilitadoPorFaltaDeTurnosOuPessoas = Value
        End Set
    End Property

    Public Property CurrentDB() As eDatabases
		Get
			Return _DefaultDB
		End Get
		Set(ByVal Value As eDatabases)
			_DefaultDB = Value
		End Set
	End Property

    Public Property CodBairro() As Integer?
        Get
            Return _CodBairro
        End Get
        Set(ByVal Value As Integer?)
            _CodBairro = Value
        End Set
    End Property

    ''' <summary>
    ''' Lazy loading that checks the code. If _CodBairro is 5 and the cached object holds CodBairro
    ''' 3, the codes differ, so Carrega(5) reloads the same instance. If _CodBairro has no value, a
    ''' new empty BOBairro is returned.
    ''' </summary>
    Public ReadOnly Property Bairro() As BOBairro Implements IInfoGPS.Bairro
        Get
            Dim bNovo As Boolean = False

            If _refCodBairro Is Nothing Then
                _refCodBairro = New BOBairro
                _refCodBairro.CurrentDB = _DefaultDB
                bNovo = True
            End If

            ' `And` does not short-circuit, but each later check reads .Value only after the
            ' HasValue tests have left bNovo False.
            If Not bNovo And Not _CodBairro.HasValue Then bNovo = True
            If Not bNovo And Not _refCodBairro.CodBairro.HasValue Then bNovo = True

            If Not bNovo Then

                If _refCodBairro.CodBairro.Value <> _CodBairro.Value Then bNovo = True

            End If

            If bNovo Then
                ' A cleared code replaces the cached object with a blank one. It does not return
                ' stale data.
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

    Public Property CodHospital() As Integer? Implements IGeo.CodHospital
        Get
            Return _CodHospital
        End Get
        Set(ByVal Value As Integer?)
            _CodHospital = Value
        End Set
    End Property

    Public Property CodInfoHospital() As Integer?
        Get
            Return _CodInfoHospital
        End Get
        Set(ByVal Value As Integer?)
            _CodInfoHospital = Value
        End Set
    End Property

	''' <summary>
	''' Uses the same code-matching lazy load as Bairro, keyed on _CodInfoHospital, so changing
	''' CodInfoHospital makes the next read reload the object.
	''' </summary>
	Public ReadOnly Property InfoHospital() As BOInfoHospital
		Get
            Dim bNovo As Boolean = False

            If _refCodInfoHospital Is Nothing Then
                _refCodInfoHospital = New BOInfoHospital
                _refCodInfoHospital.CurrentDB = _DefaultDB
                bNovo = True
			End If 

            If Not bNovo And Not _CodInfoHospital.HasValue Then bNovo = True
            If Not bNovo And Not _refCodInfoHospital.CodInfoHospital.HasValue Then bNovo = True

            If Not bNovo Then

                If _refCodInfoHospital.CodInfoHospital.Value <> _CodInfoHospital.Value Then bNovo = True

            End If

            If bNovo Then
                If Not _CodInfoHospital.HasValue Then
                    _refCodInfoHospital = New BOInfoHospital
                    _refCodInfoHospital.CurrentDB = _DefaultDB
                Else
                    _refCodInfoHospital.CurrentDB = _DefaultDB
                    _refCodInfoHospital.Carrega(_CodInfoHospital.Value)
                End If
            End If
            
            Return _refCodInfoHospital
        End Get
	End Property

    Public Property CodUsuario() As Integer?
        Get
            Return _CodUsuario
        End Get
        Set(ByVal Value As Integer?)
            _CodUsuario = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same code-matching lazy load as Bairro, keyed on _CodUsuario. Salva relies on that
    ''' code for its one-hospital-per-user check.
    ''' </summary>
    Public ReadOnly Property Usuario() As BOUsuario
        Get
            Dim bNovo As Boolean = False

            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New BOUsuario
                _refCodUsuario.CurrentDB = _DefaultDB
                bNovo = True
            End If

            If Not bNovo And Not _CodUsuario.HasValue Then bNovo = True
            If Not bNovo And Not _refCodUsuario.CodUsuario.HasValue Then bNovo = True

            If Not bNovo Then

                If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then bNovo = True

            End If

            If bNovo Then
                If Not _CodUsuario.HasValue Then
                    _refCodUsuario = New BOUsuario
                    _refCodUsuario.CurrentDB = _DefaultDB
                Else
                    _refCodUsuario.CurrentDB = _DefaultDB
                    _refCodUsuario.Carrega(_CodUsuario.Value)
                End If
            End If

            Return _refCodUsuario
        End Get
    End Property

    Public Property Contador() As Integer?
        Get
            Return _Contador
        End Get
        Set(ByVal Value As Integer?)
            _Contador = Value
        End Set
    End Property

    Public Property Emails() As String
        Get
            Return _Emails
        End Get
        Set(ByVal Value As String)

            ' Limit is 1000 characters: 1000 is accepted and 1001 throws. The message fills a
            ' localized template with the field label, the limit and the rejected value.
            If Value.Length > 1000 Then

                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmHospitaisColEMAILS"), "1000", Value))

            End If

            _Emails = Value
        End Set
    End Property

    Public Property Endereco() As String Implements IInfoGPS.Endereco
        Get
            Return _Endereco
        End Get
        Set(ByVal Value As String)

            ' Endereco is capped at 100 characters. Salva also rejects it when it is empty.
            If Value.Length > 100 Then

                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmHospitaisColENDERECO"), "100", Value))

            End If

            _Endereco = Value
        End Set
    End Property

    Public Property HoraFim() As Date?
        Get
            Return _HoraFim
        End Get
        Set(ByVal Value As Date?)
            _HoraFim = Value
        End Set
    End Property

    Public Property HoraInicio() As Date?
        Get
            Return _HoraInicio
        End Get
        Set(ByVal Value As Date?)
            _HoraInicio = Value
        End Set
    End Property

    Public Property Leitos() As Integer?
        Get
            Return _Leitos
        End Get
        Set(ByVal Value As Integer?)
            _Leitos = Value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)

            ' Nome is capped at 60 characters. Salva also rejects it when it is empty.
            If Value.Length > 60 Then

                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmHospitaisColNOME"), "60", Value))

            End If

            _Nome = Value
        End Set
    End Property

    Public Property Numeral() As String Implements IInfoGPS.Numeral
        Get
            Return _Numeral
        End Get
        Set(ByVal Value As String)

            ' Numeral is capped at 10 characters. Salva requires it to be non-empty.
            If Value.Length > 10 Then

                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmHospitaisColNUMERAL"), "10", Value))

            End If

            _Numeral = Value
        End Set
    End Property

    Public Property Referencia() As String
        Get
            Return _Referencia
        End Get
        Set(ByVal Value As String)

            If Value.Length > 100 Then

                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmHospitaisColREFERENCIA"), "100", Value))

            End If

            _Referencia = Value
        End Set
    End Property

    Public Property Sigla() As String
        Get
            Return _Sigla
        End Get
        Set(ByVal Value As String)

            ' Sigla is capped at 10 characters. Salva does not check it.
            If Value.Length > 10 Then

                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmHospitaisColSIGLA"), "10", Value))

            End If

            _Sigla = Value
        End Set
    End Property

    ''' <summary>
    ''' Derived from lTelefones and never stored: the setter ignores what is assigned. The first
    ''' phone's DDD and Numero are joined with no separator, so DDD "11" with Numero "12345678"
    ''' gives "1112345678". With no phones the result is an empty string.
    ''' </summary>
    Public Property Telefone() As String
        Get
            If lTelefones IsNot Nothing AndAlso lTelefones.Count > 0 Then
                Return String.Format("{0}{1}", lTelefones.Item(0).DDD, lTelefones.Item(0).Numero)
            Else
                Return ""
            End If
        End Get
        Set
            'nop
        End Set
    End Property

    Public Property TipoHospital() As Integer?
        Get
            Return _TipoHospital
        End Get
        Set(ByVal Value As Integer?)
            _TipoHospital = Value
        End Set
    End Property

    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Integer?)
            _Tstamp = Value
        End Set
    End Property

    Public Property VagasEmergencia() As Integer?
        Get
            Return _VagasEmergencia
        End Get
        Set(ByVal Value As Integer?)
            _VagasEmergencia = Value
        End Set
    End Property

    Public Property Ativo() As Boolean?
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As Boolean?)
            _Ativo = Value
        End Set
    End Property

    Public Property Cnes() As String
        Get
            Return _Cnes
        End Get
        Set(ByVal Value As String)

            ' Cnes is capped at 7 characters. The error label comes from the frmEquipesCnes key,
            ' not from a frmHospitais key.
            If Value.Length > 7 Then

                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEquipesCnes"), "7", Value))

            End If

            _Cnes = Value
        End Set
    End Property

    Public ReadOnly Property InfoGPS() As BOInfoGPS
        Get
            Return _InfoGPS
        End Get
    End Property
    ''' <summary>
    ''' These three flags are constants that tell IGeo consumers which kind of geographic entity
    ''' this is.
    ''' </summary>
    Public ReadOnly Property EhHospital As Boolean Implements IGeo.EhHospital
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property EhBase As Boolean Implements IGeo.EhBase
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property EhRegiao As Boolean Implements IGeo.EhRegiao
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The generic IGeo key is the hospital code, so it is Nothing until the record is saved or
    ''' loaded.
    ''' </summary>
    Public ReadOnly Property Cod As Integer? Implements IGeo.Cod
        Get
            Return CodHospital
        End Get
    End Property
    Public ReadOnly Property GeoReferenciado As Boolean Implements IGeo.GeoReferenciado
        Get
            ' Requires both a GPS object and its Marcador. GPS data with no marker point does not
            ' count.
            Return InfoGPS IsNot Nothing AndAlso InfoGPS.Marcador IsNot Nothing
        End Get
    End Property
    ''' <summary>
    ''' One method implements both interfaces, so GPS data set through either one lands in the same
    ''' field.
    ''' </summary>
    Public Sub SetInfoGPS(info As BOInfoGPS) Implements IGeo.SetInfoGPS, IInfoGPS.SetInfoGPS
        _InfoGPS = info
    End Sub

    ''' <summary>
    ''' Clears the object to a blank state. Strings become String.Empty, not Nothing, so Salva's
    ''' empty-string checks catch them. Cached related objects are dropped and will reload on next
    ''' access. CurrentDB, _InfoGPS and the disabled flag are kept.
    ''' </summary>
    Protected Sub ZeraObjeto()

        _CodBairro = Nothing
        _refCodBairro = Nothing
        _CodHospital = Nothing
        _CodInfoHospital = Nothing
        _refCodInfoHospital = Nothing
        _CodUsuario = Nothing
        _refCodUsuario = Nothing
        _Contador = Nothing
        _Emails = String.Empty
        _Endereco = String.Empty
        _HoraFim = Nothing
        _HoraInicio = Nothing
        _Leitos = Nothing
        _Nome = String.Empty
        _Numeral = String.Empty
        _Referencia = String.Empty
        _Sigla = String.Empty
        _TipoHospital = Nothing
        _Tstamp = Nothing
        _VagasEmergencia = Nothing
        _Ativo = Nothing
        _Cnes = String.Empty

        lTelefones = New List(Of BOTelefone)

    End Sub

    Public Shared Function Valor2Texto(Cod As Integer) As String
        Return DBHospital.Valor2Texto(Cod)
    End Function

    ''' <summary>
    ''' Passing nMaxReg as 0 and Trans as Nothing forwards those defaults unchanged to DBHospital.
    ''' </summary>
    Public Shared Function CarregaArray(Filtro As FiltroHospital, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOHospital()

        Return DBHospital.CarregaArray(Filtro, nMaxReg, Trans)

    End Function

	''' <summary>
	''' Only the InfoGPS criterion of the incoming filter is carried into a new FiltroHospital. The
	''' returned BOHospital array is handed back as IInfoGPS().
	''' </summary>
	Public Shared Function CarregaArrayInfoGPS(Filtro As FiltroInfoGPS) As IInfoGPS()

		Return DBHospital.CarregaArray(New FiltroHospital With {.InfoGPS = Filtro.InfoGPS})

	End Function

    ''' <summary>
    ''' DBHospital fills this instance's fields. The three cached related objects are then cleared
    ''' so the next getter call reloads them to match the new codes. The data layer's success flag
    ''' is returned as is.
    ''' </summary>
    Public Function Carrega(CodHospital As Integer, Optional Trans As Object = Nothing) As Boolean


        Dim bRetorno As Boolean = DBHospital.Carrega(Me, CodHospital, Trans)

        _refCodBairro = Nothing

        _refCodInfoHospital = Nothing

        _refCodUsuario = Nothing

        Return bRetorno


    End Function

    ''' <summary>
    ''' Loads by the alternate key (name filter) and does not clear the cached references. The
    ''' related getters still reload when a loaded code differs from the cached object's code.
    ''' </summary>
    Public Function CarregaAK1(FiltroNome As String, Optional Trans As Object = Nothing) As Boolean


        Return DBHospital.CarregaAK1(Me, FiltroNome, Trans)


    End Function

    ''' <summary>
    ''' Same as CarregaListaAK1Excecao with no exception list, except that this method lets the
    ''' caller pick the database.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroHospital, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)

		DBHospital.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)


	End Sub


	''' <summary>
	''' Always queries the Producao database. There is no UseDB parameter here.
	''' </summary>
	Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroHospital, oExceptionList As Object, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing)

		DBHospital.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, eDatabases.Producao)


	End Sub

    Public Shared Sub CarregaListaRankingAK1(oList As Object, Filtro As FiltroHospital, nQuantidadeDestaque As Integer, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)

        DBHospital.CarregaListaRankingAK1(oList, Filtro, nQuantidadeDestaque, nMaxReg, Trans, UseDB)


    End Sub

    Public Shared Function CarregaDTRankingTipoSocorro(CodTS As Integer?, CodCid10 As Integer?, CodRegiao As Integer?, Filtro As FiltroHospital, Optional Nome As String = "", Optional Trans As Object = Nothing) As Object

        Return DBHospital.CarregaDTRankingTipoSocorro(CodTS, CodCid10, CodRegiao, Filtro, Nome, Trans)


    End Function

	''' <summary>
	''' Checks run in a fixed order and the first failure throws: Nome, TipoHospital, Endereco,
	''' Numeral, CodBairro, Ativo. Then comes the user uniqueness check, then GPS validity. Only
	''' after all of them does DBHospital persist the object.
	''' </summary>
	Public Sub Salva(Optional Trans As Object = Nothing) Implements IInfoGPS.Salva


        If _Nome = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHospitaisColNOME")))
		End If

 If Not _TipoHospital.HasValue Then
	Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHospitaisColTIPO_HOSPITAL")))
 End If

		If _Endereco = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHospitaisColENDERECO")))
		End If

		If _Numeral = String.Empty Then
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHospitaisColNUMERAL")))
		End If

 If Not _CodBairro.HasValue Then
	Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHospitaisColCOD_BAIRRO")))
 End If

 If Not _Ativo.HasValue Then
	Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmHospitaisColATIVO")))
 End If

        ' A user can be linked to one hospital only. If user 7 already belongs to hospital 3,
        ' saving hospital 3 passes, while saving hospital 4 or a new hospital (no CodHospital)
        ' throws. Only the first match returned is compared. The lookup runs inside the caller's
        ' transaction.
        If _CodUsuario.HasValue Then

            Dim lista() As BOHospital = BOHospital.CarregaArray(New FiltroHospital With {.CodUsuario = _CodUsuario}, , Trans)

            If lista.Length > 0 Then

                If Not _CodHospital.HasValue Then
                    Throw New ApplicationException($"Este usuário já está cadastrado para o hospital '{lista(0).Nome}'.")
                Else

                    If _CodHospital.Value <> lista(0).CodHospital.Value Then
                        Throw New ApplicationException($"Este usuário já está cadastrado para o hospital '{lista(0).Nome}'.")
                    End If

                End If

            End If

        End If

        ' GPS data is optional, but if it is present it must report itself as valid before saving.
        If _InfoGPS IsNot Nothing _
        AndAlso Not _InfoGPS.Valido Then
            Throw New ApplicationException(ML.Valor("WGeorreferenciaInvalida"))
        End If

        DBHospital.Salva(Me, Trans)

	End Sub

	''' <summary>
	''' Both the code and Tstamp must be present, which holds only for a record that has been loaded
	''' or saved. Otherwise the same "not yet saved" message is raised.
	''' </summary>
	Public Sub Remove(Optional Trans As Object = Nothing)

		If Not _CodHospital.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabHOSPITAISSingular").ToLower))
		End If

		If Not _Tstamp.HasValue Then
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabHOSPITAISSingular").ToLower))
		End If

		DBHospital.Remove(Me, Trans)

	End Sub

	''' <summary>
	''' Counts one use of the given hospital. The cached parameter decides whether the count is
	''' written at all.
	''' </summary>
	Public Shared Sub IncrementaUso(CodHospital As Integer, Optional Trans As Object = Nothing)
		Try
 Dim bVisualizar As Boolean? = BOParametro.CacheValorBit(eParametros.VisualizarPorPreferencia)
 ' When the parameter has no value or is false, no usage is counted at all; only a true
 ' value lets the increment through.
 If bVisualizar.GetValueOrDefault() Then
	DBHospital.IncrementaUso(CodHospital, Trans)
 End If
		Catch ex As Exception
			Throw ex
		End Try
	End Sub

    ''' <summary>
    ''' The update is written only when the geocoder returned no error text and a latitude.
    ''' Otherwise nothing happens and no error is raised. The radius is taken from the result
    ''' quality through Geocoder.Raio, and the data layer stores marker and radius by hospital code
    ''' without loading the object.
    ''' </summary>
    Public Shared Sub UpdateGPS(CodHospital As Integer, geocode As GeocoderResposta, Optional Trans As Object = Nothing)
        If String.IsNullOrWhiteSpace(geocode.Erro) And geocode.Latitude.HasValue Then
            Dim oInfoGPS As New BOInfoGPS

            oInfoGPS.Marcador = New BOGPSCoordenada(geocode.Latitude, geocode.Longitude)
            oInfoGPS.raio = Geocoder.Raio(geocode.Qualidade)

            DBHospital.UpdateGPS(CodHospital, oInfoGPS, Trans)
        End If

    End Sub

    ''' <summary>
    ''' Returns the query result as a DataTable, for callers that bind rows directly and do not use
    ''' business objects.
    ''' </summary>
    Public Shared Function CarregaDT(Filtro As FiltroHospital, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As DataTable

        Return DBHospital.CarregaDT(Filtro, nMaxReg, Trans, UseDB)

    End Function
    ''' <summary>
    ''' Display text is the name, so list and combo entries show Nome.
    ''' </summary>
    Public Overrides Function ToString() As String Implements BOBaseLocal.ToString
        Return Nome
    End Function

    ''' <summary>
    ''' Point-in-area testing is delegated to the GPS object. A hospital with no GPS data never
    ''' contains a point.
    ''' </summary>
    Public Function Dentro(ponto As BOGPSCoordenada) As Boolean Implements IGeo.Dentro
        If _InfoGPS IsNot Nothing Then
            Return _InfoGPS.Dentro(ponto)
        End If
        Return False
    End Function

#Disable Warning IDE1006 ' Estilos de Nomenclatura
    ''' <summary>
    ''' Loads the hospitals once into a temporary list box, then adds a separate new ListItem with
    ''' the same text and value to each target list. The two lists therefore never share item
    ''' instances. Both targets are late-bound and must expose Items.Add.
    ''' </summary>
    Public Shared Sub CarregaCombos(oListOrigem As Object, oListDestino As Object, Filtro As FiltroHospital, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
#Enable Warning IDE1006 ' Estilos de Nomenclatura

        Dim lista As New SyleNia.TListBox

        CarregaListaAK1(lista, Filtro, nMaxReg, Trans, UseDB)

		If lista.Items.Count > 0 Then
			For Each item As SyleNia.ListItem In lista.Items
				oListOrigem.Items.Add(New SyleNia.ListItem(item.Text, item.Value))
				oListDestino.Items.Add(New SyleNia.ListItem(item.Text, item.Value))
			Next
		End If

    End Sub

End Class
