' Business object for one BOLocal row: its nullable fields mirror the row's columns, string
' setters enforce column lengths, and Carrega, Salva, Remove, CarregaDT and CarregaArray hand the
' database work to DBLocal. The related BOAmbulancia, BOBairro, BOChamado, BOHospital,
' BOSetupAeronave and BOTransporteAereo objects are fetched lazily from their Cod* keys and cached
' in the _refCod* fields, which Carrega clears after each load. GPS state is held in _InfoGPS,
' GpsQualidade and GPSSituacao, feeds the IGeo members, and is rewritten by the shared UpdateGPS
' overloads. Those overloads use a transaction they own unless the caller passes one.
' SalvaAgendamento runs a single transaction that saves the record, syncs its BOLocalEquipe list,
' updates the BOAndamento and may close the Chamado.
Imports System.Data.SqlClient
Imports System.Text
Imports SAPHPBO
Imports SyleNia
Public Class BOLocal
    Implements IGeo

#Region "Atributos"
    ''' <summary>
    ''' Database assigned to every referenced object that the lazy properties create or reload.
    ''' ZeraObjeto does not reset it, and Clona copies it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _Apresentar As Integer?
    Protected Friend _CodAmb As Integer?
    ''' <summary>
    ''' Each _refCod* field caches the object for the Cod* key declared just before it. The matching
    ''' read-only property rebuilds or reloads the cached object whenever it is missing or its own
    ''' key disagrees with that Cod* value.
    ''' </summary>
    Protected Friend _refCodAmb As BOAmbulancia
    Protected Friend _CodBairro As Integer?
    Protected Friend _refCodBairro As BOBairro
    Protected Friend _CodChamado As Integer?
    Protected Friend _refCodChamado As BOChamado
    Protected Friend _CodHospital As Integer?
    Protected Friend _refCodHospital As BOHospital
    Protected Friend _CodLocal As Integer?
    Protected Friend _CodSetup As Integer?
    Protected Friend _refCodSetup As BOSetupAeronave
    Protected Friend _CodTranspAereo As Integer?
    Protected Friend _refCodTranspAereo As BOTransporteAereo
    Protected Friend _Contato As String
    Protected Friend _ContatoFamiliar As Boolean?
    Protected Friend _CrmMedico As String
    Protected Friend _CustoAerea As Single?
    Protected Friend _CustoEquipe As Single?
    Protected Friend _Datahora As DateTime?
    Protected Friend _DatahoraPrevista As DateTime?
    Protected Friend _DatahoraSenhaLeito As DateTime?
    Protected Friend _Endereco As String
    Protected Friend _EnderecoConfirmado As Boolean? = Nothing
    Protected Friend _EquipesReservadas As Boolean?
    Protected Friend _Familiar As String
    Protected Friend _FoneAerea As String
    Protected Friend _FoneContato As String
    Protected Friend _FoneEquipe As String
    Protected Friend _FoneFamiliar As String
    Protected Friend _FoneMedico As String
    Protected Friend _FoneRespConfirmado As String
    Protected Friend _FonteEndereco As Integer? = Nothing
    Protected Friend _GpsPrecisao As String
    Protected Friend _GpsQualidade As Integer?
    Protected Friend _HoraFim As DateTime?
    Protected Friend _HoraInicio As DateTime?
    Protected Friend _Leito As String
    Protected Friend _LeitoConfirmado As Boolean?
    Protected Friend _Medico As String
    Protected Friend _Numeral As String
    Protected Friend _Orientacoes As String
    Protected Friend _Reagendavel As Boolean?
    Protected Friend _Referencia As String
    Protected Friend _RespConfirmado As String
    Protected Friend _Retornar As Integer?
    Protected Friend _Tstamp As Integer?
    Protected Friend _UtilizarAerea As Boolean?
    Protected Friend _UtilizarEquipe As Boolean?
    Public SaveAs As Boolean = False
    Protected Friend _GPSSituacao As Integer?
    Protected Friend _SenhaLeitoDestino As String
    ''' <summary>
    ''' Assigned only through SetInfoGPS, DadosFromHospital or Clona. Nothing means there is no
    ''' coordinate, which makes Dentro, InfoGPSValido and GeoReferenciado all return False, and it
    ''' also skips the validity check in Salva.
    ''' </summary>
    Protected Friend _InfoGPS As BOInfoGPS
    ''' <summary>
    ''' Teams the caller wants attached to this record. SalvaAgendamento treats Nothing as an empty
    ''' list and derives EquipesReservadas from its count.
    ''' </summary>
    Protected Friend _ListaLocalEquipe As List(Of BOLocalEquipe)
    Private Shared ADMLExato As Integer? = Nothing
    Private Shared ADMLProximo As Integer? = Nothing
#End Region
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Public Property Apresentar() As Integer?
        Get
            Return _Apresentar
        End Get
        Set(ByVal value As Integer?)
            _Apresentar = value
        End Set
    End Property

    Public Property CodAmb() As Integer?
        Get
            Return _CodAmb
        End Get
        Set(ByVal value As Integer?)
            _CodAmb = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the BOAmbulancia for _CodAmb, loading it only when needed. For example, if _CodAmb
    ''' is 5 and the cached object holds CodAmb 3, the getter calls Carrega(5) on the same instance.
    ''' If both hold 5, the cached object is returned without touching the database.
    ''' </summary>
    Public ReadOnly Property Ambulancia() As BOAmbulancia
        Get
            Dim LoadRef As Boolean = False
            ' On first access there is nothing cached, so a load is always attempted. A blank
            ' object is created first so that Carrega has an instance to fill.
            If _refCodAmb Is Nothing Then
                _refCodAmb = New BOAmbulancia
                _refCodAmb.CurrentDB = _DefaultDB
                LoadRef = True
            End If
            If Not LoadRef And Not _CodAmb.HasValue Then
                LoadRef = True
            End If
            If Not LoadRef And Not _refCodAmb.CodAmb.HasValue Then
                LoadRef = True
            End If
            If Not LoadRef Then
                ' This line is reached only when both keys have values, so neither .Value call can
                ' throw.
                If _refCodAmb.CodAmb.Value <> _CodAmb.Value Then
                    LoadRef = True
                End If
            End If
            If LoadRef Then
                ' When the key has been cleared, a fresh empty object replaces the cached one, so
                ' data from an earlier key is never returned.
                If Not _CodAmb.HasValue Then
                    _refCodAmb = New BOAmbulancia
                    _refCodAmb.CurrentDB = _DefaultDB
                Else
                    ' CurrentDB is reassigned before every load, so a change to this object's
                    ' CurrentDB reaches the referenced object on its next reload.
                    _refCodAmb.CurrentDB = _DefaultDB
                    _refCodAmb.Carrega(_CodAmb.Value)
                End If
            End If

            Return _refCodAmb
        End Get
    End Property

    Public Property CodBairro() As Integer?
        Get
            Return _CodBairro
        End Get
        Set(ByVal value As Integer?)
            _CodBairro = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy load as Ambulancia, keyed by _CodBairro. ToString, ToStringSemReferencia and
    ''' ToStringPCR read Bairro.Nome and Bairro.Cidade through this property.
    ''' </summary>
    Public ReadOnly Property Bairro() As BOBairro
        Get
            Dim LoadRef As Boolean = False
            If _refCodBairro Is Nothing Then
                _refCodBairro = New BOBairro
                _refCodBairro.CurrentDB = _DefaultDB
                LoadRef = True
            End If
            If Not LoadRef And Not _CodBairro.HasValue Then
                LoadRef = True
            End If
            If Not LoadRef And Not _refCodBairro.CodBairro.HasValue Then
                LoadRef = True
            End If
            If Not LoadRef Then
                If _refCodBairro.CodBairro.Value <> _CodBairro.Value Then
                    LoadRef = True
                End If
            End If
            If LoadRef Then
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

    Public Property CodChamado() As Integer?
        Get
            Return _CodChamado
        End Get
        Set(ByVal value As Integer?)
            _CodChamado = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy load as Ambulancia, keyed by _CodChamado. SalvaAgendamento reads Chamado.Situacao
    ''' through it to decide the closing steps.
    ''' </summary>
    Public ReadOnly Property Chamado() As BOChamado
        Get
            Dim LoadRef As Boolean = False
            If _refCodChamado Is Nothing Then
                _refCodChamado = New BOChamado
                _refCodChamado.CurrentDB = _DefaultDB
                LoadRef = True
            End If
            If Not LoadRef And Not _CodChamado.HasValue Then
                LoadRef = True
            End If
            If Not LoadRef And Not _refCodChamado.CodChamado.HasValue Then
                LoadRef = True
            End If
            If Not LoadRef Then
                If _refCodChamado.CodChamado.Value <> _CodChamado.Value Then
                    LoadRef = True
                End If
            End If
            If LoadRef Then
                If Not _CodChamado.HasValue Then
                    _refCodChamado = New BOChamado
                    _refCodChamado.CurrentDB = _DefaultDB
                Else
                    _refCodChamado.CurrentDB = _DefaultDB
                    _refCodChamado.Carrega(_CodChamado.Value)
                End If
            End If

            Return _refCodChamado
        End Get
    End Property

    ''' <summary>
    ''' Implements IGeo.CodHospital. Whether it has a value decides EhHospital and the hospital name
    ''' prefix in ToString and ToStringSemReferencia.
    ''' </summary>
    Public Property CodHospital() As Integer? Implements IGeo.CodHospital
        Get
            Return _CodHospital
        End Get
        Set(ByVal value As Integer?)
            _CodHospital = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy load as Ambulancia, keyed by _CodHospital. The ToString variants use it when no
    ''' transaction is passed.
    ''' </summary>
    Public ReadOnly Property Hospital() As BOHospital
        Get
            Dim LoadRef As Boolean = False
            If _refCodHospital Is Nothing Then
                _refCodHospital = New BOHospital
                _refCodHospital.CurrentDB = _DefaultDB
                LoadRef = True
            End If
            If Not LoadRef And Not _CodHospital.HasValue Then
                LoadRef = True
            End If
            If Not LoadRef And Not _refCodHospital.CodHospital.HasValue Then
                LoadRef = True
            End If
            If Not LoadRef Then
                If _refCodHospital.CodHospital.Value <> _CodHospital.Value Then
                    LoadRef = True
                End If
            End If
            If LoadRef Then
                If Not _CodHospital.HasValue Then
                    _refCodHospital = New BOHospital
                    _refCodHospital.CurrentDB = _DefaultDB
                Else
                    _refCodHospital.CurrentDB = _DefaultDB
                    _refCodHospital.Carrega(_CodHospital.Value)
                End If
            End If

            Return _refCodHospital
        End Get
    End Property

    Public Property CodLocal() As Integer?
        Get
            Return _CodLocal
        End Get
        Set(ByVal value As Integer?)
            _CodLocal = value
        End Set
    End Property

    Public Property CodSetup() As Integer?
        Get
            Return _CodSetup
        End Get
        Set(ByVal value As Integer?)
            _CodSetup = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy load as Ambulancia, keyed by _CodSetup.
    ''' </summary>
    Public ReadOnly Property SetupAeronave() As BOSetupAeronave
        Get
            Dim LoadRef As Boolean = False
            If _refCodSetup Is Nothing Then
                _refCodSetup = New BOSetupAeronave
                _refCodSetup.CurrentDB = _DefaultDB
                LoadRef = True
            End If
            If Not LoadRef And Not _CodSetup.HasValue Then
                LoadRef = True
            End If
            If Not LoadRef And Not _refCodSetup.CodSetup.HasValue Then
                LoadRef = True
            End If
            If Not LoadRef Then
                If _refCodSetup.CodSetup.Value <> _CodSetup.Value Then
                    LoadRef = True
                End If
            End If
            If LoadRef Then
                If Not _CodSetup.HasValue Then
                    _refCodSetup = New BOSetupAeronave
                    _refCodSetup.CurrentDB = _DefaultDB
                Else
                    _refCodSetup.CurrentDB = _DefaultDB
                    _refCodSetup.Carrega(_CodSetup.Value)
                End If
            End If

            Return _refCodSetup
        End Get
    End Property

    Public Property CodTranspAereo() As Integer?
        Get
            Return _CodTranspAereo
        End Get
        Set(ByVal value As Integer?)
            _CodTranspAereo = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy load as Ambulancia, keyed by _CodTranspAereo.
    ''' </summary>
    Public ReadOnly Property TransporteAereo() As BOTransporteAereo
        Get
            Dim LoadRef As Boolean = False
            If _refCodTranspAereo Is Nothing Then
                _refCodTranspAereo = New BOTransporteAereo
                _refCodTranspAereo.CurrentDB = _DefaultDB
                LoadRef = True
            End If
            If Not LoadRef And Not _CodTranspAereo.HasValue Then
                LoadRef = True
            End If
            If Not LoadRef And Not _refCodTranspAereo.CodTranspAereo.HasValue Then
                LoadRef = True
            End If
            If Not LoadRef Then
                If _refCodTranspAereo.CodTranspAereo.Value <> _CodTranspAereo.Value Then
                    LoadRef = True
                End If
            End If
            If LoadRef Then
                If Not _CodTranspAereo.HasValue Then
                    _refCodTranspAereo = New BOTransporteAereo
                    _refCodTranspAereo.CurrentDB = _DefaultDB
                Else
                    _refCodTranspAereo.CurrentDB = _DefaultDB
                    _refCodTranspAereo.Carrega(_CodTranspAereo.Value)
                End If
            End If

            Return _refCodTranspAereo
        End Get
    End Property

    Public Property Contato() As String
        Get
            Return _Contato
        End Get
        Set(ByVal value As String)
            ' A value longer than 40 characters is rejected, not truncated. The localized message
            ' receives the column label, the limit and the rejected text, and the field keeps its
            ' old value.
            If value.Length > 40 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColCONTATO"), "40", value))
            End If
            _Contato = value
        End Set
    End Property

    Public Property ContatoFamiliar() As Boolean?
        Get
            Return _ContatoFamiliar
        End Get
        Set(ByVal value As Boolean?)
            _ContatoFamiliar = value
        End Set
    End Property

    Public Property CrmMedico() As String
        Get
            Return _CrmMedico
        End Get
        Set(ByVal value As String)
            ' Limit of 13 characters, enforced with the same rejection as Contato.
            If value.Length > 13 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColCRM_MEDICO"), "13", value))
            End If
            _CrmMedico = value
        End Set
    End Property

    Public Property CustoAerea() As Single?
        Get
            Return _CustoAerea
        End Get
        Set(ByVal value As Single?)
            _CustoAerea = value
        End Set
    End Property

    Public Property CustoEquipe() As Single?
        Get
            Return _CustoEquipe
        End Get
        Set(ByVal value As Single?)
            _CustoEquipe = value
        End Set
    End Property

    Public Property Datahora() As DateTime?
        Get
            Return _Datahora
        End Get
        Set(ByVal value As DateTime?)
            _Datahora = value
        End Set
    End Property

    Public Property DatahoraPrevista() As DateTime?
        Get
            Return _DatahoraPrevista
        End Get
        Set(ByVal value As DateTime?)
            _DatahoraPrevista = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only. In this class only ZeraObjeto clears the field and Clona copies it.
    ''' </summary>
    Public ReadOnly Property DatahoraSenhaLeito() As DateTime?
        Get
            Return _DatahoraSenhaLeito
        End Get

    End Property
    Public Property Endereco() As String
        Get
            Return _Endereco
        End Get
        Set(ByVal value As String)
            ' Limit of 100 characters. DadosFromHospital assigns through this setter, so a longer
            ' hospital address raises this exception.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColENDERECO"), "100", value))
            End If
            _Endereco = value
        End Set
    End Property

    Public Property EnderecoConfirmado() As Boolean?
        Get
            Return _EnderecoConfirmado
        End Get
        Set(ByVal value As Boolean?)
            _EnderecoConfirmado = value
        End Set
    End Property

    Public Property EquipesReservadas() As Boolean?
        Get
            Return _EquipesReservadas
        End Get
        Set(ByVal value As Boolean?)
            _EquipesReservadas = value
        End Set
    End Property

    Public Property Familiar() As String
        Get
            Return _Familiar
        End Get
        Set(ByVal value As String)
            ' Limit of 40 characters, enforced with the same rejection as Contato.
            If value.Length > 40 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColFAMILIAR"), "40", value))
            End If
            _Familiar = value
        End Set
    End Property

    Public Property FoneAerea() As String
        Get
            Return _FoneAerea
        End Get
        Set(ByVal value As String)
            ' Every phone setter in this class uses a 12-character limit and rejects longer values
            ' in the same way.
            If value.Length > 12 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColFONE_AEREA"), "12", value))
            End If
            _FoneAerea = value
        End Set
    End Property

    Public Property FoneContato() As String
        Get
            Return _FoneContato
        End Get
        Set(ByVal value As String)
            If value.Length > 12 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColFONE_CONTATO"), "12", value))
            End If
            _FoneContato = value
        End Set
    End Property

    Public Property FoneEquipe() As String
        Get
            Return _FoneEquipe
        End Get
        Set(ByVal value As String)
            If value.Length > 12 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColFONE_EQUIPE"), "12", value))
            End If
            _FoneEquipe = value
        End Set
    End Property

    Public Property FoneFamiliar() As String
        Get
            Return _FoneFamiliar
        End Get
        Set(ByVal value As String)
            If value.Length > 12 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColFONE_FAMILIAR"), "12", value))
            End If
            _FoneFamiliar = value
        End Set
    End Property

    Public Property FoneMedico() As String
        Get
            Return _FoneMedico
        End Get
        Set(ByVal value As String)
            If value.Length > 12 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColFONE_MEDICO"), "12", value))
            End If
            _FoneMedico = value
        End Set
    End Property

    Public Property FoneRespConfirmado() As String
        Get
            Return _FoneRespConfirmado
        End Get
        Set(ByVal value As String)
            If value.Length > 12 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColFONE_RESP_CONFIRMADO"), "12", value))
            End If
            _FoneRespConfirmado = value
        End Set
    End Property

    Public Property FonteEndereco() As Integer?
        Get
            Return _FonteEndereco
        End Get
        Set(ByVal value As Integer?)
            _FonteEndereco = value
        End Set
    End Property

    Public Property GpsPrecisao() As String
        Get
            Return _GpsPrecisao
        End Get
        Set(ByVal value As String)
            ' Unlike the other string setters, this one truncates instead of throwing. A
            ' 60-character value keeps its first 50 characters.
            If value.Length > 50 Then
                _GpsPrecisao = value.Substring(0, 50)
            Else
                _GpsPrecisao = value
            End If
        End Set
    End Property

    Public Property GpsQualidade() As Integer?
        Get
            Return _GpsQualidade
        End Get
        Set(ByVal value As Integer?)
            _GpsQualidade = value
        End Set
    End Property

    Public Property HoraFim() As DateTime?
        Get
            Return _HoraFim
        End Get
        Set(ByVal value As DateTime?)
            _HoraFim = value
        End Set
    End Property

    Public Property HoraInicio() As DateTime?
        Get
            Return _HoraInicio
        End Get
        Set(ByVal value As DateTime?)
            _HoraInicio = value
        End Set
    End Property

    Public Property Leito() As String
        Get
            Return _Leito
        End Get
        Set(ByVal value As String)
            ' Limit of 20 characters.
            If value.Length > 20 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColLEITO"), "20", value))
            End If
            _Leito = value
        End Set
    End Property

    Public Property LeitoConfirmado() As Boolean?
        Get
            Return _LeitoConfirmado
        End Get
        Set(ByVal value As Boolean?)
            _LeitoConfirmado = value
        End Set
    End Property

    Public Property Medico() As String
        Get
            Return _Medico
        End Get
        Set(ByVal value As String)
            If value.Length > 40 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColMEDICO"), "40", value))
            End If
            _Medico = value
        End Set
    End Property

    Public Property Numeral() As String
        Get
            Return _Numeral
        End Get
        Set(ByVal value As String)
            ' Limit of 10 characters.
            If value.Length > 10 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColNUMERAL"), "10", value))
            End If
            _Numeral = value
        End Set
    End Property

    Public Property Orientacoes() As String
        Get
            Return _Orientacoes
        End Get
        Set(ByVal value As String)
            ' Limit of 100 characters.
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColORIENTACOES"), "100", value))
            End If
            _Orientacoes = value
        End Set
    End Property

    Public Property Reagendavel() As Boolean?
        Get
            Return _Reagendavel
        End Get
        Set(ByVal value As Boolean?)
            _Reagendavel = value
        End Set
    End Property

    Public Property Referencia() As String
        Get
            Return _Referencia
        End Get
        Set(ByVal value As String)
            ' Limit of 500 characters, the largest in this class. DadosFromHospital copies the
            ' hospital's Referencia through this setter.
            If value.Length > 500 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColREFERENCIA"), "500", value))
            End If
            _Referencia = value
        End Set
    End Property

    Public Property RespConfirmado() As String
        Get
            Return _RespConfirmado
        End Get
        Set(ByVal value As String)
            ' Limit of 40 characters.
            If value.Length > 40 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColRESP_CONFIRMADO"), "40", value))
            End If
            _RespConfirmado = value
        End Set
    End Property

    Public Property Retornar() As Integer?
        Get
            Return _Retornar
        End Get
        Set(ByVal value As Integer?)
            _Retornar = value
        End Set
    End Property

    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Integer?)
            _Tstamp = value
        End Set
    End Property

    Public Property UtilizarAerea() As Boolean?
        Get
            Return _UtilizarAerea
        End Get
        Set(ByVal value As Boolean?)
            _UtilizarAerea = value
        End Set
    End Property

    Public Property UtilizarEquipe() As Boolean?
        Get
            Return _UtilizarEquipe
        End Get
        Set(ByVal value As Boolean?)
            _UtilizarEquipe = value
        End Set
    End Property
    Public Property GPSSituacao() As Integer?
        Get
            Return _GPSSituacao
        End Get
        Set(ByVal value As Integer?)
            _GPSSituacao = value
        End Set
    End Property
    Public Property SenhaLeitoDestino() As String
        Get
            Return _SenhaLeitoDestino
        End Get
        Set(ByVal value As String)
            ' This is the only length-checked setter that tests for Nothing before reading Length,
            ' so a Nothing value is stored as given.
            If Not value Is Nothing AndAlso value.Length > 50 Then
                Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WTamanhoMaiorQueOSuportado"), TeldeRex.ML.Valor("frmLocaisColSENHA_LEITO_DESTINO"), "50", value))
            End If
            _SenhaLeitoDestino = value
        End Set
    End Property
    ''' <summary>
    ''' True whenever CodHospital has a value, whatever the cached Hospital object holds.
    ''' </summary>
    Public ReadOnly Property EhHospital() As Boolean Implements IGeo.EhHospital
        Get
            Return CodHospital.HasValue
        End Get
    End Property

    ''' <summary>
    ''' A BOLocal is never reported as a base or a region through IGeo.
    ''' </summary>
    Public ReadOnly Property EhBase() As Boolean Implements IGeo.EhBase
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property EhRegiao() As Boolean Implements IGeo.EhRegiao
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The IGeo key is the CodLocal primary key.
    ''' </summary>
    Public ReadOnly Property Cod() As System.Nullable(Of Integer) Implements IGeo.Cod
        Get
            Return CodLocal
        End Get
    End Property

    Public ReadOnly Property GeoReferenciado() As Boolean Implements IGeo.GeoReferenciado
        Get
            ' Both parts must hold. GpsQualidade must be set and must not be NaoLocalizado or
            ' Nulo, and InfoGPS must carry a Marcador. For example, quality Cadastro with a marker
            ' gives True, while a marker with quality Nothing gives False.
            Return ((GpsQualidade.HasValue AndAlso Not (GpsQualidade.Value = eGPSQualidade.NaoLocalizado Or GpsQualidade.Value = eGPSQualidade.Nulo)) And _
                   (Not InfoGPS Is Nothing AndAlso Not InfoGPS.Marcador Is Nothing))

        End Get
    End Property

    Public ReadOnly Property InfoGPS() As BOInfoGPS
        Get
            Return _InfoGPS
        End Get
    End Property

    ''' <summary>
    ''' Checks only for a marker and ignores GpsQualidade, so it can be True while GeoReferenciado
    ''' is False.
    ''' </summary>
    Public ReadOnly Property InfoGPSValido() As Boolean
        Get
            If Not InfoGPS Is Nothing AndAlso Not InfoGPS.Marcador Is Nothing Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Property ListaLocalEquipe() As List(Of BOLocalEquipe)
        Get
            Return _ListaLocalEquipe
        End Get
        Set(ByVal value As List(Of BOLocalEquipe))
            _ListaLocalEquipe = value
        End Set
    End Property
    Public Sub SetInfoGPS(ByVal info As BOInfoGPS) Implements IGeo.SetInfoGPS
        ' Stores the reference as given, so the instance is shared with whoever supplied it.
        ' Passing Nothing removes the coordinate.
        _InfoGPS = info
    End Sub
    ''' <summary>
    ''' Resets the data fields: strings become String.Empty and everything else becomes Nothing.
    ''' _DefaultDB, _ListaLocalEquipe and SaveAs are not reset.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Apresentar = Nothing
        _CodAmb = Nothing
        _refCodAmb = Nothing
        _CodBairro = Nothing
        _refCodBairro = Nothing
        _CodChamado = Nothing
        _refCodChamado = Nothing
        _CodHospital = Nothing
        _refCodHospital = Nothing
        _CodLocal = Nothing
        _CodSetup = Nothing
        _refCodSetup = Nothing
        _CodTranspAereo = Nothing
        _refCodTranspAereo = Nothing
        _Contato = String.Empty
        _ContatoFamiliar = Nothing
        _CrmMedico = String.Empty
        _CustoAerea = Nothing
        _CustoEquipe = Nothing
        _Datahora = Nothing
        _DatahoraPrevista = Nothing
        _DatahoraSenhaLeito = Nothing
        _Endereco = String.Empty
        _EnderecoConfirmado = Nothing
        _EquipesReservadas = Nothing
        _Familiar = String.Empty
        _FoneAerea = String.Empty
        _FoneContato = String.Empty
        _FoneEquipe = String.Empty
        _FoneFamiliar = String.Empty
        _FoneMedico = String.Empty
        _FoneRespConfirmado = String.Empty
        _FonteEndereco = Nothing
        _GpsPrecisao = String.Empty
        _GpsQualidade = Nothing
        _HoraFim = Nothing
        _HoraInicio = Nothing
        _Leito = String.Empty
        _LeitoConfirmado = Nothing
        _Medico = String.Empty
        _Numeral = String.Empty
        _Orientacoes = String.Empty
        _Reagendavel = Nothing
        _Referencia = String.Empty
        _RespConfirmado = String.Empty
        _Retornar = Nothing
        _Tstamp = Nothing
        _UtilizarAerea = Nothing
        _UtilizarEquipe = Nothing
        _GPSSituacao = Nothing
        _SenhaLeitoDestino = String.Empty
        _InfoGPS = Nothing
    End Sub

    Public Function Carrega(ByVal CodLocal As Integer, Optional ByVal Trans As Object = Nothing, Optional ByVal oDataBase As eDatabases? = Nothing) As Boolean
        ' The cached references are cleared only after DBLocal has filled the fields. This forces
        ' each lazy property to rebuild on the next access instead of reusing objects fetched for
        ' the previous record. The returned flag is passed through unchanged.
        Dim ret As Boolean = DBLocal.Carrega(Me, CodLocal, Trans, oDataBase)
        _refCodAmb = Nothing
        _refCodBairro = Nothing
        _refCodChamado = Nothing
        _refCodHospital = Nothing
        _refCodSetup = Nothing
        _refCodTranspAereo = Nothing


        Return ret
    End Function

    ''' <summary>
    ''' Shared query that returns raw rows for the filter. nMaxReg and Trans go straight to DBLocal.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroLocal, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBLocal.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(Optional ByVal Trans As Object = Nothing, Optional ByVal permiteSemBairro As Boolean = False)
        ' Bairro is required unless the caller sets permiteSemBairro. Both UpdateGPS overloads
        ' pass True, so a GPS-only update can save a record that has no bairro.
        If Not _CodBairro.HasValue And Not permiteSemBairro Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmLocaisColCOD_BAIRRO")))
        End If
        ' Every check below runs before DBLocal.Salva, so a failed check leaves the database
        ' untouched.
        If Not _CodChamado.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmLocaisColCOD_CHAMADO")))
        End If
        If Not _EquipesReservadas.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmLocaisColEQUIPES_RESERVADAS")))
        End If
        If Not _LeitoConfirmado.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmLocaisColLEITO_CONFIRMADO")))
        End If
        If Not _Reagendavel.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmLocaisColREAGENDAVEL")))
        End If
        If Not _Retornar.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WCampoObrigatorioNaoPreenchido"), TeldeRex.ML.Valor("frmLocaisColRETORNAR")))
        End If
        ' Having no InfoGPS is allowed, but an InfoGPS that is present must report Valido.
        If Not _InfoGPS Is Nothing AndAlso Not _InfoGPS.Valido Then
            Throw New ApplicationException(TeldeRex.ML.Valor("WGeorreferenciaInvalida"))
        End If
        DBLocal.Salva(Me, Trans)

    End Sub


    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both CodLocal and Tstamp must be set before removal. Either one missing gives the same
        ' "not saved" message, built from the lower-cased singular table label.
        If Not _CodLocal.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabLOCAISSingular").ToLower))
        End If


        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(TeldeRex.ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), TeldeRex.ML.Valor("TabLOCAISSingular").ToLower))
        End If


        DBLocal.Remove(Me, Trans)
    End Sub
    ''' <remarks>Esta funcao nao salva o objeto. Apenas atribui valores</remarks>
    Public Function DadosFromHospital(ByVal CodHospital As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        ' The hospital is read inside the caller's transaction. If it is not found, the method
        ' returns False and leaves this object unchanged.
        Dim BOH As New BOHospital
        Dim ret As Boolean = BOH.Carrega(CodHospital, Trans)
        If ret Then
            ' Fields are copied through the public setters, so their length limits apply and an
            ' oversized hospital value throws part way through the copy.
            Me.CodHospital = CodHospital
            Endereco = BOH.Endereco
            Numeral = BOH.Numeral
            Referencia = BOH.Referencia
            CodBairro = BOH.CodBairro
            FoneContato = BOH.Telefone

            ' The hospital's InfoGPS instance is shared by reference, not copied.
            SetInfoGPS(BOH.InfoGPS)
            ' With hospital coordinates the GPS state becomes AtualizadoCadastro with quality
            ' Cadastro. Without them, the quality is cleared and the state becomes NãoAtualizado.
            If Not InfoGPS Is Nothing Then
                GPSSituacao = eGPSSituacao.AtualizadoCadastro
                GpsQualidade = eGPSQualidade.Cadastro
            Else
                GpsQualidade = Nothing
                GPSSituacao = eGPSSituacao.NãoAtualizado
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Rewrites a stored record's GPS fields from a geocoder answer and mirrors the quality onto
    ''' the Chamado's BOAndamento, when one exists, in a single transaction.
    ''' </summary>
    Public Shared Sub UpdateGPS(ByVal Cod As Integer, ByVal GPSSituacao As Integer, ByVal geocode As GeocoderResposta, Optional ByVal Trans As Object = Nothing, _
                                Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim bTransExterna As Boolean = False
        Try

            ' When no transaction is passed, this method opens one and alone decides whether to
            ' commit or roll it back. A caller-supplied transaction is left for the caller to
            ' finish.
            If Trans Is Nothing Then
                Trans = DBControl.CriaTransacao(UseDB)
            Else
                bTransExterna = True
            End If
            Dim BO As New BOLocal

            Dim BOand As New BOAndamento

            ' A missing record aborts the update with a fixed, non-localized message.
            If Not BO.Carrega(Cod, Trans) Then
                Throw New ApplicationException(String.Format("Local cod {0} não encontrado!", Cod.ToString))
            End If

            ' The BOAndamento is looked up only when UseDB is Producao. If the lookup fails, the
            ' andamento step is skipped rather than raising an error.
            If UseDB = eDatabases.Producao AndAlso Not BOand.CarregaAK1(BO.CodChamado, Trans) Then
                BOand = Nothing
            End If

            With BO
                .GPSSituacao = GPSSituacao
                .GpsQualidade = geocode.Qualidade
                ' A coordinate is stored only when the geocoder reported no error, returned a
                ' latitude and the new state is not NãoAtualizado. In any other case the InfoGPS
                ' is cleared.
                If String.IsNullOrWhiteSpace(geocode.Erro) And geocode.Latitude.HasValue AndAlso GPSSituacao <> eGPSSituacao.NãoAtualizado Then
                    .SetInfoGPS(New BOInfoGPS)
                    .InfoGPS.Marcador = New BOGPSCoordenada(geocode.Latitude.Value, geocode.Longitude.Value)
                    ' The marker radius comes from the geocoder quality, so a coarser result
                    ' produces the radius that Geocoder.Raio assigns to that quality.
                    .InfoGPS.raio = Geocoder.Raio(geocode.Qualidade)
                Else
                    .SetInfoGPS(Nothing)
                End If

                .Salva(Trans, True)
            End With
            If Not BOand Is Nothing Then
                ' The andamento is saved only if CarregaAK1 filled its CodChamado.
                If BOand.CodChamado.HasValue Then
                    BOand.GpsQualidade = geocode.Qualidade
                    BOand.Salva(Trans)

                End If
            End If

            ' Commits only when this method opened the transaction.
            If Not bTransExterna Then
                DBControl.FinalizaTransacao(Trans, True)
            End If
        Catch ex As Exception
            ' Rolls back only a transaction this method opened. Throw then rethrows the original
            ' exception with its stack trace.
            If Not Trans Is Nothing AndAlso Not bTransExterna Then
                DBControl.FinalizaTransacao(Trans, False)
            End If
            Throw
        End Try
    End Sub



    ''' <summary>
    ''' Same flow as the geocoder overload, but with explicit values. Here the only test is whether
    ''' Latitude has a value, and the state and quality are stored as given.
    ''' </summary>
    Public Shared Sub UpdateGPS(ByVal CodLocal As Integer, ByVal Latitude As Double?, ByVal Longitude As Double?, ByVal GPSSituacao As eGPSSituacao, ByVal Qualidade As eGPSQualidade, Optional ByVal Trans As Object = Nothing, _
                                Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        Dim bTransExterna As Boolean = False
        Try

            If Trans Is Nothing Then
                Trans = DBControl.CriaTransacao(UseDB)
            Else
                bTransExterna = True
            End If
            Dim BO As New BOLocal

            Dim BOand As New BOAndamento

            If Not BO.Carrega(CodLocal, Trans) Then
                Throw New ApplicationException(String.Format("Local cod {0} não encontrado!", CodLocal.ToString))
            End If

            If UseDB = eDatabases.Producao AndAlso Not BOand.CarregaAK1(BO.CodChamado, Trans) Then
                BOand = Nothing
            End If

            With BO
                .GPSSituacao = GPSSituacao
                .GpsQualidade = Qualidade
                ' A latitude alone decides whether a marker is built, whatever GPSSituacao is.
                If Latitude.HasValue Then
                    .SetInfoGPS(New BOInfoGPS)
                    .InfoGPS.Marcador = New BOGPSCoordenada(Latitude.Value, Longitude.Value)
                    .InfoGPS.raio = Geocoder.Raio(Qualidade)
                Else
                    .SetInfoGPS(Nothing)
                End If

                .Salva(Trans, True)
            End With
            If Not BOand Is Nothing Then
                If BOand.CodChamado.HasValue Then
                    BOand.GpsQualidade = Qualidade
                    BOand.Salva(Trans)

                End If
            End If

            If Not bTransExterna Then
                DBControl.FinalizaTransacao(Trans, True)
            End If
        Catch ex As Exception
            If Not Trans Is Nothing AndAlso Not bTransExterna Then
                DBControl.FinalizaTransacao(Trans, False)
            End If
            Throw
        End Try
    End Sub

    Public Function Clone() As BOLocal
        ' MemberwiseClone is shallow, so the copy shares the cached _refCod* objects, _InfoGPS and
        ' _ListaLocalEquipe with the source.
        Dim B As BOLocal = Me.MemberwiseClone
        ' The key, Tstamp, start and end times, forecast time and bed password are cleared, so the
        ' copy carries no identity or scheduling state from the source.
        B._CodLocal = Nothing
        B._Tstamp = Nothing
        B._HoraInicio = Nothing
        B._HoraFim = Nothing
        B.DatahoraPrevista = Nothing
        B._SenhaLeitoDestino = String.Empty
        Return B
    End Function

    ''' <summary>
    ''' Obtains a new password from DBLocal, stores it and saves the record, then returns the new
    ''' password.
    ''' </summary>
    Public Function GeraSenhaLeito() As String
        Dim senhaAnt As String = SenhaLeitoDestino
        Try
            ' Goes through the setter's 50-character limit and then Salva with no transaction, so
            ' every validation in Salva applies.
            SenhaLeitoDestino = DBLocal.GeraSenhaLeito(Me).ToString()
            Salva()
            Return SenhaLeitoDestino
        Catch ex As Exception
            ' On any failure the previous password is restored in memory before the exception is
            ' rethrown.
            SenhaLeitoDestino = senhaAnt
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the scheduling data in one production transaction. It returns True only when no
    ''' BODecisao existed yet for this record, which is the case in which the team list is
    ''' synchronized.
    ''' </summary>
    Public Function SalvaAgendamento(ByVal CodUsuarioLogado As Integer) As Boolean
        Dim Trans As Object = Nothing
        Dim GeraNovoAndamento As Boolean = False
        Try
            Trans = DBControl.CriaTransacao(eDatabases.Producao)
            ' For example, a list holding two teams sets True, while Nothing or an empty list sets
            ' False, before the record is saved.
            EquipesReservadas = Not ListaLocalEquipe Is Nothing AndAlso ListaLocalEquipe.Count > 0
            Salva(Trans)
            'verifica se não existe decisao para este local
            Dim dtDecisao As DataTable = BODecisao.CarregaDT(New FiltroDecisao With {.CodLocal = Me.CodLocal}, 0, Trans, eDatabases.Producao)

            ' Teams are synchronized only when there is no decision for this record yet.
            If dtDecisao.Rows.Count = 0 Then
                GeraNovoAndamento = True

                '1. registro local equipe
                Dim olistaEquipes As List(Of BOLocalEquipe) = BOLocalEquipe.CarregaArray(New FiltroLocalEquipe With {.CodLocal = CodLocal}, 0, Trans).ToList
                'exclui outras equipes para este local
                If ListaLocalEquipe Is Nothing Then
                    ListaLocalEquipe = New List(Of BOLocalEquipe)
                End If
                ' Stored teams whose CodEquipe is absent from the requested list are removed from
                ' the database.
                olistaEquipes.Where(Function(x) Not ListaLocalEquipe.Exists(Function(y) y.CodEquipe = x.CodEquipe)).ToList.ForEach(Sub(x) x.Remove(Trans))
                'salva as selecionadas
                For Each equipe As BOLocalEquipe In ListaLocalEquipe
                    ' Requested teams are matched to stored ones by CodEquipe alone.
                    Dim equipeExist As BOLocalEquipe = olistaEquipes.FirstOrDefault(Function(x) x.CodEquipe = equipe.CodEquipe)
                    If Not equipeExist Is Nothing Then
                        ' An existing team is saved again only when its EquipeRestrita flag
                        ' changed.
                        If BOMisc.Mudou(equipeExist.EquipeRestrita, equipe.EquipeRestrita) Then
                            equipeExist.EquipeRestrita = equipe.EquipeRestrita
                            equipeExist.Salva(Trans)
                        End If
                    Else
                        ' A requested team that is not yet stored is saved as new.
                        equipe.Salva(Trans)
                    End If
                Next ' equipes

            End If


            '2. atualiza andamentos do chamado
            Dim objAnd As New BOAndamento()
            ' The andamento is updated only if one is found for CodChamado.
            If objAnd.CarregaAK1(CodChamado, Trans) Then
                'Se retornar agendamento e Datahora prevista < hora atual, ignora data para nao exibir ultima datahora Prevista
                If (Me.Retornar = elocalRetorno.Previsto AndAlso Me.DatahoraPrevista.Value < BOMisc.DataHoraAtual()) Then
                    objAnd.DatahoraPrevista = BOMisc.DataHoraAtual()
                Else
                    objAnd.DatahoraPrevista = Me.DatahoraPrevista
                End If

                ' For an Encerrado Chamado, the andamento text is set from the Retornar value.
                If Not Chamado Is Nothing AndAlso Chamado.Situacao = eSituacaoChamado.Encerrado Then
                    objAnd.SituacaoStr = BOLocalEnumRetorno.Valor2Texto(Me.Retornar)
                End If
                objAnd.EquipeReservada = Me.EquipesReservadas
                objAnd.Salva(Trans)

            End If

            '2. atualiza situação do chamado
            If Me.Retornar = elocalRetorno.Cancelado AndAlso Not Chamado Is Nothing AndAlso Chamado.Situacao = eSituacaoChamado.Encerrado Then


                '2.3. Verifica decisao Normal antes do fecha chamado
                Dim dtDecisoesExistentes() As BODecisao = BODecisao.CarregaArray(New FiltroDecisao With {.CodChamado = Me.CodChamado}, 0, Trans, eDatabases.Producao)
                ' This branch runs only when Retornar is Cancelado and the Chamado is Encerrado.
                ' It looks at every BODecisao of the Chamado.
                Dim decisao As BODecisao = Nothing
                If dtDecisoesExistentes.Any Then
                    ' The decision with the latest Datahora is the one used to close the Chamado.
                    decisao = dtDecisoesExistentes.OrderByDescending(Function(x) x.Datahora.Value).First
                End If

                If Not decisao Is Nothing Then
                    ' An event built from that decision's CodDecisao and CodEquipe performs the
                    ' closing inside the same transaction.
                    Dim ev As New BOEvento With {.CodDecisao = decisao.CodDecisao, .CodEquipe = decisao.CodEquipe}
                    ev.EncerraChamado(Trans)
                    '2.2. fecha chamado
                    Dim oCham As New BOChamado
                    ' The Chamado is loaded fresh inside the transaction, so the check sees the
                    ' state after EncerraChamado rather than the cached Chamado object.
                    If oCham.Carrega(Chamado.CodChamado.Value, Trans) Then
                        If oCham.Situacao = eSituacaoChamado.Encerrado Then
                            ' A system observation stamped with the logged-in user and the current
                            ' time records the closing.
                            Dim BOObs As New BOObservacao With {.CodChamado = Chamado.CodChamado.Value, .CodUsuario = CodUsuarioLogado, .Datahora = BOMisc.DataHoraAtual(), _
                                                                .Obs = TeldeRex.ML.Valor("frmChObservacoes.msg.004"), .TipoObservacao = eTipoObservacao.Sistema}
                            BOObs.Salva(Trans)
                        End If
                    End If
                End If
            End If

            ' Commit happens only after every step has succeeded.
            DBControl.FinalizaTransacao(Trans, True)
            Return GeraNovoAndamento
        Catch ex As Exception
            ' A failure during rollback is swallowed, so the exception that caused the rollback is
            ' the one rethrown.
            Try
                If Not Trans Is Nothing Then
                    DBControl.FinalizaTransacao(Trans, False)
                End If
            Catch

            End Try
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds the display text "[hospital name ]Cidade/Bairro - Endereco,Numeral Referencia". For
    ''' example, a record with no hospital gives "City/Center - Street A,10 near the square".
    ''' </summary>
    Public Overloads Function ToString(Optional ByVal Trans As Object = Nothing) As String
        Dim ret As New System.Text.StringBuilder
        If Me.CodHospital.HasValue Then
            Dim BOH As BOHospital
            ' With a transaction, the hospital is loaded fresh inside it. Without one, the lazy
            ' Hospital property is used.
            If Not Trans Is Nothing Then
                BOH = New BOHospital
                BOH.Carrega(CodHospital.Value, Trans)
                ret.AppendFormat("{0} ", BOH.Nome)

            Else
                BOH = Me.Hospital
                ret.AppendFormat("{0} ", BOH.Nome)

            End If
        End If
        ' Bairro and its Cidade are always read through the lazy property, whether or not Trans is
        ' given.
        ret.AppendFormat("{4}/{0} - {1},{2} {3}", Me.Bairro.Nome, Me.Endereco, Me.Numeral, Me.Referencia, Me.Bairro.Cidade.Nome)

        Return ret.ToString
    End Function
    ''' <summary>
    ''' Same text as ToString without the trailing Referencia. For example: "City/Center - Street
    ''' A,10".
    ''' </summary>
    Public Overloads Function ToStringSemReferencia(Optional ByVal Trans As Object = Nothing) As String
        Dim ret As New System.Text.StringBuilder
        If Me.CodHospital.HasValue Then
            Dim BOH As BOHospital
            If Not Trans Is Nothing Then
                BOH = New BOHospital
                BOH.Carrega(CodHospital.Value, Trans)
                ret.AppendFormat("{0} ", BOH.Nome)

            Else
                BOH = Me.Hospital
                ret.AppendFormat("{0} ", BOH.Nome)

            End If
        End If
        ret.AppendFormat("{3}/{0} - {1},{2}", Me.Bairro.Nome, Me.Endereco, Me.Numeral, Me.Bairro.Cidade.Nome)

        Return ret.ToString
    End Function
    Public Overloads Function ToStringPCR() As String
        ' Builds a comma-separated address. For example: "Street A, 10, Center, City - UF".
        Dim ret As New System.Text.StringBuilder(Me.Endereco)
        ' Numeral is appended only when it is not blank.
        If Not String.IsNullOrWhiteSpace(Numeral) Then
            ret.AppendFormat(", {0}", Me.Numeral)
        End If
        ' Bairro, Cidade and Uf are appended only when CodBairro is set, which avoids loading an
        ' empty Bairro.
        If Me.CodBairro.HasValue Then
            ret.AppendFormat(", {0}, {1} - {2}", Me.Bairro.Nome, Me.Bairro.Cidade.Nome, Me.Bairro.Cidade.Estado.Uf)
        End If
        Return ret.ToString
    End Function
    ''' <summary>
    ''' Retorna se coordenada informada esta dentro do local
    ''' </summary>
    ''' <remarks>Se local não possuir info gps, retorna false</remarks>
    Public Function Dentro(ponto As BOGPSCoordenada) As Boolean Implements IGeo.Dentro
        ' The containment test is delegated to InfoGPS, which uses its marker and radius.
        If Not Me.InfoGPS Is Nothing Then
            Return Me.InfoGPS.Dentro(ponto)
        End If
        Return False
    End Function
    ''' <remarks>Util para geração de copia de locais, sem os objetos de referencia carregados</remarks>
    Public Function Clona() As BOLocal
        ' Field-by-field copy that keeps CodLocal and Tstamp but leaves every _refCod* cache as
        ' Nothing. Fields not listed, such as _GpsQualidade, _EnderecoConfirmado, _FonteEndereco
        ' and _ListaLocalEquipe, keep their defaults in the copy.
        Dim retorno As New BOLocal With {._Apresentar = _Apresentar, ._CodLocal = _CodLocal, ._CodAmb = _CodAmb, ._CodBairro = _CodBairro, _
                                         ._CodChamado = _CodChamado, ._CodHospital = _CodHospital, ._CodSetup = _CodSetup, _
                                         ._CodTranspAereo = _CodTranspAereo, ._Contato = _Contato, ._ContatoFamiliar = _ContatoFamiliar, _
                                         ._CrmMedico = _CrmMedico, ._CustoAerea = _CustoAerea, ._CustoEquipe = _CustoEquipe, ._Datahora = _Datahora, _
                                         ._DatahoraPrevista = _DatahoraPrevista, ._DatahoraSenhaLeito = _DatahoraSenhaLeito, _
                                         ._DefaultDB = _DefaultDB, ._Endereco = _Endereco, ._EquipesReservadas = _EquipesReservadas, _
                                         ._Familiar = _Familiar, ._FoneAerea = _FoneAerea, ._FoneContato = _FoneContato, _
                                         ._FoneEquipe = _FoneEquipe, ._FoneFamiliar = _FoneFamiliar, ._FoneMedico = _FoneMedico, _
                                         ._FoneRespConfirmado = _FoneRespConfirmado, ._GpsPrecisao = _GpsPrecisao, ._GPSSituacao = _GPSSituacao, ._HoraFim = _HoraFim, ._HoraInicio = _HoraInicio, _
                                         ._Leito = _Leito, ._LeitoConfirmado = _LeitoConfirmado, ._Medico = _Medico, _
                                         ._Numeral = _Numeral, ._Orientacoes = _Orientacoes, ._Reagendavel = _Reagendavel, _
                                         ._Referencia = _Referencia, ._RespConfirmado = _RespConfirmado, _
                                         ._Retornar = _Retornar}
        retorno._SenhaLeitoDestino = _SenhaLeitoDestino
        retorno._UtilizarAerea = _UtilizarAerea
        retorno._UtilizarEquipe = _UtilizarEquipe
        retorno._Tstamp = _Tstamp
        ' The InfoGPS instance is shared with the source, not duplicated.
        retorno.SetInfoGPS(_InfoGPS)

        Return retorno
    End Function

    Public Shared Function CarregaArray(ByVal Filtro As FiltroLocal, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOLocal()
        ' Unlike CarregaDT, this always queries the Producao database.
        Return DBLocal.CarregaArray(Filtro, nMaxReg, Trans, eDatabases.Producao)
    End Function

End Class
