' Represents a central record as a serializable business object with length-checked fields, a
' lazily loaded neighbourhood, an optional logo image and GPS info. Every query and write is
' delegated to DBCentral. Salva requires only Nome, Padrao and Ativo before DBCentral.Salva runs,
' and Remove requires a stored CodCentral and Tstamp. The BOBairro cache is reloaded whenever it
' no longer matches CodBairro, and Carrega clears it so the next Bairro read follows the freshly
' loaded code.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports TeldeRex

<Serializable()>
Public Class BOCentral
	Implements BOBaseLocal, IInfoGPS

	''' <summary>
	''' Database used by this instance, defaulting to eDatabases.Producao; Bairro copies it onto the
	''' BOBairro it builds or loads.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
	Protected Friend _Ativo As Boolean?
	Protected Friend _CNPJ As String
       Protected Friend _CodBairro As Int32?
       Protected Friend _refCodBairro As BOBairro
       Protected Friend _CodCentral As Int32?
	Protected Friend _Endereco As String
	Protected Friend _IE As String
	''' <summary>
	''' Raw logo bytes; ImagemLogotipo decodes them on demand.
	''' </summary>
	Protected Friend _Logotipo As Byte()
	Protected Friend _Nome As String
	Protected Friend _Numeral As String
	Protected Friend _Padrao As Boolean?
	Protected Friend _RazaoSocial As String
	Protected Friend _Telefone As String
	Protected Friend _Tstamp As Int32?
	Protected Friend _Cnes As String
	Protected Friend _DesabilitadoPorFaltaDeTurnosOuPessoas As Boolean = False

       Public Property DesabilitadoPorFaltaDeTurnos() As Boolean
           Get
               Return _DesabilitadoPorFaltaDeTurnosOuPessoas
           End Get
           Set(ByVal value As Boolean)
               _DesabilitadoPorFaltaDeTurnosOuPessoas = value
           End Set
       End Property
       ''' <summary>
       ''' Decodes the stored bytes into a new Image on every read, so each caller gets a separate
       ''' object. The MemoryStream stays open because an Image made by Image.FromStream needs its
       ''' stream for its whole lifetime. Returns Nothing when no logo is stored.
       ''' </summary>
       Public ReadOnly Property ImagemLogotipo() As Image
		Get
			If Not _Logotipo Is Nothing Then
				Return Image.FromStream(New MemoryStream(_Logotipo))
			Else
				Return Nothing
			End If
		End Get
	End Property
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
       Public Property Ativo() As Boolean?
		Get
			Return Me._Ativo
		End Get
		Set(ByVal value As Boolean?)
			Me._Ativo = value
		End Set
	End Property

       Public Property CNPJ() As String
		Get
			Return Me._CNPJ
		End Get
		Set(ByVal value As String)
			' Length limits: CNPJ and IE 25 characters, RazaoSocial and Endereco 100, Nome 60,
			' Numeral 10, Telefone 11 and Cnes 7. Each setter throws a localized
			' ApplicationException naming the field, the limit and the value; Cnes uses the
			' frmEquipesCnes label.
			If value.Length > 25 Then _
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmCentraisColCNPJ"), "25", value))
			Me._CNPJ = value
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
       ''' Lazily returns the neighbourhood for CodBairro. It reloads when nothing is cached, when
       ''' the cached object has no code, or when its code differs; for example, CodBairro 8 with a
       ''' cached object for 2 triggers Carrega(8). With no CodBairro it returns a new blank
       ''' BOBairro.
       ''' </summary>
       Public ReadOnly Property Bairro() As BOBairro Implements IInfoGPS.Bairro
           Get
               Dim Carrega As Boolean = False
               If Me._refCodBairro Is Nothing Then
                   Me._refCodBairro = New BOBairro()
                   Me._refCodBairro.CurrentDB = Me._DefaultDB
                   Carrega = True
               End If
               If Not(Carrega) And Not(Me._CodBairro.HasValue) Then Carrega = True
               If Not(Carrega) And Not(Me._refCodBairro.CodBairro.HasValue) Then Carrega = True
               If Not(Carrega) Then
                   ' Reached only when both codes have values.
                   If Me._refCodBairro.CodBairro.Value <> Me._CodBairro.Value Then Carrega = True
               End If
               If Carrega Then
                   If Not(Me._CodBairro.HasValue) Then
                       Me._refCodBairro = New BOBairro()
                       Me._refCodBairro.CurrentDB = Me._DefaultDB
                   Else
                       ' The database is reapplied before loading in case CurrentDB changed after
                       ' the object was cached.
                       Me._refCodBairro.CurrentDB = Me._DefaultDB
                       Me._refCodBairro.Carrega(Me._CodBairro.Value, Nothing)
                   End If
               End If
               Return Me._refCodBairro
           End Get
       End Property
       Public Property CodCentral() As Int32?
		Get
			Return Me._CodCentral
		End Get
		Set(ByVal value As Int32?)
			Me._CodCentral = value
		End Set
	End Property

	Public Property Endereco() As String Implements IInfoGPS.Endereco
		Get
			Return Me._Endereco
		End Get
		Set(ByVal value As String)
			If value.Length > 100 Then _
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmCentraisColENDERECO"), "100", value))
			Me._Endereco = value
		End Set
	End Property

	Public Property IE() As String
		Get
			Return Me._IE
		End Get
		Set(ByVal value As String)
			If value.Length > 25 Then _
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmCentraisColIE"), "25", value))
			Me._IE = value
		End Set
	End Property

       ''' <summary>
       ''' Stored by reference with no size or format check; bytes that are not a supported image
       ''' make ImagemLogotipo throw an ArgumentException from Image.FromStream.
       ''' </summary>
       Public Property Logotipo() As Byte()
		Get
			Return Me._Logotipo
		End Get
		Set(ByVal value As Byte())
			Me._Logotipo = value
		End Set
	End Property

       Public Property Nome() As String
		Get
			Return Me._Nome
		End Get
		Set(ByVal value As String)
			If value.Length > 60 Then _
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmCentraisColNOME"), "60", value))
			Me._Nome = value
		End Set
	End Property

	Public Property Numeral() As String Implements IInfoGPS.Numeral
		Get
			Return Me._Numeral
		End Get
		Set(ByVal value As String)
			If value.Length > 10 Then _
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmCentraisColNUMERAL"), "10", value))
			Me._Numeral = value
		End Set
	End Property

	Public Property Padrao() As Boolean?
		Get
			Return Me._Padrao
		End Get
		Set(ByVal value As Boolean?)
			Me._Padrao = value
		End Set
	End Property

	Public Property RazaoSocial() As String
		Get
			Return Me._RazaoSocial
		End Get
		Set(ByVal value As String)
			If value.Length > 100 Then _
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmCentraisColRAZAO_SOCIAL"), "100", value))
			Me._RazaoSocial = value
		End Set
	End Property

	Public Property Telefone() As String
		Get
			Return Me._Telefone
		End Get
		Set(ByVal value As String)
			If value.Length > 11 Then _
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmCentraisColTELEFONE"), "11", value))
			Me._Telefone = value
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

	Public Property Cnes() As String
		Get
			Return Me._Cnes
		End Get
		Set(ByVal value As String)
			If value.Length > 7 Then _
				Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmEquipesCnes"), "7", value))
			Me._Cnes = value
		End Set
	End Property

	Protected Friend _InfoGPS As BOInfoGPS

       Public ReadOnly Property InfoGPS() As BOInfoGPS
		Get
			Return Me._InfoGPS
		End Get
	End Property
	''' <summary>
	''' Replaces the GPS info by reference; Salva in this class does not check its validity.
	''' </summary>
	Public Sub SetInfoGPS(ByVal info As BOInfoGPS) Implements IInfoGPS.SetInfoGPS
		Me._InfoGPS = info
	End Sub

	''' <summary>
	''' Clears the record fields, setting strings to String.Empty so Salva's empty checks treat them
	''' as unfilled; _DefaultDB and the disable flag keep their values.
	''' </summary>
	Protected Sub ZeraObjeto()
		Me._Ativo = Nothing
		Me._CNPJ = String.Empty
		Me._CodBairro = Nothing
           Me._refCodBairro = Nothing
           Me._CodCentral = Nothing
		Me._Endereco = String.Empty
		Me._IE = String.Empty
		Me._Logotipo = Nothing
		Me._Nome = String.Empty
		Me._Numeral = String.Empty
		Me._Padrao = Nothing
		Me._RazaoSocial = String.Empty
		Me._Telefone = String.Empty
		Me._Tstamp = Nothing
		Me._Cnes = String.Empty
		Me._InfoGPS = Nothing
	End Sub
       Public Shared Function Valor2Texto(ByVal Cod As Int32) As String
           Return DBCentral.Valor2Texto(Cod)
	End Function

	Public Shared Function CarregaArray(ByVal Filtro As FiltroCentral _
										 , Optional ByVal nMaxReg As Int32 = 0 _
										 , Optional ByVal Trans As Object = Nothing _
										 ) As BOCentral()
           Return DBCentral.CarregaArray(Filtro, nMaxReg, Trans)
	End Function

	Public Shared Function CarregaArrayInfoGPS(ByVal Filtro As FiltroInfoGPS) As IInfoGPS()
           ' Wraps only the InfoGPS criterion in a FiltroCentral, with no row limit or
           ' transaction, and returns the BOCentral() array as IInfoGPS().
           Return DBCentral.CarregaArray(New FiltroCentral() With {.InfoGPS = Filtro.InfoGPS}, 0, Nothing)
	End Function
       Public Function Carrega(ByVal CodCentral As Int32 _
                                , Optional ByVal Trans As Object = Nothing _
                                ) As Boolean
           Dim ret As Boolean = DBCentral.Carrega(Me, CodCentral, Trans)
           ' Drops the cached BOBairro so the next Bairro read loads from the freshly read
           ' CodBairro, even if the code is unchanged.
           Me._refCodBairro = Nothing
           Return ret
       End Function
       Public Function CarregaAK1(ByVal FiltroNome As String _
                                   , Optional ByVal Trans As Object = Nothing _
                                   ) As Boolean
           Return DBCentral.CarregaAK1(Me, FiltroNome, Trans)
	End Function
       Public Function CarregaPadrao(Optional ByVal Trans As Object = Nothing) As Boolean
           ' Fills this instance through DBCentral.CarregaPadrao and returns its Boolean result.
           Return DBCentral.CarregaPadrao(Me, Trans)
	End Function

	Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroCentral, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
		' Same as CarregaListaAK1Excecao with no exception list.
		DBCentral.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
	End Sub

	Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroCentral _
											  , ByVal oExceptionList As Object _
											  , Optional ByVal nMaxReg As Int32 = 0 _
											  , Optional ByVal Trans As Object = Nothing _
											  )
           DBCentral.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
	End Sub
       ''' <summary>
       ''' Requires Nome, Padrao and Ativo, checked in that order; the first missing one raises a
       ''' localized ApplicationException. Address, neighbourhood and GPS fields may still be empty
       ''' when DBCentral.Salva runs.
       ''' </summary>
       Public Sub Salva(Optional ByVal Trans As Object = Nothing) Implements IInfoGPS.Salva
		If Me._Nome = String.Empty Then _
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCentraisColNOME")))
		If Not Me._Padrao.HasValue Then _
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCentraisColPADRAO")))
		If Not Me._Ativo.HasValue Then _
			Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmCentraisColATIVO")))
           DBCentral.Salva(Me, Trans)
       End Sub
       Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Both CodCentral and Tstamp must be set; either one missing raises the same not-yet-saved
		' message.
		If Not Me._CodCentral.HasValue Then _
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCENTRAISSingular").ToLower))
		If Not Me._Tstamp.HasValue Then _
			Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCENTRAISSingular").ToLower))

           DBCentral.Remove(Me, Trans)
	End Sub
	''' <summary>
	''' Displays as its Nome wherever ToString or BOBaseLocal.ToString is used.
	''' </summary>
	Public Overrides Function ToString() As String Implements BOBaseLocal.ToString
		Return Me.Nome
	End Function
   End Class
