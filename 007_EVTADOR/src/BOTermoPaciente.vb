' Business object for one patient-term record. It holds nullable codes for the patient, the term
' bulletin and the record itself, plus a date/time and a timestamp. It lazily builds the related
' BOPaciente and BOTermoBoletim objects from those codes. All loading, listing, saving and removal
' are handed to DBTermoPaciente, together with an optional transaction object. Salva first checks
' that the patient code, bulletin code and Datahora are set, and Remove first checks that the
' record key and Tstamp have values.
Imports System.Runtime.InteropServices.Marshal
Imports System.Web.UI.WebControls
Imports SyleNia
Imports System.Data.SqlClient

Public Class BOTermoPaciente
#Region " I - Atributos da Classe "


#Region " Atributos "

	''' <summary>
	''' Database the record works against; each time a related object is rebuilt or reloaded, it is
	''' given this value.
	''' </summary>
	Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Protected Friend _CodPaciente As Int32?
    ''' <summary>
    ''' Cached patient object, kept in step with _CodPaciente by the Paciente getter rather than by
    ''' the setter.
    ''' </summary>
    Protected Friend _refCodPaciente As BOPaciente
    Protected Friend _CodTermoBoletim As Int32?
    Protected Friend _refCodTermoBoletim As BOTermoBoletim
    Protected Friend _CodTermoPaciente As Int32?
    Protected Friend _Datahora As Date?
    ''' <summary>
    ''' Remove refuses to run unless this has a value, together with _CodTermoPaciente.
    ''' </summary>
    Protected Friend _Tstamp As Int32?

    ''' <summary>
    ''' Indica se esta sendo executado um Salva ou SalvaAs (Quando True executa SalvaAs)
    ''' </summary>
    Public SaveAs As Boolean = False
#End Region

    ''' <summary>
    ''' Changing this does not touch a related object that is already cached; that object gets the
    ''' new database only when its getter next decides to reload.
    ''' </summary>
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value

        End Set
    End Property

#Region " Propriedades "


    Public Property CodPaciente() As Int32?
        Get
            Return _CodPaciente
        End Get

        Set(ByVal Value As Int32?)
            _CodPaciente = Value
        End Set

    End Property

    ''' <summary>
    ''' Rebuilds the cached patient when its code no longer matches _CodPaciente. Example: the cache
    ''' holds patient 5 and CodPaciente is set to 7, so the codes differ, bReload is set and
    ''' Carrega(7) refills the same instance. While _CodPaciente has no value, every read returns a
    ''' fresh empty BOPaciente.
    ''' </summary>
    Public ReadOnly Property Paciente() As BOPaciente
        Get
            Dim bReload As Boolean = False

            ' On first access a new object is created and a reload is forced.
            If _refCodPaciente Is Nothing Then
                _refCodPaciente = New BOPaciente
                _refCodPaciente.CurrentDB = _DefaultDB
                bReload = True
            End If

            If Not bReload And Not _CodPaciente.HasValue Then bReload = True
            ' These checks run in order, so the comparison below is reached only when both codes
            ' have values and .Value cannot fail.
            If Not bReload And Not _refCodPaciente.CodPaciente.HasValue Then bReload = True
            If Not bReload Then
                If _refCodPaciente.CodPaciente.Value <> _CodPaciente.Value Then bReload = True
            End If

            If bReload Then
                ' With no code to load, any previously loaded patient is discarded for an empty
                ' object.
                If Not _CodPaciente.HasValue Then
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
    Public Property CodTermoBoletim() As Int32?
        Get
            Return _CodTermoBoletim
        End Get

        Set(ByVal Value As Int32?)
            _CodTermoBoletim = Value
        End Set

    End Property

    ''' <summary>
    ''' Same reload rules as Paciente, keyed on _CodTermoBoletim. A code change reloads the cached
    ''' BOTermoBoletim in place, and a missing code yields a new empty object.
    ''' </summary>
    Public ReadOnly Property TermoBoletim() As BOTermoBoletim
        Get
            Dim bReload As Boolean = False

            If _refCodTermoBoletim Is Nothing Then
                _refCodTermoBoletim = New BOTermoBoletim
                _refCodTermoBoletim.CurrentDB = _DefaultDB
                bReload = True
            End If

            If Not bReload And Not _CodTermoBoletim.HasValue Then bReload = True
            If Not bReload And Not _refCodTermoBoletim.CodTermoBoletim.HasValue Then bReload = True
            If Not bReload Then
                If _refCodTermoBoletim.CodTermoBoletim.Value <> _CodTermoBoletim.Value Then bReload = True
            End If

            If bReload Then
                If Not _CodTermoBoletim.HasValue Then
                    _refCodTermoBoletim = New BOTermoBoletim
                    _refCodTermoBoletim.CurrentDB = _DefaultDB
                Else
                    _refCodTermoBoletim.CurrentDB = _DefaultDB
                    _refCodTermoBoletim.Carrega(_CodTermoBoletim.Value)
                End If
            End If
            Return _refCodTermoBoletim
        End Get
    End Property
    Public Property CodTermoPaciente() As Int32?
        Get
            Return _CodTermoPaciente
        End Get

        Set(ByVal Value As Int32?)
            _CodTermoPaciente = Value
        End Set

    End Property

    Public Property Datahora() As Date?
        Get
            Return _Datahora
        End Get

        Set(ByVal Value As Date?)
            _Datahora = Value
        End Set

    End Property

    Public Property Tstamp() As Int32?
        Get
            Return _Tstamp
        End Get

        Set(ByVal Value As Int32?)
            _Tstamp = Value
        End Set

    End Property


