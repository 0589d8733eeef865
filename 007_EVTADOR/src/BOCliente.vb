' Holds one client record as a serializable business object. Each text property enforces a maximum
' length in its setter. Nullable properties carry codes and dates, and two lazily loaded
' properties turn the type and singular codes into their own objects. Loading, listing, counting,
' saving and removal are handed to DBCliente. Before that, Salva generates a code, fills a default
' type and checks required fields. A shared dictionary caches clients for lookups by code until it
' is cleared. SalvaComComplementos wraps Salva and the replacement of the client's addresses and
' phones in one transaction, and Salva must run first so the children can take its code.
Imports TeldeRex

<System.Serializable()> _
Public Class BOCliente

#Region "Propriedades"
    ''' <summary>
    ''' Database the object works against. It is Producao unless changed, and it is copied into the
    ''' TipoCliente object built below before that object loads.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return Me._DefaultDB
        End Get
        Set (ByVal Value As eDatabases)
            Me._DefaultDB = Value
        End Set
    End Property

    Protected Friend _Alergias As String
    Public Property Alergias() As String
        Get
            Return Me._Alergias
        End Get
        Set(ByVal value As String)
            ' Text setters in this class reject over-long values with an ApplicationException
            ' built from localized messages naming the column, the limit and the value, and the
            ' old value stays in place. Here 500 characters are stored and 501 throw. Callers must
            ' pass String.Empty rather than Nothing, since the check reads value.Length.
            If value.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColALERGIAS"), "500", value))
            End If
            Me._Alergias = value
        End Set
    End Property
    Protected Friend _Altura As String
    Public Property Altura() As String
        Get
            Return Me._Altura
        End Get
        Set(ByVal value As String)
            ' Six characters, so "1.75" or "175 cm" fit but "175.5cm" (seven) throws. The value is
            ' kept as text and never parsed here.
            If value.Length > 6 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColALTURA"), "6", value))
            End If
            Me._Altura = value
        End Set
    End Property
    Protected Friend _Bandeiras As String
    Public Property Bandeiras() As String
        Get
            Return Me._Bandeiras
        End Get
        Set(ByVal value As String)
            ' Each character of Bandeiras is one flag position read by PegaBandeiras and
            ' DecideCategoriaAtencao, so this limit allows at most ten positions. PegaBandeiras
            ' counts any character other than "0", while DecideCategoriaAtencao looks only for
            ' "1".
            If value.Length > 10 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColBANDEIRAS"), "10", value))
            End If
            Me._Bandeiras = value
        End Set
    End Property
    Private _BandeirasVigencia As Nullable(Of Boolean)
    Public Property BandeirasVigencia() As Nullable(Of Boolean)
        Get
            Return _BandeirasVigencia
        End Get
        Set(ByVal value As Nullable(Of Boolean))
            _BandeirasVigencia = value
        End Set
    End Property

    ''' <summary>
    ''' Ten inclusion/exclusion date pairs follow, suffixed 1 to 10. None is validated or compared
    ''' with its partner here.
    ''' </summary>
    Protected Friend _DataInclusao_Band1 As Nullable(Of DateTime)
    Public Property DataInclusao_Band1() As Nullable(Of DateTime)
        Get
            Return Me._DataInclusao_Band1
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataInclusao_Band1 = Value
        End Set
    End Property
    Protected Friend _DataExclusao_Band1 As Nullable(Of DateTime)
    Public Property DataExclusao_Band1() As Nullable(Of DateTime)
        Get
            Return Me._DataExclusao_Band1
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataExclusao_Band1 = Value
        End Set
    End Property
    Protected Friend _DataInclusao_Band2 As Nullable(Of DateTime)
    Public Property DataInclusao_Band2() As Nullable(Of DateTime)
        Get
            Return Me._DataInclusao_Band2
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataInclusao_Band2 = Value
        End Set
    End Property
    Protected Friend _DataExclusao_Band2 As Nullable(Of DateTime)
    Public Property DataExclusao_Band2() As Nullable(Of DateTime)
        Get
            Return Me._DataExclusao_Band2
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataExclusao_Band2 = Value
        End Set
    End Property
    Protected Friend _DataInclusao_Band3 As Nullable(Of DateTime)
    Public Property DataInclusao_Band3() As Nullable(Of DateTime)
        Get
            Return Me._DataInclusao_Band3
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataInclusao_Band3 = Value
        End Set
    End Property
    Protected Friend _DataExclusao_Band3 As Nullable(Of DateTime)
    Public Property DataExclusao_Band3() As Nullable(Of DateTime)
        Get
            Return Me._DataExclusao_Band3
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataExclusao_Band3 = Value
        End Set
    End Property
    Protected Friend _DataInclusao_Band4 As Nullable(Of DateTime)
    Public Property DataInclusao_Band4() As Nullable(Of DateTime)
        Get
            Return Me._DataInclusao_Band4
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataInclusao_Band4 = Value
        End Set
    End Property
    Protected Friend _DataExclusao_Band4 As Nullable(Of DateTime)
    Public Property DataExclusao_Band4() As Nullable(Of DateTime)
        Get
            Return Me._DataExclusao_Band4
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataExclusao_Band4 = Value
        End Set
    End Property
    Protected Friend _DataInclusao_Band5 As Nullable(Of DateTime)
    Public Property DataInclusao_Band5() As Nullable(Of DateTime)
        Get
            Return Me._DataInclusao_Band5
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataInclusao_Band5 = Value
        End Set
    End Property
    Protected Friend _DataExclusao_Band5 As Nullable(Of DateTime)
    Public Property DataExclusao_Band5() As Nullable(Of DateTime)
        Get
            Return Me._DataExclusao_Band5
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataExclusao_Band5 = Value
        End Set
    End Property
    Protected Friend _DataInclusao_Band6 As Nullable(Of DateTime)
    Public Property DataInclusao_Band6() As Nullable(Of DateTime)
        Get
            Return Me._DataInclusao_Band6
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataInclusao_Band6 = Value
        End Set
    End Property
    Protected Friend _DataExclusao_Band6 As Nullable(Of DateTime)
    Public Property DataExclusao_Band6() As Nullable(Of DateTime)
        Get
            Return Me._DataExclusao_Band6
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataExclusao_Band6 = Value
        End Set
    End Property
    Protected Friend _DataInclusao_Band7 As Nullable(Of DateTime)
    Public Property DataInclusao_Band7() As Nullable(Of DateTime)
        Get
            Return Me._DataInclusao_Band7
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataInclusao_Band7 = Value
        End Set
    End Property
    Protected Friend _DataExclusao_Band7 As Nullable(Of DateTime)
    Public Property DataExclusao_Band7() As Nullable(Of DateTime)
        Get
            Return Me._DataExclusao_Band7
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataExclusao_Band7 = Value
        End Set
    End Property
    Protected Friend _DataInclusao_Band8 As Nullable(Of DateTime)
    Public Property DataInclusao_Band8() As Nullable(Of DateTime)
        Get
            Return Me._DataInclusao_Band8
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataInclusao_Band8 = Value
        End Set
    End Property
    Protected Friend _DataExclusao_Band8 As Nullable(Of DateTime)
    Public Property DataExclusao_Band8() As Nullable(Of DateTime)
        Get
            Return Me._DataExclusao_Band8
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataExclusao_Band8 = Value
        End Set
    End Property
    Protected Friend _DataInclusao_Band9 As Nullable(Of DateTime)
    Public Property DataInclusao_Band9() As Nullable(Of DateTime)
        Get
            Return Me._DataInclusao_Band9
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataInclusao_Band9 = Value
        End Set
    End Property
    Protected Friend _DataExclusao_Band9 As Nullable(Of DateTime)
    Public Property DataExclusao_Band9() As Nullable(Of DateTime)
        Get
            Return Me._DataExclusao_Band9
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataExclusao_Band9 = Value
        End Set
    End Property
    Protected Friend _DataInclusao_Band10 As Nullable(Of DateTime)
    Public Property DataInclusao_Band10() As Nullable(Of DateTime)
        Get
            Return Me._DataInclusao_Band10
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataInclusao_Band10 = Value
        End Set
    End Property
    Protected Friend _DataExclusao_Band10 As Nullable(Of DateTime)
    Public Property DataExclusao_Band10() As Nullable(Of DateTime)
        Get
            Return Me._DataExclusao_Band10
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataExclusao_Band10 = Value
        End Set
    End Property
    ''' <summary>
    ''' Generic text fields are limited to 50 characters for Campo1 and 100 for Campo2 and Campo8 to
    ''' Campo12. The numeric and date fields Campo3 to Campo7 come further down.
    ''' </summary>
    Protected Friend _Campo1 As String
    Public Property Campo1() As String
        Get
            Return Me._Campo1
        End Get
        Set(ByVal value As String)
            If value.Length > 50 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColCAMPO1"), "50", value))
            End If
            Me._Campo1 = value
        End Set
    End Property
    Protected Friend _Campo2 As String
    Public Property Campo2() As String
        Get
            Return Me._Campo2
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColCAMPO2"), "100", value))
            End If
            Me._Campo2 = value
        End Set
    End Property
    Protected Friend _Campo8 As String
    Public Property Campo8() As String
        Get
            Return Me._Campo8
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColCAMPO8"), "100", value))
            End If
            Me._Campo8 = value
        End Set
    End Property
    Protected Friend _Campo9 As String
    Public Property Campo9() As String
        Get
            Return Me._Campo9
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColCAMPO9"), "100", value))
            End If
            Me._Campo9 = value
        End Set
    End Property
    Protected Friend _Campo10 As String
    Public Property Campo10() As String
        Get
            Return Me._Campo10
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColCAMPO10"), "100", value))
            End If
            Me._Campo10 = value
        End Set
    End Property
    Protected Friend _Campo11 As String
    Public Property Campo11() As String
        Get
            Return Me._Campo11
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColCAMPO11"), "100", value))
            End If
            Me._Campo11 = value
        End Set
    End Property
    Protected Friend _Campo12 As String
    Public Property Campo12() As String
        Get
            Return Me._Campo12
        End Get
        Set(ByVal value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColCAMPO12"), "100", value))
            End If
            Me._Campo12 = value
        End Set
    End Property
    ''' <summary>
    ''' Campo3 to Campo7 accept any value, Nothing included, with no checks.
    ''' </summary>
    Protected Friend _Campo3 As Nullable(Of Int32)
    Public Property Campo3() As Nullable(Of Int32)
        Get
            Return Me._Campo3
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            Me._Campo3 = Value
        End Set
    End Property
    Protected Friend _Campo4 As Nullable(Of DateTime)
    Public Property Campo4() As Nullable(Of DateTime)
        Get
            Return Me._Campo4
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._Campo4 = Value
        End Set
    End Property
    Protected Friend _Campo5 As Nullable(Of DateTime)
    Public Property Campo5() As Nullable(Of DateTime)
        Get
            Return Me._Campo5
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._Campo5 = Value
        End Set
    End Property
    Protected Friend _Campo6 As Nullable(Of DateTime)
    Public Property Campo6() As Nullable(Of DateTime)
        Get
            Return Me._Campo6
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._Campo6 = Value
        End Set
    End Property
    Protected Friend _Campo7 As Nullable(Of DateTime)
    Public Property Campo7() As Nullable(Of DateTime)
        Get
            Return Me._Campo7
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._Campo7 = Value
        End Set
    End Property
    Protected Friend _CirurgiasRealizadas As String
    Public Property CirurgiasRealizadas() As String
        Get
            Return Me._CirurgiasRealizadas
        End Get
        Set(ByVal value As String)
            If value.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColCIRURGIAS_REALIZADAS"), "500", value))
            End If
            Me._CirurgiasRealizadas = value
        End Set
    End Property
    ''' <summary>
    ''' Numeric key of the record. Remove refuses to run while it has no value, and Salva generates
    ''' a CodCliente only when both this and CodCliente are empty.
    ''' </summary>
    Protected Friend _CodCl As Nullable(Of Int32)
    Public Property CodCl() As Nullable(Of Int32)
        Get
            Return Me._CodCl
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            Me._CodCl = Value
        End Set
    End Property
    ''' <summary>
    ''' Text code used by Carrega(String), CarregaAK1, the cache lookup and the child addresses and
    ''' phones. Codes that Salva generates are numeric strings.
    ''' </summary>
    Protected Friend _CodCliente As String
    Public Property CodCliente() As String
        Get
            Return Me._CodCliente
        End Get
        Set(ByVal value As String)
            If value.Length > 25 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColCOD_CLIENTE"), "25", value))
            End If
            Me._CodCliente = value
        End Set
    End Property
    Protected Friend _CodTipoCl As Nullable(Of Int32)
    Public Property CodTipoCl() As Nullable(Of Int32)
        Get
            Return Me._CodTipoCl
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            Me._CodTipoCl = Value
        End Set
    End Property
    ''' <summary>
    ''' Cached BOTipoCliente resolved from _CodTipoCl. Carrega and ZeraObjeto set it to Nothing, so
    ''' the next TipoCliente read rebuilds it.
    ''' </summary>
    Protected Friend _refCodTipoCl As BOTipoCliente
    Public ReadOnly Property TipoCliente() As BOTipoCliente
        Get
            ' A reload is needed when nothing is cached, when no type code is set, when the cached
            ' object has no code of its own, or when its code differs from _CodTipoCl. For
            ' example, cached type 3 with _CodTipoCl now 5 reloads, while 3 and 3 returns the
            ' cached object with no load.
            Dim carrega As Boolean = False
            If _refCodTipoCl Is Nothing Then
                _refCodTipoCl = New BOTipoCliente
                _refCodTipoCl.CurrentDB = _DefaultDB
                carrega = True
            End If
            ' The Not carrega guards stop later checks once a reload is already decided. The
            ' cached object is non-null from here on, so reading its CodTipoCl is fine.
            If Not carrega And Not _CodTipoCl.HasValue Then carrega = True
            If Not carrega And Not _refCodTipoCl.CodTipoCl.HasValue Then carrega = True
            If Not carrega Then
                ' Both codes are known to have values at this point, so .Value cannot throw.
                If _refCodTipoCl.CodTipoCl.Value <> _CodTipoCl.Value Then carrega = True
            End If

            If carrega Then
                ' With no type code there is nothing to load, so a blank object is returned. It
                ' has no code, so every later read takes this branch again.
                If Not _CodTipoCl.HasValue Then
                    _refCodTipoCl = New BOTipoCliente
                    _refCodTipoCl.CurrentDB = _DefaultDB
                Else
                    _refCodTipoCl.CurrentDB = _DefaultDB
                    ' The existing object is reloaded in place, so callers still holding the
                    ' earlier TipoCliente see its contents change.
                    _refCodTipoCl.Carrega(_CodTipoCl.Value, Nothing)
                End If
            End If

            Return _refCodTipoCl
        End Get
    End Property
    Protected Friend _CpfCnpj As String
    Public Property CpfCnpj() As String
        Get
            Return Me._CpfCnpj
        End Get
        Set(ByVal value As String)
            ' Sixteen characters at most. Whether Salva demands this field depends on the client
            ' type's Pf, Pj and DireitoEscrita values.
            If value.Length > 16 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColCPF_CNPJ"), "16", value))
            End If
            Me._CpfCnpj = value
        End Set
    End Property
    Protected Friend _DataAtualizacao As Nullable(Of DateTime)
    Public Property DataAtualizacao() As Nullable(Of DateTime)
        Get
            Return Me._DataAtualizacao
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataAtualizacao = Value
        End Set
    End Property
    Protected Friend _DataExclusao As Nullable(Of DateTime)
    Public Property DataExclusao() As Nullable(Of DateTime)
        Get
            Return Me._DataExclusao
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataExclusao = Value
        End Set
    End Property
    Protected Friend _DataInclusao As Nullable(Of DateTime)
    Public Property DataInclusao() As Nullable(Of DateTime)
        Get
            Return Me._DataInclusao
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataInclusao = Value
        End Set
    End Property
    Protected Friend _DataNasc As Nullable(Of DateTime)
    Public Property DataNasc() As Nullable(Of DateTime)
        Get
            Return Me._DataNasc
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._DataNasc = Value
        End Set
    End Property
    Protected Friend _Doencas As String
    Public Property Doencas() As String
        Get
            Return Me._Doencas
        End Get
        Set(ByVal value As String)
            If value.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColDOENCAS"), "500", value))
            End If
            Me._Doencas = value
        End Set
    End Property
    Protected Friend _EstCivil As String
    Public Property EstCivil() As String
        Get
            Return Me._EstCivil
        End Get
        Set(ByVal value As String)
            ' EstCivil and Sexo hold one character. Salva further limits Sexo to M or F for
            ' person-type clients.
            If value.Length > 1 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColEST_CIVIL"), "1", value))
            End If
            Me._EstCivil = value
        End Set
    End Property
    Protected Friend _FiliacaoMae As String
    Public Property FiliacaoMae() As String
        Get
            Return Me._FiliacaoMae
        End Get
        Set(ByVal value As String)
            If value.Length > 60 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColFILIACAO_MAE"), "60", value))
            End If
            Me._FiliacaoMae = value
        End Set
    End Property
    Protected Friend _FiliacaoPai As String
    Public Property FiliacaoPai() As String
        Get
            Return Me._FiliacaoPai
        End Get
        Set(ByVal value As String)
            If value.Length > 60 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColFILIACAO_PAI"), "60", value))
            End If
            Me._FiliacaoPai = value
        End Set
    End Property
    Protected Friend _HospitaisAtendimento As String
    Public Property HospitaisAtendimento() As String
        Get
            Return Me._HospitaisAtendimento
        End Get
        Set(ByVal value As String)
            If value.Length > 60 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColHOSPITAIS_ATENDIMENTO"), "60", value))
            End If
            Me._HospitaisAtendimento = value
        End Set
    End Property
    Protected Friend _Hospitalizacao As String
    Public Property Hospitalizacao() As String
        Get
            Return Me._Hospitalizacao
        End Get
        Set(ByVal value As String)
            If value.Length > 200 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColHOSPITALIZACAO"), "200", value))
            End If
            Me._Hospitalizacao = value
        End Set
    End Property
    Protected Friend _MedicamentosUso As String
    Public Property MedicamentosUso() As String
        Get
            Return Me._MedicamentosUso
        End Get
        Set(ByVal value As String)
            If value.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColMEDICAMENTOS_USO"), "500", value))
            End If
            Me._MedicamentosUso = value
        End Set
    End Property
    Protected Friend _MedicosAtendimento As String
    Public Property MedicosAtendimento() As String
        Get
            Return Me._MedicosAtendimento
        End Get
        Set(ByVal value As String)
            If value.Length > 60 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColMEDICOS_ATENDIMENTO"), "60", value))
            End If
            Me._MedicosAtendimento = value
        End Set
    End Property
    Protected Friend _Nome As String
    Public Property Nome() As String
        Get
            Return Me._Nome
        End Get
        Set(ByVal value As String)
            If value.Length > 60 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColNOME"), "60", value))
            End If
            Me._Nome = value
        End Set
    End Property
    Protected Friend _NomeAlt As String
    Public Property NomeAlt() As String
        Get
            Return Me._NomeAlt
        End Get
        Set(ByVal value As String)
            If value.Length > 60 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColNOME_ALT"), "60", value))
            End If
            Me._NomeAlt = value
        End Set
    End Property
    Protected Friend _NroVidas As Nullable(Of Int32)
    Public Property NroVidas() As Nullable(Of Int32)
        Get
            Return Me._NroVidas
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            Me._NroVidas = Value
        End Set
    End Property
    Protected Friend _Peso As String
    Public Property Peso() As String
        Get
            Return Me._Peso
        End Get
        Set(ByVal value As String)
            If value.Length > 6 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColPESO"), "6", value))
            End If
            Me._Peso = value
        End Set
    End Property
    Protected Friend _Profissao As String
    Public Property Profissao() As String
        Get
            Return Me._Profissao
        End Get
        Set(ByVal value As String)
            If value.Length > 60 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColPROFISSAO"), "60", value))
            End If
            Me._Profissao = value
        End Set
    End Property
    Protected Friend _Religiao As String
    Public Property Religiao() As String
        Get
            Return Me._Religiao
        End Get
        Set(ByVal value As String)
            If value.Length > 30 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColRELIGIAO"), "30", value))
            End If
            Me._Religiao = value
        End Set
    End Property
    Protected Friend _Sexo As String
    Public Property Sexo() As String
        Get
            Return Me._Sexo
        End Get
        Set(ByVal value As String)
            If value.Length > 1 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmClientesColSEXO"), "1", value))
            End If
            Me._Sexo = value
        End Set
    End Property
    ''' <summary>
    ''' Key that the Singular property resolves into a BOSingular.
    ''' </summary>
    Protected Friend _CodSingular As Nullable(Of Int32)
    Public Property CodSingular() As Nullable(Of Int32)
        Get
            Return Me._CodSingular
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            Me._CodSingular = Value
        End Set
    End Property
    Protected Friend _refCodSingular As BOSingular
    Public ReadOnly Property Singular() As BOSingular
        Get
            ' The reload rules are the same as in TipoCliente, compared on _CodSingular and the
            ' cached object's CodSingular. A missing code yields a blank BOSingular each time.
            Dim carrega As Boolean = False
            If _refCodSingular Is Nothing Then
                _refCodSingular = New BOSingular
                carrega = True
            End If
            If Not carrega And Not _CodSingular.HasValue Then carrega = True
            If Not carrega And Not _refCodSingular.CodSingular.HasValue Then carrega = True
            If Not carrega Then
                If _refCodSingular.CodSingular.Value <> _CodSingular.Value Then carrega = True
            End If

            If carrega Then
                If Not _CodSingular.HasValue Then
                    _refCodSingular = New BOSingular
                Else
                    _refCodSingular.Carrega(_CodSingular.Value, Nothing)
                End If
            End If

            Return _refCodSingular
        End Get
    End Property

#End Region 'Propriedades

    ''' <summary>
    ''' Resets the record to its empty state. Text goes to String.Empty, because Salva tests text
    ''' with = String.Empty and the setters read Length. Codes and dates go to Nothing. Both cached
    ''' references go to Nothing, so the lazy properties load afresh. CurrentDB is left as it is.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Alergias = String.Empty
        _Altura = String.Empty
        _Bandeiras = String.Empty
        _Campo1 = String.Empty
        _Campo2 = String.Empty
        _Campo8 = String.Empty
        _Campo9 = String.Empty
        _Campo10 = String.Empty
        _Campo11 = String.Empty
        _Campo12 = String.Empty
        _Campo3 = Nothing
        _Campo4 = Nothing
        _Campo5 = Nothing
        _Campo6 = Nothing
        _Campo7 = Nothing
        _CirurgiasRealizadas = String.Empty
        _CodCl = Nothing
        _CodCliente = String.Empty
        _CodTipoCl = Nothing
        _refCodTipoCl = Nothing
        _CpfCnpj = String.Empty
        _DataAtualizacao = Nothing
        _DataExclusao = Nothing
        _DataInclusao = Nothing
        _DataNasc = Nothing
        _Doencas = String.Empty
        _EstCivil = String.Empty
        _FiliacaoMae = String.Empty
        _FiliacaoPai = String.Empty
        _HospitaisAtendimento = String.Empty
        _Hospitalizacao = String.Empty
        _MedicamentosUso = String.Empty
        _MedicosAtendimento = String.Empty
        _Nome = String.Empty
        _NomeAlt = String.Empty
        _NroVidas = Nothing
        _Peso = String.Empty
        _Profissao = String.Empty
        _Religiao = String.Empty
        _Sexo = String.Empty
        _CodSingular = Nothing
        _refCodSingular = Nothing

        ' The band values are cleared through their properties, which store Nothing unchanged.
        BandeirasVigencia = Nothing

        DataInclusao_Band1 = Nothing
        DataExclusao_Band1 = Nothing
        DataInclusao_Band2 = Nothing
        DataExclusao_Band2 = Nothing
        DataInclusao_Band3 = Nothing
        DataExclusao_Band3 = Nothing
        DataInclusao_Band4 = Nothing
        DataExclusao_Band4 = Nothing
        DataInclusao_Band5 = Nothing
        DataExclusao_Band5 = Nothing
        DataInclusao_Band6 = Nothing
        DataExclusao_Band6 = Nothing
        DataInclusao_Band7 = Nothing
        DataExclusao_Band7 = Nothing
        DataInclusao_Band8 = Nothing
        DataExclusao_Band8 = Nothing
        DataInclusao_Band9 = Nothing
        DataExclusao_Band9 = Nothing
        DataInclusao_Band10 = Nothing
        DataExclusao_Band10 = Nothing

    End Sub


    ''' <summary>
    ''' Loads by numeric key through DBCliente and returns its Boolean as given. Both cached
    ''' references are then dropped, so TipoCliente and Singular follow the newly loaded codes on
    ''' their next read.
    ''' </summary>
    Public Function Carrega(ByVal CodCl As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim ret As Boolean = DBCliente.Carrega(Me, CodCl, Trans)
        _refCodTipoCl = Nothing
        _refCodSingular = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Loads by text code through the same DBCliente call as CarregaAK1 with no filter, then drops
    ''' the cached client type.
    ''' </summary>
    Public Function Carrega(ByVal CodCliente As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim ret As Boolean = CBool(DBCliente.CarregaAK1(Me, CodCliente, Trans, Nothing))
        _refCodTipoCl = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Unlike Carrega(String), this takes a filter and leaves both cached references untouched.
    ''' Salva uses it to test whether a candidate code already exists.
    ''' </summary>
    Public Function CarregaAK1(ByVal FiltroCodCliente As String, Optional ByVal Trans As Object = Nothing, Optional ByVal Filtro As FiltroCliente = Nothing) As Boolean
        Return CBool(DBCliente.CarregaAK1(Me, FiltroCodCliente, Trans, Filtro))
    End Function

    ''' <summary>
    ''' Builds one BOBandeira for each non-zero character of Bandeiras. It passes the zero-based
    ''' character index to BOBandeira.CarregaAK1 and keeps only the flags that load. For "1001" it
    ''' tries indexes 0 and 3, and an empty Bandeiras gives an empty list.
    ''' </summary>
    Public Function PegaBandeiras() As List(Of BOBandeira)
        Dim lista As New List(Of BOBandeira)

        Dim i As Integer = 0
        For Each b As Char In Bandeiras
            If b <> "0"c Then
                Dim Bandeira As New BOBandeira
                If Bandeira.CarregaAK1(i, Nothing) Then
                    lista.Add(Bandeira)
                End If
            End If
            ' The index advances for every character, zero or not, so each flag keeps the index of
            ' its place in the string.
            i += 1
        Next

        Return lista
    End Function


    ''' <summary>
    ''' Shared by all instances and guarded by ObjLock. It maps a client code to a loaded BOCliente
    ''' and is filled in one bulk load when CarregaAK1Cache finds it missing or empty.
    ''' </summary>
    Private Shared CacheItems As Dictionary(Of String, BOCliente) = New Dictionary(Of String, BOCliente)
    Private Shared ObjLock As New Object
    ''' <summary>
    ''' Swaps in a fresh empty dictionary, so the next CarregaAK1Cache call loads again through
    ''' DBCliente.
    ''' </summary>
    Public Shared Sub LimpaCache()
        SyncLock ObjLock
            CacheItems = New Dictionary(Of String, BOCliente)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Clears and drops the dictionary only when it holds entries, and CarregaAK1Cache recreates it
    ''' on next use. An empty dictionary is left in place.
    ''' </summary>
    Public Shared Sub LiberaMemoria()
        SyncLock ObjLock
            If Not CacheItems Is Nothing AndAlso CacheItems.Count > 0 Then
                CacheItems.Clear()
                CacheItems = Nothing
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Looks up Filtro.CodCliente in the shared cache and hands back the cached instance itself
    ''' through oCliente, so changes made to it are seen by every later caller. Filtro must be given
    ''' because its CodCliente is read. Any exception is rethrown as an ApplicationException with
    ''' the original as inner exception.
    ''' </summary>
    Public Shared Function CarregaAK1Cache(ByVal Filtro As FiltroCliente, ByRef oCliente As BOCliente, Optional ByVal Trans As Object = Nothing) As Boolean
        Try
            If CacheItems Is Nothing Then LimpaCache()
            ' Only CodSingular and sListaCodSingular are copied, so the bulk load covers every
            ' client of those singulars, not the one code asked for. The call that triggers the
            ' load decides the contents until LimpaCache. For example, if the first call filters
            ' on singular 10, a later lookup of a client of singular 20 returns False.
            Dim FiltroCache As FiltroCliente = Nothing
            If Not Filtro Is Nothing Then
                FiltroCache = New FiltroCliente
                FiltroCache.CodSingular = Filtro.CodSingular
                FiltroCache.sListaCodSingular = Filtro.sListaCodSingular
            End If
            SyncLock ObjLock
                ' Checked again inside the lock, because another thread may have cleared or filled
                ' the dictionary after the unlocked check above.
                If CacheItems Is Nothing OrElse CacheItems.Count = 0 Then
                    CacheItems = DBCliente.CarregaAK1Cache(Nothing, FiltroCache)
                End If
                ' A code absent from the cache sets oCliente to Nothing and returns False, with no
                ' query for that single client.
                If CacheItems.ContainsKey(Filtro.CodCliente) Then
                    oCliente = CacheItems.Item(Filtro.CodCliente)
                    Return True
                Else
                    oCliente = Nothing
                    Return False
                End If
            End SyncLock
        Catch ex As Exception
            Throw New ApplicationException("Erro ao carregar o cache da lista de clientes.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Same as CarregaListaAK1Excecao with no exception list. DBCliente fills oList and receives
    ''' nMaxReg as given.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroCliente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBCliente.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' The exception list is passed through unchanged to DBCliente along with the filter and the
    ''' row limit.
    ''' </summary>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroCliente, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBCliente.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Fills derived values, validates, and only then hands the object to DBCliente.Salva. The code
    ''' and default type are filled before the required-field checks, so a new client that lacks
    ''' them can still pass. The client type must be known before the person and company rules run.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
            ' Only a record with neither key nor code gets a generated code. An existing record,
            ' or a new one given a code, keeps its own.
            If Not _CodCl.HasValue AndAlso _CodCliente = String.Empty Then
                Dim sb As New Text.StringBuilder()
                ' Takes the largest COD_CLIENTE that is made only of digits and is shorter than
                ' ten characters, then adds one. Other codes count as 0, and an empty table gives
                ' 1. The length limit keeps the cast within Int32, and NOT LIKE '%[^0-9]%' drops
                ' strings that ISNUMERIC accepts but that are not plain digits. Example: codes
                ' "12", "A7" and "0012345678" (ten characters) give 12 + 1 = 13. READPAST skips
                ' rows locked by other transactions.
                sb.AppendLine("SELECT ISNULL(MAX( ")
                sb.AppendLine("		CASE WHEN LEN(COD_CLIENTE) < 10 THEN ")
                sb.AppendLine("			CASE WHEN ISNUMERIC(COD_CLIENTE) = 1 AND COD_CLIENTE NOT LIKE '%[^0-9]%' THEN CAST(CAST(COD_CLIENTE AS DECIMAL) AS int) ELSE 0 END ")
                sb.AppendLine("			ELSE 0 END ")
                sb.AppendLine("		),0)+1 ")
                sb.AppendLine("FROM CLIENTES WITH (READPAST) ")
                ' The query always runs against Producao, whatever CurrentDB holds.
                Dim CodCliente As Integer = CInt(DBControl.ExecuteScalarData(sb.ToString, eDatabases.Producao))
                Dim oVerificaCliFinal As New BOCliente
                oVerificaCliFinal.CurrentDB = eDatabases.Producao
                ' The candidate rises until no client with that code loads, covering codes held by
                ' skipped locked rows or ignored by the query. If "13" already exists the code
                ' becomes "14", and so on. The test runs inside the caller's transaction when one
                ' is given.
                While oVerificaCliFinal.CarregaAK1(CodCliente.ToString, Trans, Nothing)
                    CodCliente = CodCliente + 1
                End While
                _CodCliente = CodCliente.ToString
            End If

            ' A missing type falls back to the configured CODTIPOCLICLIENTE parameter. If that
            ' parameter is absent or has no integer value, the required-type check below rejects
            ' the save.
            If Not _CodTipoCl.HasValue Then
                Dim parametros As New BOParametro
                If parametros.CarregaAK1(eParametros.CODTIPOCLICLIENTE, Nothing, Nothing) Then
                    Dim _Cod As Nullable(Of Int32) = parametros.ValorInt
                    If _Cod.HasValue Then
                        Me._CodTipoCl = _Cod.Value
                    End If
                End If
            End If

            ' NomeAlt defaults to Nome through its setter, before Nome itself is checked. An empty
            ' Nome therefore leaves NomeAlt empty and then fails just below.
            If NomeAlt = String.Empty Then
                NomeAlt = Nome
            End If

            ' Required fields are checked in the order Nome, Bandeiras, CodCliente, type. The
            ' first empty one throws and nothing is written.
            If _Nome = String.Empty Then
                Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClientesColNOME")))
            End If

            If _Bandeiras = String.Empty Then
                Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClientesColBANDEIRAS")))
            End If

            If _CodCliente = String.Empty Then
                Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClientesColCOD_CLIENTE")))
            End If

            If Not _CodTipoCl.HasValue Then
                Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClientesColCOD_TIPO_CL")))
            End If

            ' Loads the client type afresh instead of using the cached TipoCliente, so the rules
            ' below follow the stored type for the current code.
            Dim Tipo As New BOTipoCliente()
            Tipo.Carrega(Me._CodTipoCl.Value, Nothing)
            ' Person-type clients need a birth date and a Sexo of M or F. CpfCnpj is demanded only
            ' when the type's DireitoEscrita is set.
            If Tipo.Pf.HasValue Then
                If Tipo.Pf.Value Then
                    If Not _DataNasc.HasValue Then
                        Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClientesColDATA_NASC")))
                    End If

                    If _Sexo = String.Empty Then
                        Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClientesColSEXO")))
                    End If

                    ' ToUpper lets "m" and "f" through, and the stored value keeps the case it was
                    ' given.
                    If _Sexo.ToUpper <> "M" And _Sexo.ToUpper <> "F" Then
                        Throw New ApplicationException(ML.Valor("WCampoSexo"))
                    End If

                    If _CpfCnpj = String.Empty Then
                        If Tipo.DireitoEscrita Then
                            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClientesColCPF_CNPJ")))
                        End If
                    End If
                End If
            End If

        ' Company-type clients need only CpfCnpj, again only when DireitoEscrita is set. A type
        ' with both Pf and Pj true gets both rule sets, and a type with neither gets no extra
        ' checks.
        If Tipo.Pj.HasValue Then
            If Tipo.Pj.Value Then
                If _CpfCnpj = String.Empty Then
                    If Tipo.DireitoEscrita Then
                        Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmClientesColCPF_CNPJ")))
                    End If
                End If
            End If
        End If

        ' Reached only when every check passed. Trans is passed on, so the write can join the
        ' transaction of SalvaComComplementos.
        DBCliente.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' A record with no CodCl has not been saved and cannot be removed. The message uses the
    ''' localized singular table label in lower case.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodCl.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCLIENTESSingular").ToLower))
        End If
        DBCliente.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Returns Nothing, not an empty table, when the viewer credentials do not validate; otherwise
    ''' it returns the filtered table from DBCliente.
    ''' </summary>
    Public Shared Function CarregaDTViewer(ByVal Usuario As String, ByVal Senha As String, ByVal Filtro As FiltroCliente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
        If BOUsuario.ValidaUsuarioViewer(Usuario, Senha) Is Nothing Then Return Nothing

        Return DBCliente.CarregaDTViewer(Filtro, nMaxReg, Trans, Nothing)
    End Function

    Public Shared Function CarregaDTImportador(ByVal Filtro As FiltroCliente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal dTable As System.Data.DataTable = Nothing) As System.Data.DataTable
        Return DBCliente.CarregaDTImportador(Filtro, nMaxReg, Trans, Nothing)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroCliente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
        Return DBCliente.CarregaDT(Filtro, nMaxReg, Trans, Nothing)
    End Function
    ''' <summary>
    ''' Always reads from Producao, regardless of any instance's CurrentDB.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroCliente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOCliente()
        Return DBCliente.CarregaArray(Filtro, nMaxReg, Trans, eDatabases.Producao)
    End Function
    Public Shared Function Conta(ByVal Filtro As FiltroCliente, Optional ByVal Trans As Object = Nothing) As Integer
        Return DBCliente.Conta(Filtro, Trans)
    End Function

    Public Shared Function PesquisaContadores(ByVal Filtro As FiltroCliente, Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
        Return DBCliente.PesquisaContadores(Filtro, Trans, Nothing)
    End Function

    Public Shared Function CarregaTabelaPrecos(periodo As String, codSingular As Integer) As System.Data.DataTable
        Return DBCliente.CarregaTabelaPrecos(periodo, codSingular)
    End Function

    ''' <summary>
    ''' Returns the attention category of the active flag with the lowest Ordem. Each BOBandeira in
    ''' the dictionary is tested at its 1-based Posicao in Bandeiras. A missing position, a position
    ''' past the end of the string, or a flag without CodCa is skipped. Example: with Bandeiras
    ''' "0110", flags at positions 2 and 3 whose categories have Ordem 5 and 2 give the Ordem 2
    ''' category, and a flag at position 6 is ignored. Empty Bandeiras, or no active flag, returns
    ''' Nothing.
    ''' </summary>
    Public Function DecideCategoriaAtencao(Optional dicBandeiras As Dictionary(Of Integer, BOBandeira) = Nothing) As BOCategoriaAtencao
        Dim RetBanda As BOCategoriaAtencao = Nothing
        ' Without a supplied dictionary, one is loaded on every call, so callers looping over many
        ' clients can pass one in to share it.
        If dicBandeiras Is Nothing Then dicBandeiras = BOBandeira.CarregaDicionario

        If Not String.IsNullOrEmpty(Bandeiras) Then
            Dim _Bandeiras As Char() = Bandeiras.ToCharArray
            For Each Bandeira In dicBandeiras.Values
                ' Comparing a Posicao that is Nothing yields a Boolean? with no value. The
                ' HasValue test below then skips that flag.
                Dim temVigencia As Nullable(Of Boolean) = Bandeira.Posicao <= _Bandeiras.Length
                If Not temVigencia.HasValue OrElse temVigencia.Value Then
                    If temVigencia.HasValue AndAlso _Bandeiras(Bandeira.Posicao.Value - 1) = "1" Then
                        If Bandeira.CodCa.HasValue Then
                            If RetBanda Is Nothing Then
                                RetBanda = Bandeira.CategoriaAtencao
                            Else
                                ' Only a strictly smaller Ordem replaces the current choice, so on
                                ' a tie the category met first in the dictionary's enumeration
                                ' wins.
                                If RetBanda.Ordem.Value > Bandeira.CategoriaAtencao.Ordem.Value Then
                                    RetBanda = Bandeira.CategoriaAtencao
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        Return RetBanda
    End Function


    ''' <summary>
    ''' MemberwiseClone copies fields shallowly, so the copy shares the cached TipoCliente and
    ''' Singular objects with the original. Assigning new values to the copy's own fields does not
    ''' affect the original.
    ''' </summary>
    Public Function Clone() As EVTADOR.BOCliente
        Return MyBase.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Saves the client and replaces its addresses and phones inside one Producao transaction.
    ''' Existing children found by CodCliente are removed, then each supplied child is given this
    ''' CodCliente and saved. Empty lists therefore delete all existing addresses or phones. Any
    ''' failure rolls everything back and rethrows the original exception.
    ''' </summary>
    Public Sub SalvaComComplementos(ByVal enderecos As List(Of BOEndereco), ByVal telefones As List(Of BOTelefone))
        Dim Trans As Object = Nothing
        Try
            Trans = DBControl.CriaTransacao(eDatabases.Producao)
            ' Salva runs first so that a generated CodCliente exists before the children are
            ' looked up and stamped with it.
            Salva(Trans)
            For Each Endereco In BOEndereco.CarregaArray(New FiltroEndereco() With {.CodCliente = CodCliente}, 0, Trans, eDatabases.Producao)
                Endereco.Remove(Trans)
            Next
            For Each Endereco In enderecos
                Endereco.CodCliente = CodCliente
                Endereco.Salva(Trans)
            Next
            For Each Telefone In BOTelefone.CarregaArray(New FiltroTelefone() With {.CodCliente = CodCliente}, 0, Trans, eDatabases.Producao)
                Telefone.Remove(Trans)
            Next
            For Each Telefone In telefones
                Telefone.CodCliente = CodCliente
                Telefone.Salva(Trans)
            Next
            ' Commits only after the client and both child lists were written without error.
            DBControl.FinalizaTransacao(Trans, True)
        Catch ex As Exception
            DBControl.FinalizaTransacao(Trans, False)
            Throw
        End Try
    End Sub


End Class
