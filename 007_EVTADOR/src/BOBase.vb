' Represents one base record as a business object that validates its fields, lazily resolves its
' neighbourhood and region objects, and hands all persistence to the shared DBBase methods. Field
' setters enforce maximum lengths. Salva enforces required fields and requires any attached
' georeference to be valid. Remove needs a stored key and Tstamp. The cached BOBairro and BORegiao
' are rebuilt when their codes no longer match CodBairro or CodRegiao, and Carrega clears them so
' the next read reloads. Through IGeo and IInfoGPS the object reports itself as a base, uses
' CodBase as its code and answers point-in-area queries through its InfoGPS.
Imports TeldeRex

Public Class BOBase
       Implements BOBaseLocal, IGeo, IInfoGPS

	''' <summary>
	''' Database this instance works against, defaulting to eDatabases.Producao; Bairro and Regiao
	''' copy it onto the BOBairro and BORegiao objects they build or load.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

	Protected Friend _CodBairro As Int32?
	Protected Friend _refCodBairro As BOBairro
	Protected Friend _CodBase As Int32?
	Protected Friend _CodRegiao As Int32?
	Protected Friend _refCodRegiao As BORegiao
	Protected Friend _Endereco As String
	Protected Friend _Nome As String
	Protected Friend _Numeral As String
	Protected Friend _Tstamp As Int32?
	''' <summary>
	''' Exposed as DesabilitadoPorFaltaDeTurnos; ZeraObjeto leaves it unchanged.
	''' </summary>
	Protected Friend _DesabilitadoPorFaltaDeTurnosOuPessoas As Boolean = False
	Public SaveAs As Boolean = False

       ''' <summary>
       ''' <para>Informação de Banco de Dados corrente desta instancia.</para>
       ''' </summary>
       Public Property CurrentDB() As eDatabases
           Get
               Return Me._DefaultDB
           End Get
           Set(value As eDatabases)
               Me._DefaultDB = value
           End Set
       End Property
       Public Property DesabilitadoPorFaltaDeTurnos() As Boolean
           Get
               Return _DesabilitadoPorFaltaDeTurnosOuPessoas
           End Get
           Set(ByVal value As Boolean)
               _DesabilitadoPorFaltaDeTurnosOuPessoas = value
           End Set
       End Property
       Public Property CodBairro() As Int32?
		Get
			Return Me._CodBairro
		End Get
		Set(ByVal value As Int32?)
			Me._CodBairro = value
		End Set
	End Property

       ''' <summary>
       ''' Lazily returns the neighbourhood for CodBairro and keeps the last BOBairro in
       ''' _refCodBairro. It reloads when nothing is cached, when the cached object has no code, or
       ''' when that code differs from CodBairro; for example, CodBairro 5 with a cached object for
       ''' 3 calls Carrega(5). When CodBairro is empty it returns a fresh, unloaded BOBairro
       ''' instead.
       ''' </summary>
       Public ReadOnly Property Bairro() As BOBairro Implements IInfoGPS.Bairro
           Get
               Dim Carrega As Boolean = False
               If Me._refCodBairro Is Nothing Then
                   Me._refCodBairro = New BOBairro()
                   Me._refCodBairro.CurrentDB = Me._DefaultDB
                   Carrega = True
               End If
               ' Once a cached object exists, an empty CodBairro forces the branch below that
               ' swaps in a blank BOBairro.
               If Not(Carrega) And Not(Me._CodBairro.HasValue) Then Carrega = True
               If Not(Carrega) And Not(Me._refCodBairro.CodBairro.HasValue) Then Carrega = True
               If Not(Carrega) Then
                   ' Reached only when both codes have values, so neither .Value read can throw.
                   If Me._refCodBairro.CodBairro.Value <> Me._CodBairro.Value Then Carrega = True
               End If
               If Carrega Then
                   If Not(Me._CodBairro.HasValue) Then
                       Me._refCodBairro = New BOBairro()
                       Me._refCodBairro.CurrentDB = Me._DefaultDB
                   Else
                       Me._refCodBairro.CurrentDB = Me._DefaultDB
                       ' CurrentDB is reapplied before loading so the load uses this instance's
                       ' database even if CurrentDB changed after the object was cached.
                       Me._refCodBairro.Carrega(Me._CodBairro.Value, Nothing)
                   End If
               End If
               Return Me._refCodBairro
           End Get
       End Property
       Public Property CodBase() As Int32?
		Get
			Return Me._CodBase
		End Get
		Set(ByVal value As Int32?)
			Me._CodBase = value
		End Set
	End Property

       Public Property CodRegiao() As Int32?
		Get
			Return Me._CodRegiao
		End Get
		Set(ByVal value As Int32?)
			Me._CodRegiao = value
		End Set
	End Property

       ''' <summary>
       ''' Uses the same lazy cache as Bairro, for CodRegiao and _refCodRegiao; BORegiao receives
       ''' the database through its Database property instead of CurrentDB.
       ''' </summary>
       Public ReadOnly Property Regiao() As BORegiao
           Get
               Dim Carrega As Boolean = False
               If Me._refCodRegiao Is Nothing Then
                   Me._refCodRegiao = New BORegiao()
                   Me._refCodRegiao.Database = Me._DefaultDB
                   Carrega = True
               End If
               If Not(Carrega) And Not(Me._CodRegiao.HasValue) Then Carrega = True
               If Not(Carrega) And Not(Me._refCodRegiao.CodRegiao.HasValue) Then Carrega = True
               If Not(Carrega) Then
                   If Me._refCodRegiao.CodRegiao.Value <> Me._CodRegiao.Value Then Carrega = True
               End If
               If Carrega Then
                   If Not(Me._CodRegiao.HasValue) Then
                       Me._refCodRegiao = New BORegiao()
                       Me._refCodRegiao.Database = Me._DefaultDB
                   Else
                       Me._refCodRegiao.Database = Me._DefaultDB
                       Me._refCodRegiao.Carrega(Me._CodRegiao.Value, Nothing)
                   End If
               End If
               Return Me._refCodRegiao
           End Get
       End Property
       Public Property Endereco() As String Implements IInfoGPS.Endereco
		Get
			Return Me._Endereco
		End Get
		Set(ByVal value As String)
			' The limit is 100 characters; a longer value throws a localized ApplicationException
			' carrying the field label, the limit and the rejected value. Nome and Numeral follow
			' the same pattern with limits of 60 and 10.
			If value.Length > 100 Then _
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmBasesColENDERECO"), "100", value))
			Me._Endereco = value
		End Set
	End Property

       Public Property Nome() As String
		Get
			Return Me._Nome
		End Get
		Set(ByVal value As String)
			If value.Length > 60 Then _
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmBasesColNOME"), "60", value))
			Me._Nome = value
		End Set
	End Property

       Public Property Numeral() As String Implements IInfoGPS.Numeral
		Get
			Return Me._Numeral
		End Get
		Set(ByVal value As String)
			If value.Length > 10 Then _
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmBasesColNUMERAL"), "10", value))
			Me._Numeral = value
		End Set
	End Property

       Public Property Tstamp() As Int32?
		Get
			Return Me._Tstamp
		End Get
		Set(ByVal value As Int32?)
			Me._Tstamp = value
		End Set
	End Property

	Protected Friend _InfoGPS As BOInfoGPS
       Public ReadOnly Property InfoGPS() As BOInfoGPS
		Get
			Return Me._InfoGPS
		End Get
	End Property
       ''' <summary>
       ''' IGeo type flags: this object always identifies as a base, never as a hospital or a
       ''' region.
       ''' </summary>
       Public ReadOnly Property EhHospital() As Boolean Implements IGeo.EhHospital
		Get
			Return False
		End Get
	End Property
       Public ReadOnly Property EhBase() As Boolean Implements IGeo.EhBase
		Get
			Return True
		End Get
	End Property
       Public ReadOnly Property EhRegiao() As Boolean Implements IGeo.EhRegiao
		Get
			Return False
		End Get
	End Property
	''' <summary>
	''' The IGeo code of a base is its CodBase.
	''' </summary>
	Public ReadOnly Property Cod() As Int32? Implements IGeo.Cod
		Get
			Return Me.CodBase
		End Get
	End Property
	''' <summary>
	''' A base has no hospital code: reads return Nothing and assigned values are discarded.
	''' </summary>
	Public Property CodHospital() As Int32? Implements IGeo.CodHospital
		Get
			Return Nothing
		End Get
		Set(value As Int32?)

		End Set
	End Property

	Public ReadOnly Property GeoReferenciado() As Boolean Implements IGeo.GeoReferenciado
		Get
			' True only when an InfoGPS is attached and it carries a Marcador; an InfoGPS without
			' a marker does not count.
			Return Not Me._InfoGPS Is Nothing AndAlso Not Me._InfoGPS.Marcador Is Nothing
		End Get
	End Property

	Protected Friend _Ativo As Boolean?
	Public Property Ativo() As Boolean?
		Get
			Return Me._Ativo
		End Get
		Set(value As Boolean?)
			Me._Ativo = value
		End Set
	End Property
	''' <summary>
	''' Replaces the GPS info by reference for both interfaces; nothing here checks it, and Salva
	''' validates it later.
	''' </summary>
	Public Sub SetInfoGPS(ByVal info As BOInfoGPS) Implements IInfoGPS.SetInfoGPS, IGeo.SetInfoGPS
		Me._InfoGPS = info
	End Sub
       Public Overrides Function ToString() As String Implements BOBaseLocal.ToString
		Return Me.Nome
	End Function
	''' <summary>
	''' Resets the record fields. Strings become String.Empty rather than Nothing, so Salva's empty
	''' checks report them as missing. _DefaultDB and the disable flag keep their values.
	''' </summary>
	Protected Sub ZeraObjeto()
		Me._CodBairro = Nothing
		Me._refCodBairro = Nothing
		Me._CodBase = Nothing
		Me._CodRegiao = Nothing
		Me._refCodRegiao = Nothing
		Me._Endereco = String.Empty
		Me._Nome = String.Empty
		Me._Numeral = String.Empty
		Me._Tstamp = Nothing
		Me._InfoGPS = Nothing
		Me._Ativo = Nothing
	End Sub
	Public Shared Function Valor2Texto(ByVal Cod As Int32) As String
           Return DBBase.Valor2Texto(Cod)
	End Function

       Public Shared Function CarregaArray(ByVal Filtro As FiltroBase _
                                            , Optional ByVal nMaxReg As Int32 = 0 _
                                            , Optional ByVal Trans As Object = Nothing _
                                            ) As BOBase()
           ' nMaxReg 0 and a Nothing Trans are passed straight to DBBase, as in the other loaders.
           Return DBBase.CarregaArray(Filtro, nMaxReg, Trans)
	End Function

	Public Shared Function CarregaArrayInfoGPS(ByVal Filtro As FiltroInfoGPS) As IInfoGPS()
		' Builds a FiltroBase that carries only the InfoGPS criterion, with no row limit or
		' transaction; the BOBase() result is returned as IInfoGPS() through array covariance.
		Return DBBase.CarregaArray(New FiltroBase() With {.InfoGPS = Filtro.InfoGPS}, 0, Nothing)
	End Function

       Public Function Carrega(ByVal CodBase As Int32 _
                                , Optional ByVal Trans As Object = Nothing _
                                ) As Boolean
           Dim ret As Boolean = DBBase.Carrega(Me, CodBase, Trans)
		' Dropping the cached neighbourhood and region forces Bairro and Regiao to load from the
		' newly read codes, even when a code is unchanged.
		Me._refCodBairro = Nothing
		Me._refCodRegiao = Nothing
		Return ret
	End Function

       Public Function CarregaAK1(ByVal FiltroNome As String _
                                   , Optional ByVal Trans As Object = Nothing _
                                   ) As Boolean
           Return DBBase.CarregaAK1(Me, FiltroNome, Trans)
	End Function

	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroBase, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
		' Same as CarregaListaAK1Excecao with no exception list.
		DBBase.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroBase _
											  , ByVal oExceptionList As Object _
											  , Optional ByVal nMaxReg As Int32 = 0 _
											  , Optional ByVal Trans As Object = Nothing _
											  )
           DBBase.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub

       Public Shared Function CarregaDT(ByVal Filtro As FiltroBase _
                                         , Optional ByVal nMaxReg As Int32 = 0 _
                                         , Optional ByVal Trans As Object = Nothing _
                                         ) As DataTable
           Return DBBase.CarregaDT(Filtro, nMaxReg, Trans)
       End Function

       ''' <summary>
       ''' Validates Nome, CodRegiao, Endereco, Numeral and CodBairro in that order and stops at the
       ''' first missing field with a localized ApplicationException. It then persists through
       ''' DBBase.Salva inside the optional transaction.
       ''' </summary>
       Public Sub Salva(Optional ByVal Trans As Object = Nothing) Implements IInfoGPS.Salva
           If Me._Nome = String.Empty Then _
               Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmBasesColNOME")))

           If Not Me._CodRegiao.HasValue Then _
               Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmBasesColCOD_REGIAO")))

           If Me._Endereco = String.Empty Then _
               Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmBasesColENDERECO")))

           If Me._Numeral = String.Empty Then _
               Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmBasesColNUMERAL")))

           If Not Me._CodBairro.HasValue Then _
               Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmBasesColCOD_BAIRRO")))

           ' GPS info is optional, but when present it must report Valido.
           If Not Me._InfoGPS Is Nothing AndAlso Not Me._InfoGPS.Valido Then _
               Throw New ApplicationException(ML.Valor("WGeorreferenciaInvalida"))

           ' Only records that already have a CodBase, that is updates, go through
           ' Parametro129.PodeAlterarCidade before being written; new records skip that call.
           If Me.CodBase.HasValue Then
               Parametros.Parametro129.PodeAlterarCidade(Me, Trans)
           End If

           DBBase.Salva(Me, Trans)
       End Sub

       Public Sub Remove(Optional ByVal Trans As Object = Nothing)
           ' Both the key and Tstamp must be present; either one missing gives the same
           ' not-yet-saved message.
           If Not Me._CodBase.HasValue Then _
               Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabBASESSingular").ToLower))
           If Not Me._Tstamp.HasValue Then _
               Throw New ApplicationException(String.Format(ML.Valor("WEstaTabAindaNaoFoiSalvaRemovida"), ML.Valor("TabBASESSingular").ToLower))

           DBBase.Remove(Me, Trans)
       End Sub
       Public Sub New()
       End Sub
       ''' <summary>
       ''' Stores a geocoder result for the base with code CodBase without loading the base. Nothing
       ''' is written when the geocoder reported an error text or returned no latitude.
       ''' </summary>
       Public Shared Sub UpdateGPS(ByVal CodBase As Integer, ByVal geocode As GeocoderResposta _
                                    , Optional ByVal Trans As Object = Nothing)
           ' And evaluates both sides. Longitude and Qualidade are read with .Value, so they must
           ' be present whenever Latitude is, or an InvalidOperationException is raised.
           If String.IsNullOrWhiteSpace(geocode.Erro) And geocode.Latitude.HasValue Then
               Dim infoGPS As New BOInfoGPS()
               infoGPS.Marcador = New BOGPSCoordenada(geocode.Latitude.Value, geocode.Longitude.Value)
               ' The marker radius comes from Geocoder.Raio for the reported quality.
               infoGPS.raio = Geocoder.Raio(geocode.Qualidade.Value)

               DBBase.UpdateGPS(CodBase, infoGPS, Trans)
           End If
       End Sub
       ''' <summary>
       ''' The point-in-area test is delegated to InfoGPS; a base without GPS info never contains a
       ''' point.
       ''' </summary>
       Public Function Dentro(ByVal ponto As BOGPSCoordenada) As Boolean Implements IGeo.Dentro
           If Not Me.InfoGPS Is Nothing Then
               Return Me.InfoGPS.Dentro(ponto)
           Else
               Return False
           End If
       End Function
   End Class
