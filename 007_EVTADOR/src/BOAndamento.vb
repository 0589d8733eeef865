' Holds one andamento record as nullable fields behind properties, with length checks on most text
' setters, and lazily loads the related BOChamado, BODecisao, BOLigacao and BORegiao objects from
' their code fields. Loading, saving, removal and table queries are handed to DBAndamento, which
' receives this instance. The instance loaders then drop the cached related objects, so the next
' read of a related property loads it again. Salva checks the required fields and turns a save
' into a removal when Situacao is Interrompido or Desativado. Shared helpers build result tables,
' update the andamento of a BOChamado when a BOPaciente is added, and count the distinct teams
' tied to a chamado.
Imports TeldeRex
Imports System.Text

Public Class BOAndamento

#Region "Variável(eis) FIXA(s)"
#Region "Variáveis de Campos do Banco de Dados"
    ''' <summary>
    ''' Database handed to every related object the lazy getters create or reload. Within this class
    ''' it is read only by those getters and CurrentDB, and ZeraObjeto leaves it unchanged.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    'Campos do Banco de Dados
    Protected Friend _Bairro As String
    Protected Friend _Cidade As String
    Protected Friend _CodAndamento As Nullable(Of Int32)
    Protected Friend _CodChamado As Nullable(Of Int32)
    ''' <summary>
    ''' Cache for the Chamado property. It is compared against _CodChamado on each read and is
    ''' cleared by Carrega, CarregaPRVCNN and ZeraObjeto so a stale object is not returned.
    ''' </summary>
    Protected Friend _refCodChamado As BOChamado    'Referencia
    Protected Friend _CodDecisao As Nullable(Of Int32)
    Protected Friend _refCodDecisao As BODecisao    'Referencia
    Protected Friend _CodDestino As Nullable(Of Int32)
    Protected Friend _CodLigacao As Nullable(Of Int32)
    Protected Friend _refCodLigacao As BOLigacao    'Referencia
    Protected Friend _CodOrigem As Nullable(Of Int32)
    Protected Friend _CodRegiao As Nullable(Of Int32)
    Protected Friend _refCodRegiao As BORegiao    'Referencia
    Protected Friend _DatahoraPrevista As Nullable(Of DateTime)
    Protected Friend _DecisaoStr As String
    Protected Friend _DecisaoVal As Nullable(Of Int32)
    Protected Friend _DescEvento As String
    Protected Friend _Descricao As String
    Protected Friend _Endereco As String
    Protected Friend _Equipe As String
    Protected Friend _EquipeReservada As Nullable(Of Boolean)
    Protected Friend _Evento As String
    Protected Friend _GpsQualidade As Nullable(Of Int32)
    Protected Friend _Gravidade As Nullable(Of Int32)
    Protected Friend _HoraInicio As Nullable(Of DateTime)
    Protected Friend _HorarioDecisao As Nullable(Of DateTime)
    Protected Friend _HorarioEvento As Nullable(Of DateTime)
    Protected Friend _Medico As String
    Protected Friend _Motivo As Nullable(Of Int32)
    Protected Friend _NomeRegiao As String
    Protected Friend _NrEquipes As Nullable(Of Int32)
    Protected Friend _NrPacientes As Nullable(Of Int32)
    Protected Friend _Numeral As String
    Protected Friend _Paciente1 As String
    Protected Friend _Pais As String
    Protected Friend _Referencia As String
    Protected Friend _Situacao As Nullable(Of Int32)
    Protected Friend _SituacaoStr As String
    Protected Friend _Tarm As String
    Protected Friend _TipoTransferencia As Nullable(Of Int32)
    ''' <summary>
    ''' Like the other fields here, _Tstamp is written directly by DBAndamento through Protected
    ''' Friend access, which skips the setter checks. Remove refuses to run while it has no value.
    ''' </summary>
    Protected Friend _Tstamp As Nullable(Of Int32)

#End Region  'Variáveis de Campos do Banco de Dados
#End Region    'Variável(eis) FIXA(s)


#Region "Métodos Especiais"
#Region "Property Set e Get"
    ''' <summary>
    ''' Changing this does not reload related objects already cached. The new value is applied only
    ''' when a lazy getter next decides to reload.
    ''' </summary>
    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

#Region "Específica dos Campos do Banco"
    Public Property Bairro As String
        Get
            Return (_Bairro)
        End Get
        Set(ByVal Valor As String)
            ' A value of exactly 50 characters is accepted and 51 throws. A Nothing value makes
            ' Length throw NullReferenceException before the check, and every length-checked
            ' setter below behaves the same way.
            If Valor.Length > 50 Then
                ' The message is built by formatting ML.Valor("WTamanhoMaiorQueOSuportado") with
                ' the column label, the limit as text and the rejected value. The field keeps its
                ' previous content.
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColBAIRRO"), "50", Valor))
            End If
            _Bairro = Valor
        End Set
    End Property
    Public Property Cidade As String
        Get
            Return (_Cidade)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 50 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColCIDADE"), "50", Valor))
            End If
            _Cidade = Valor
        End Set
    End Property
    Public Property CodAndamento As Nullable(Of Int32)
        Get
            Return (_CodAndamento)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _CodAndamento = Valor
        End Set
    End Property
    Public Property CodChamado As Nullable(Of Int32)
        Get
            Return (_CodChamado)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _CodChamado = Valor
        End Set
    End Property
    ''' <summary>
    ''' Returns the cached BOChamado, reloading it whenever the cache is missing, either code is
    ''' empty, or the codes differ. For example, with _CodChamado = 5 and a cached object holding 3,
    ''' the same instance is reloaded with 5. Callers holding the earlier reference therefore see it
    ''' change.
    ''' </summary>
    Public ReadOnly Property Chamado As BOChamado
        Get
            Dim bDoLoad As Boolean = False
            If _refCodChamado Is Nothing Then
                _refCodChamado = New BOChamado
                _refCodChamado.CurrentDB = _DefaultDB
                bDoLoad = True
            End If

            ' VB And does not short-circuit, but every operand here is safe to evaluate. A missing
            ' _CodChamado forces the reload branch, which then resets to an empty object.
            If Not bDoLoad And Not _CodChamado.HasValue Then
                bDoLoad = True
            End If

            If Not bDoLoad And Not _refCodChamado.CodChamado.HasValue Then
                bDoLoad = True
            End If
            If Not bDoLoad Then
                ' Reached only when both codes have values, so .Value cannot throw here.
                If _refCodChamado.CodChamado.Value <> _CodChamado.Value Then
                    bDoLoad = True
                End If
            End If

            If bDoLoad Then
                ' With no code, a brand-new empty BOChamado replaces the cache. Each read in this
                ' state returns a different instance.
                If Not _CodChamado.HasValue Then
                    _refCodChamado = New BOChamado
                    _refCodChamado.CurrentDB = _DefaultDB
                Else
                    _refCodChamado.CurrentDB = _DefaultDB
                    ' Loads into the existing instance, and the Boolean result of Carrega is not
                    ' checked. The returned object is whatever that call left in it.
                    _refCodChamado.Carrega(_CodChamado.Value, Nothing, Nothing)
                End If
            End If

            Return (_refCodChamado)
        End Get
    End Property
    Public Property CodDecisao As Nullable(Of Int32)
        Get
            Return (_CodDecisao)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _CodDecisao = Valor
        End Set
    End Property
    ''' <summary>
    ''' Same reload rules as Chamado, keyed on _CodDecisao and BODecisao.CodDecisao.
    ''' </summary>
    Public ReadOnly Property Decisao As BODecisao
        Get
            Dim bDoLoad As Boolean = False

            If _refCodDecisao Is Nothing Then
                _refCodDecisao = New BODecisao
                _refCodDecisao.CurrentDB = _DefaultDB
                bDoLoad = True
            End If

            If Not bDoLoad And Not _CodDecisao.HasValue Then
                bDoLoad = True
            End If

            If Not bDoLoad And Not _refCodDecisao.CodDecisao.HasValue Then
                bDoLoad = True
            End If
            If Not bDoLoad Then
                If _refCodDecisao.CodDecisao.Value <> _CodDecisao.Value Then
                    bDoLoad = True
                End If
            End If

            If bDoLoad Then
                If Not _CodDecisao.HasValue Then
                    _refCodDecisao = New BODecisao
                    _refCodDecisao.CurrentDB = _DefaultDB
                Else
                    _refCodDecisao.CurrentDB = _DefaultDB
                    _refCodDecisao.Carrega(_CodDecisao.Value, Nothing, Nothing)
                End If
            End If

            Return (_refCodDecisao)
        End Get
    End Property
    Public Property CodDestino As Nullable(Of Int32)
        Get
            Return (_CodDestino)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _CodDestino = Valor
        End Set
    End Property
    Public Property CodLigacao As Nullable(Of Int32)
        Get
            Return (_CodLigacao)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _CodLigacao = Valor
        End Set
    End Property
    ''' <summary>
    ''' Same reload rules as Chamado. The optional oTrans is used only when a reload actually runs,
    ''' so a cached matching object is returned without touching it.
    ''' </summary>
    Public ReadOnly Property Ligacao(Optional oTrans As Object = Nothing) As BOLigacao
        Get
            Dim bDoLoad As Boolean = False

            If _refCodLigacao Is Nothing Then
                _refCodLigacao = New BOLigacao()
                _refCodLigacao.CurrentDB = _DefaultDB
                bDoLoad = True
            End If

            If Not bDoLoad And Not _CodLigacao.HasValue Then
                bDoLoad = True
            End If

            If Not bDoLoad And Not _refCodLigacao.CodLigacao.HasValue Then
                bDoLoad = True
            End If
            If Not bDoLoad Then
                If _refCodLigacao.CodLigacao.Value <> _CodLigacao.Value Then
                    bDoLoad = True
                End If
            End If

            If bDoLoad Then
                If Not _CodLigacao.HasValue Then
                    _refCodLigacao = New BOLigacao
                    _refCodLigacao.CurrentDB = _DefaultDB
                Else
                    _refCodLigacao.CurrentDB = _DefaultDB
                    _refCodLigacao.Carrega(_CodLigacao.Value, oTrans)
                End If
            End If

            Return (_refCodLigacao)
        End Get
    End Property
    Public Property CodOrigem As Nullable(Of Int32)
        Get
            Return (_CodOrigem)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _CodOrigem = Valor
        End Set
    End Property
    Public Property CodRegiao As Nullable(Of Int32)
        Get
            Return (_CodRegiao)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _CodRegiao = Valor
        End Set
    End Property
    ''' <summary>
    ''' Same reload rules as Chamado, except that BORegiao receives the database through its
    ''' Database property rather than CurrentDB.
    ''' </summary>
    Public ReadOnly Property Regiao As BORegiao
        Get
            Dim bDoLoad As Boolean = False
            If _refCodRegiao Is Nothing Then
                _refCodRegiao = New BORegiao
                _refCodRegiao.Database = _DefaultDB
                bDoLoad = True
            End If

            If Not bDoLoad And Not _CodRegiao.HasValue Then
                bDoLoad = True
            End If

            If Not bDoLoad And Not _refCodRegiao.CodRegiao.HasValue Then
                bDoLoad = True
            End If
            If Not bDoLoad Then
                If _refCodRegiao.CodRegiao.Value <> _CodRegiao.Value Then
                    bDoLoad = True
                End If
            End If

            If bDoLoad Then
                If Not _CodRegiao.HasValue Then
                    _refCodRegiao = New BORegiao
                    _refCodRegiao.Database = _DefaultDB
                Else
                    _refCodRegiao.Database = _DefaultDB
                    ' BORegiao.Carrega is called with only the code and Nothing, so no transaction
                    ' reaches this load.
                    _refCodRegiao.Carrega(_CodRegiao.Value, Nothing)
                End If
            End If

            Return (_refCodRegiao)
        End Get
    End Property
    Public Property DatahoraPrevista As Nullable(Of DateTime)
        Get
            Return (_DatahoraPrevista)
        End Get
        Set(ByVal Valor As Nullable(Of DateTime))
            _DatahoraPrevista = Valor
        End Set
    End Property
    Public Property DecisaoStr As String
        Get
            Return (_DecisaoStr)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColDECISAO_STR"), "100", Valor))
            End If
            _DecisaoStr = Valor
        End Set
    End Property
    Public Property DecisaoVal As Nullable(Of Int32)
        Get
            Return (_DecisaoVal)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _DecisaoVal = Valor
        End Set
    End Property
    Public Property DescEvento As String
        Get
            Return (_DescEvento)
        End Get
        Set(ByVal Valor As String)
            ' Unlike the other text setters, DescEvento truncates instead of throwing. A
            ' 600-character value becomes its first 495 characters plus "(...)", exactly 500 in
            ' total. A value of 500 characters or fewer is stored as is.
            If Valor.Length > 500 Then
                _DescEvento = String.Format("{0}(...)", Valor.Substring(0, 495))
            Else
                _DescEvento = Valor
            End If
        End Set
    End Property
    Public Property Descricao As String
        Get
            Return (_Descricao)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColDESCRICAO"), "500", Valor))
            End If
            _Descricao = Valor
        End Set
    End Property
    Public Property Endereco As String
        Get
            Return (_Endereco)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColENDERECO"), "100", Valor))
            End If
            _Endereco = Valor
        End Set
    End Property
    Public Property Equipe As String
        Get
            Return (_Equipe)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColEQUIPE"), "100", Valor))
            End If
            _Equipe = Valor
        End Set
    End Property
    Public Property EquipeReservada As Nullable(Of Boolean)
        Get
            Return (_EquipeReservada)
        End Get
        Set(ByVal Valor As Nullable(Of Boolean))
            _EquipeReservada = Valor
        End Set
    End Property
    Public Property Evento As String
        Get
            Return (_Evento)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColEVENTO"), "100", Valor))
            End If
            _Evento = Valor
        End Set
    End Property
    Public Property GpsQualidade As Nullable(Of Int32)
        Get
            Return (_GpsQualidade)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _GpsQualidade = Valor
        End Set
    End Property
    Public Property Gravidade As Nullable(Of Int32)
        Get
            Return (_Gravidade)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _Gravidade = Valor
        End Set
    End Property
    Public Property HoraInicio As Nullable(Of DateTime)
        Get
            Return (_HoraInicio)
        End Get
        Set(ByVal Valor As Nullable(Of DateTime))
            _HoraInicio = Valor
        End Set
    End Property
    Public Property HorarioDecisao As Nullable(Of DateTime)
        Get
            Return (_HorarioDecisao)
        End Get
        Set(ByVal Valor As Nullable(Of DateTime))
            _HorarioDecisao = Valor
        End Set
    End Property
    Public Property HorarioEvento As Nullable(Of DateTime)
        Get
            Return (_HorarioEvento)
        End Get
        Set(ByVal Valor As Nullable(Of DateTime))
            _HorarioEvento = Valor
        End Set
    End Property
    Public Property Medico As String
        Get
            Return (_Medico)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColMEDICO"), "100", Valor))
            End If
            _Medico = Valor
        End Set
    End Property
    Public Property Motivo As Nullable(Of Int32)
        Get
            Return (_Motivo)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _Motivo = Valor
        End Set
    End Property
    Public Property NomeRegiao As String
        Get
            Return (_NomeRegiao)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 50 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColNOME_REGIAO"), "50", Valor))
            End If
            _NomeRegiao = Valor
        End Set
    End Property
    Public Property NrEquipes As Nullable(Of Int32)
        Get
            Return (_NrEquipes)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _NrEquipes = Valor
        End Set
    End Property
    Public Property NrPacientes As Nullable(Of Int32)
        Get
            Return (_NrPacientes)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _NrPacientes = Valor
        End Set
    End Property
    Public Property Numeral As String
        Get
            Return (_Numeral)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 10 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColNUMERAL"), "10", Valor))
            End If
            _Numeral = Valor
        End Set
    End Property
    Public Property Pais As String
        Get
            Return (_Pais)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 50 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColPAIS"), "50", Valor))
            End If
            _Pais = Valor
        End Set
    End Property
    Public Property Referencia As String
        Get
            Return (_Referencia)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColREFERENCIA"), "500", Valor))
            End If
            _Referencia = Valor
        End Set
    End Property
    Public Property SituacaoStr As String
        Get
            Return (_SituacaoStr)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColSITUACAO_STR"), "100", Valor))
            End If
            _SituacaoStr = Valor
        End Set
    End Property
    Public Property Tarm As String
        Get
            Return (_Tarm)
        End Get
        Set(ByVal Valor As String)
            If Valor.Length > 100 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmAndamentosColTARM"), "100", Valor))
            End If
            _Tarm = Valor
        End Set
    End Property
    Public Property TipoTransferencia As Nullable(Of Int32)
        Get
            Return (_TipoTransferencia)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _TipoTransferencia = Valor
        End Set
    End Property
    Public Property Tstamp As Nullable(Of Int32)
        Get
            Return (_Tstamp)
        End Get
        Set(ByVal Valor As Nullable(Of Int32))
            _Tstamp = Valor
        End Set
    End Property