#End Region

#End Region

#Region " II - Métodos Construtores "

#End Region

#Region " Métodos Privados "

    ''' <summary>
    ''' Clears every data field and both cached related objects, so the next Paciente or
    ''' TermoBoletim read rebuilds them. _DefaultDB and SaveAs keep their values.
    ''' </summary>
    Protected Sub ZeraObjeto()

        _CodPaciente = Nothing
        _refCodPaciente = Nothing
        _CodTermoBoletim = Nothing
        _refCodTermoBoletim = Nothing
        _CodTermoPaciente = Nothing
        _Datahora = Nothing
        _Tstamp = Nothing


    End Sub

#End Region

#Region " III - Métodos Públicos "

    ''' <summary>
    ''' Fills this instance from the row with the given key. The optional Trans object is passed
    ''' through unchanged.
    ''' </summary>
    Public Function Carrega(ByVal CodTermoPaciente As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTermoPaciente.Carrega(Me, CodTermoPaciente, Trans)
    End Function


    ''' <summary>
    ''' Fills this instance by patient code instead of by its own key.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodPaciente As Int32?, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTermoPaciente.CarregaAK1(Me, CodPaciente, Trans)
    End Function

    ''' <summary>
    ''' Same as CarregaListaAK1Excecao with no exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTermoPaciente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBTermoPaciente.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTermoPaciente, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBTermoPaciente.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroTermoPaciente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOTermoPaciente()
        Return DBTermoPaciente.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroTermoPaciente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBTermoPaciente.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Checks the required fields in this order and throws on the first missing one.
    ''' CodTermoPaciente and Tstamp are not required here.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not _CodPaciente.HasValue Then
            Throw New ApplicationException("Paciente : Campo obrigatório não preenchido.")
        End If
        If Not _CodTermoBoletim.HasValue Then
            Throw New ApplicationException("Termo Boletim : Campo obrigatório não preenchido.")
        End If
        If Not _Datahora.HasValue Then
			Throw New ApplicationException("Datahora: Campo obrigatório não preenchido.")
		End If

        DBTermoPaciente.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
		' Both checks throw the same message, so the text does not tell whether the key or the
		' timestamp was missing.
		If Not _CodTermoPaciente.HasValue Then
			Throw New ApplicationException("Este termopaciente ainda não foi salvo no banco de dados para poder ser removido.")
		End If
		If Not _Tstamp.HasValue Then
			Throw New ApplicationException("Este termopaciente ainda não foi salvo no banco de dados para poder ser removido.")
		End If

		DBTermoPaciente.Remove(Me, Trans)
	End Sub

#End Region

End Class