#End Region  'Específica dos campos do banco de dados
#Region "Específica compostos, por exemplo"
    ''' <summary>
    ''' Read-only to callers. In this class it is filled only by MontaPaciente1 and cleared by
    ''' ZeraObjeto.
    ''' </summary>
    Public ReadOnly Property Paciente1 As String
        Get
            Return _Paciente1
        End Get
    End Property

    ''' <summary>
    ''' Setting a value also refreshes _SituacaoStr through BOSituacaoChamado.Valor2Texto, writing
    ''' the field directly so the 100-character check in SituacaoStr is not applied. Setting Nothing
    ''' leaves _SituacaoStr as it was.
    ''' </summary>
    Public Property Situacao As Nullable(Of Int32)
        Get
            Return Me._Situacao
        End Get
        Set(value As Nullable(Of Int32))
            _Situacao = value


            If value.HasValue Then
                ' The Int32 is cast straight to eSituacaoChamado, so a number with no matching
                ' member is still passed on to Valor2Texto.
                _SituacaoStr = BOSituacaoChamado.Valor2Texto(CType(value.Value, eSituacaoChamado))
            End If
        End Set
    End Property

#End Region 'Específica compostos, por exemplo
#End Region    'Property Set e Get
    ''' <summary>
    ''' Resets every data field and cached related object, but not _DefaultDB. Text fields become
    ''' String.Empty rather than Nothing, so their getters return "" afterwards.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Bairro = String.Empty
        _Cidade = String.Empty
        _CodAndamento = Nothing
        _CodChamado = Nothing
        _refCodChamado = Nothing
        _CodDecisao = Nothing
        _refCodDecisao = Nothing
        _CodDestino = Nothing
        _CodLigacao = Nothing
        _refCodLigacao = Nothing
        _CodOrigem = Nothing
        _CodRegiao = Nothing
        _refCodRegiao = Nothing
        _DatahoraPrevista = Nothing
        _DecisaoStr = String.Empty
        _DecisaoVal = Nothing
        _DescEvento = String.Empty
        _Descricao = String.Empty
        _Endereco = String.Empty
        _Equipe = String.Empty
        _EquipeReservada = Nothing
        _Evento = String.Empty
        _GpsQualidade = Nothing
        _Gravidade = Nothing
        _HoraInicio = Nothing
        _HorarioDecisao = Nothing
        _HorarioEvento = Nothing
        _Medico = String.Empty
        _Motivo = Nothing
        _NomeRegiao = String.Empty
        _NrEquipes = Nothing
        _NrPacientes = Nothing
        _Numeral = String.Empty
        _Paciente1 = String.Empty
        _Pais = String.Empty
        _Referencia = String.Empty
        _Situacao = Nothing
        _SituacaoStr = String.Empty
        _Tarm = String.Empty
        _TipoTransferencia = Nothing
        _Tstamp = Nothing


    End Sub
    ''' <summary>
    ''' Fills this instance through DBAndamento.Carrega, passing bNoLock before Trans as that method
    ''' expects, and returns its success flag.
    ''' </summary>
    Public Function Carrega(ByVal CodAndamento As Int32,
                            Optional ByVal Trans As Object = Nothing,
                            Optional ByVal bNoLock As Boolean = False) As Boolean
        Dim bRetorno As Boolean

        bRetorno = DBAndamento.Carrega(Me, CodAndamento, bNoLock, Trans)
        ' Clearing the caches makes the next Chamado, Decisao, Ligacao or Regiao read rebuild from
        ' the freshly loaded codes. They are cleared even when the load returns False.
        _refCodChamado = Nothing
        _refCodDecisao = Nothing
        _refCodLigacao = Nothing
        _refCodRegiao = Nothing
        Return (bRetorno)
    End Function

    ''' <summary>
    ''' CodLigacao is ByRef and is passed on unchanged to DBAndamento.CarregaPRVCNN, so any value
    ''' that call assigns reaches the caller.
    ''' </summary>
    Public Function CarregaPRVCNN(ByVal PRV_CNN As String, ByRef CodLigacao As Nullable(Of Integer), Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bRetorno As Boolean
        bRetorno = DBAndamento.CarregaPRVCNN(Me, PRV_CNN, CodLigacao, Trans)
        _refCodChamado = Nothing
        _refCodDecisao = Nothing
        _refCodLigacao = Nothing
        _refCodRegiao = Nothing
        Return (bRetorno)
    End Function

    ''' <summary>
    ''' Equivalent to Carrega(CodAndamento, Nothing, True): no transaction and bNoLock set.
    ''' </summary>
    Public Function CarregaNoLock(ByVal CodAndamento As Int32) As Boolean
        Return Carrega(CodAndamento, , True)
    End Function
    ''' <summary>
    ''' Unlike Carrega, this does not clear the cached related objects. The lazy getters still
    ''' reload any whose codes no longer match, because they compare codes on each read.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodChamado As Nullable(Of Int32), Optional ByVal Trans As Object = Nothing) As Boolean
        Return CBool(DBAndamento.CarregaAK1(Me, CodChamado, Trans))
    End Function
    Public Shared Function CarregaDT(ByVal Filtro As FiltroAndamento, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao, Optional ByVal bOrderData As Boolean = False) As DataTable
        ' A Static local in a Shared function keeps one value for the whole process. The parameter
        ' is therefore read on the first call only, and later changes to it are not seen by this
        ' method.
        Static bUtilizarCategorias As Nullable(Of Boolean)
        If Not bUtilizarCategorias.HasValue Then
            Dim oParam As New BOParametro
            ' The parameter is loaded with Nothing for both extra arguments, so it ignores the
            ' Trans and UseDB given to this method.
            If oParam.CarregaAK1(eParametros.CategoriasAtencaoUtilizar, Nothing, Nothing) Then
                If oParam.ValorBit.HasValue Then
                    If oParam.ValorBit.Value Then
                        bUtilizarCategorias = True
                    End If
                End If
            End If

            ' Any path other than a successful load with ValorBit = True ends here, so a missing
            ' parameter or a Nothing bit counts as False.
            If Not bUtilizarCategorias.HasValue Then
                bUtilizarCategorias = False
            End If
        End If

        Return DBAndamento.CarregaDT(bUtilizarCategorias.Value, Filtro, nMaxReg, Trans, UseDB, bOrderData)
    End Function
    Public Shared Function CarregaDTTransportes(ByVal Filtro As FiltroAndamento, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        ' This Static is separate from the one in CarregaDT, so each method reads and caches the
        ' parameter independently on its own first call.
        Static bUtilizarCategorias As Nullable(Of Boolean)
        If Not bUtilizarCategorias.HasValue Then
            Dim oParam As New BOParametro
            If oParam.CarregaAK1(eParametros.CategoriasAtencaoUtilizar, Nothing, Nothing) Then
                If oParam.ValorBit.HasValue Then
                    If oParam.ValorBit.Value Then
                        bUtilizarCategorias = True
                    End If
                End If
            End If

            If Not bUtilizarCategorias.HasValue Then
                bUtilizarCategorias = False
            End If
        End If

        Return DBAndamento.CarregaDTTransportes(bUtilizarCategorias.Value, Filtro, nMaxReg, Trans, UseDB)
    End Function
    Public Shared Function CarregaLista(ByVal Filtro As FiltroAndamento, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As List(Of BOAndamento)
        Return DBAndamento.CarregaLista(Filtro, nMaxReg, Trans, UseDB)
    End Function
    Public Shared Function CarregaDTGPS(ByVal Filtro As FiltroAndamento, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As DataTable
        Return DBAndamento.CarregaDTGPS(Filtro, nMaxReg, Trans, UseDB, "")
    End Function
    Public Shared Sub CarregaListaAtivosGPS(oList As Object, Filtro As FiltroAndamento, oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao)
        DBAndamento.CarregaListaAtivosGPS(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB, "")
    End Sub

    ''' <summary>
    ''' Validates, then either writes through DBAndamento.Salva or removes the record. Any
    ''' exception, including the validation ApplicationExceptions, propagates unchanged to the
    ''' caller.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        Try
            ' VB string = treats Nothing as equal to "", so both Nothing and "" are stored as a
            ' single space.
            If _Descricao = String.Empty Then
                _Descricao = " "
            End If
            ' CodChamado is required for any save. This check throws the WCampoChamadoObrigatorio
            ' message first.
            If Not _CodChamado.HasValue Then
                Throw New ApplicationException(ML.Valor("WCampoChamadoObrigatorio"))
            End If
            If Not _CodChamado.HasValue Then
                Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAndamentosColCOD_CHAMADO")))
            End If
            ' HoraInicio is the other required field. Without it nothing is written or removed.
            If Not _HoraInicio.HasValue Then
                Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmAndamentosColHORA_INICIO")))
            End If

            ' An Interrompido or Desativado situation deletes a record already saved, meaning one
            ' with a CodAndamento. For a record never saved it does nothing, so no row is created.
            If _Situacao.HasValue AndAlso (_Situacao.Value = eSituacaoChamado.Interrompido Or _Situacao.Value = eSituacaoChamado.Desativado) Then
                If _CodAndamento.HasValue Then
                    Remove(Trans)
                End If
            Else
                DBAndamento.Salva(Me, Trans)
            End If
        Catch ex As ApplicationException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Both CodAndamento and Tstamp must be set, meaning the record has been loaded or saved.
    ''' Either one missing throws the same WEsteTabAindaNaoFoiSalvoRemovido message.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodAndamento.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabANDAMENTOSSingular").ToLower))
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabANDAMENTOSSingular").ToLower))
        End If

        ' The priority request for the chamado is removed first, in the same Trans as the
        ' andamento removal. CodChamado must have a value, or .Value throws
        ' InvalidOperationException.
        BOSolicitacaoPrioridade.RemoverSolicitacao(Me.CodChamado.Value, Trans)

        DBAndamento.Remove(Me, Trans)
    End Sub
#End Region    'Métodos Especiais

#Region "Métodos Genéricos"
#Region "Sub-Rotinas"
#End Region 'Sub-Rotinas
#Region "Funções"
#End Region 'Funções
#End Region    'Métodos Genéricos

    ''' <summary>
    ''' Builds the summary text stored in Paciente1. For example, "Ana", "F", 30, 2 gives "Ana, F
    ''' 30,2 meses ", and "Ana", "F", 0, 5 gives "Ana, F 5 meses ". Both results end with a trailing
    ''' space.
    ''' </summary>
    Public Sub MontaPaciente1(ByVal Nome As String, ByVal Sexo As String, ByVal Idade As Nullable(Of Integer), ByVal Meses As Nullable(Of Integer), ByVal Ignorado As Nullable(Of Boolean))
        Dim sb As New StringBuilder

        ' Only an empty or Nothing name is replaced by "IG", and only when Ignorado is True. A
        ' given name is kept even when Ignorado is True.
        If Ignorado.HasValue AndAlso Ignorado.Value AndAlso Nome = String.Empty Then Nome = "IG"
        ' An empty or Nothing Sexo becomes "N", since VB string = treats Nothing as "".
        If Sexo = String.Empty Then Sexo = "N"

        sb.AppendFormat("{0}, {1}", Nome, Sexo)

        ' Zero or negative ages are omitted, which lets callers pass 0 to mean unknown.
        If Idade.HasValue AndAlso Idade.Value > 0 Then sb.AppendFormat(" {0}", Idade.Value)

        If Meses.HasValue AndAlso Meses.Value > 0 Then
            ' With an age present, the months follow after a comma with no space. Without one,
            ' they follow after a space.
            If Idade.HasValue AndAlso Idade.Value > 0 Then
                sb.AppendFormat(",{0} meses ", Meses.Value)
            Else
                sb.AppendFormat(" {0} meses ", Meses.Value)
            End If
        End If

        Me._Paciente1 = sb.ToString
    End Sub

    ''' <summary>
    ''' Does nothing when no andamento is found for the chamado. chamado.CodChamado must have a
    ''' value, or .Value throws.
    ''' </summary>
    Public Shared Sub AjustaAndamentoChamadoNovoPaciente(chamado As BOChamado, paciente As BOPaciente, trans As Object)
        Dim andamento As New BOAndamento

        If andamento.CarregaAK1(chamado.CodChamado.Value, trans) Then
            ' Only the first patient sets Paciente1. Later ones just increment NrPacientes, so
            ' from 2 it becomes 3 and the summary keeps the first patient.
            If andamento.NrPacientes.HasValue Then
                andamento.NrPacientes = andamento.NrPacientes.Value + 1
            Else
                andamento.NrPacientes = 1
                andamento.MontaPaciente1( _
                    paciente.Nome, _
                    paciente.Sexo, _
                    IIf(paciente.Idade.HasValue, paciente.Idade.Value, 0), _
                    IIf(paciente.Meses.HasValue, paciente.Meses.Value, 0), _
                    IIf(paciente.IdentIgnorada.HasValue, paciente.IdentIgnorada.Value, False))
            End If

            ' Motivo is copied from the chamado on every call, not only for the first patient.
            andamento.Motivo = chamado.Motivo

            ' Goes through the normal Salva checks. If the andamento's Situacao is Interrompido or
            ' Desativado, this removes it rather than saving it.
            andamento.Salva(trans)
        End If
    End Sub

    ''' <summary>
    ''' Returns the DBAndamento.CarregaDTCEIC table with three text columns added for origin
    ''' latitude, longitude and GPS precision. The query result must contain INFO_GPS and
    ''' GPS_QUALIDADE columns, or the row lookups throw ArgumentException.
    ''' </summary>
    Public Shared Function CarregaDTCEIC(Filtro As FiltroAndamento, Opcoes As BOOpcoes, Optional ByVal MaxReg As Int32 = 0) As DataTable
        Dim dt As DataTable = DBAndamento.CarregaDTCEIC(Filtro, Opcoes, MaxReg)
        Dim row As DataRow
        Dim oInfoGPS As BOInfoGPS = Nothing


        ' Adding a column whose name is already in the table throws DuplicateNameException, so the
        ' query must not return these three names.
        dt.Columns.Add("GPS_LAT_ORIGEM", GetType(String))
        dt.Columns.Add("GPS_LONG_ORIGEM", GetType(String))
        dt.Columns.Add("GPS_PRECISAO", GetType(String))

        For Each row In dt.Rows
            ' Each row starts with empty strings, so rows without GPS data get "" rather than
            ' DBNull.
            row("GPS_LAT_ORIGEM") = String.Empty
            row("GPS_LONG_ORIGEM") = String.Empty
            row("GPS_PRECISAO") = String.Empty
            If row("INFO_GPS") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(row("INFO_GPS").ToString) Then
                oInfoGPS = New BOInfoGPS()
                ' BOInfoGPS.Deserialize parses the INFO_GPS text. Only the Marcador coordinates
                ' are copied out, as text.
                oInfoGPS = BOInfoGPS.Deserialize(row("INFO_GPS").ToString)
                row("GPS_LAT_ORIGEM") = oInfoGPS.Marcador.GpsLat.ToString
                row("GPS_LONG_ORIGEM") = oInfoGPS.Marcador.GpsLong.ToString
                oInfoGPS = Nothing
            End If
            If row("GPS_QUALIDADE") IsNot DBNull.Value Then
                ' The stored value is turned into text and parsed by Enum.Parse, which accepts
                ' either a member name or its number. A value that matches neither throws and
                ' stops the whole table.
                row("GPS_PRECISAO") = BOGPSQualidade.Valor2Texto(CType(System.Enum.Parse(GetType(eGPSQualidade), CStr(row("GPS_QUALIDADE"))), eGPSQualidade))
            End If
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Loads every team the filter reports as on a mission for this chamado and counts distinct
    ''' CodEquipe values. For example, codes 4, 4 and 7 give 2.
    ''' </summary>
    Public Shared Function ContarEquipesAtivasNoChamado(codChamado As Integer, Optional trans As Object = Nothing) As Integer
        Try
            Dim equipesAtivas As BOEquipe() = BOEquipe.CarregaArray(New FiltroEquipe With {.EmMissaoChamado = codChamado, .EmQualquerMissao = True}, 0, trans)
            Return equipesAtivas.Select(Function(x) x.CodEquipe).Distinct.Count
        Catch ex As Exception
            BOUtil.EventMsg($"Erro ao contar equipes ativas. Chamado: {codChamado}. Erro: {ex.Message}", Diagnostics.EventLogEntryType.Warning, BOUtil.eEventID.Indefinido)
            Return 0
        End Try
    End Function
End Class
