Imports EVTADOR.Torvilia

Namespace Torvilia
''' <summary>
''' An integration failure, counted per type, calendar day and reference.
''' </summary>
Public Class BOTorviliaIncidente

    ''' <summary>
    ''' Key of the stored row; it is Nothing on a new instance, and Remove throws while it stays
    ''' Nothing.
    ''' </summary>
    Protected Friend _CodTorviliaIncidente As System.Nullable(Of Integer)
    ''' <summary>
    ''' Count of failures for this type, day and reference. RegistraIncidente sets it to 1 on a new
    ''' row and adds 1 on a repeat. Under VB nullable arithmetic, Nothing + 1 stays Nothing.
    ''' </summary>
    Protected Friend _Ocorrencias As Integer?
    ''' <summary>
    ''' Holds the Integer value of an eTipoIncidente member. Mail casts it back to the enum to
    ''' choose the notice.
    ''' </summary>
    Protected Friend _Tipo As System.Nullable(Of Integer)
    Protected Friend _Referencia As String
    Protected Friend _Observacoes As String
    ''' <summary>
    ''' RegistraIncidente always stores a date truncated to midnight here, so it marks a calendar
    ''' day rather than a time of day.
    ''' </summary>
    Protected Friend _Horario As System.Nullable(Of Date)
    Protected Friend _EmailEnviado As Date?
    
#Region " Métodos Construtores "
    ''' <summary>
    ''' Leaves every field Nothing, including the two strings. ZeraObjeto, by contrast, sets those
    ''' strings to String.Empty.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region " Métodos Auxiliares "

    Public Property CodTorviliaIncidente As Integer?
        Get
            Return _CodTorviliaIncidente
        End Get
        Set(value As Integer?)
            _CodTorviliaIncidente = value
        End Set
    End Property

    Public Property Referencia As String
        Get
            Return _Referencia
        End Get
        Set(value As String)
            _Referencia = value
        End Set
    End Property

    Public Property Horario As Date?
        Get
            Return _Horario
        End Get
        Set(value As Date?)
            _Horario = value
        End Set
    End Property

    Public Property EmailEnviado As Date?
        Get
            Return _EmailEnviado
        End Get
        Set(value As Date?)
            _EmailEnviado = value
        End Set
    End Property

    Public Property Ocorrencias As Integer?
        Get
            Return _Ocorrencias
        End Get
        Set(value As Integer?)
            _Ocorrencias = value
        End Set
    End Property

    Public Property Observacoes As String
        Get
            Return _Observacoes
        End Get
        Set(value As String)
            _Observacoes = value
        End Set
    End Property

    Public Property Tipo As Integer?
        Get
            Return _Tipo
        End Get
        Set(value As Integer?)
            _Tipo = value
        End Set
    End Property

    ''' <summary>
    ''' Clears the object for reuse: nullable fields go back to Nothing, while Referencia and
    ''' Observacoes become String.Empty rather than Nothing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodTorviliaIncidente = Nothing
        _Referencia = String.Empty
        _EmailEnviado = Nothing
        _Horario = Nothing
        _Observacoes = String.Empty
        _Ocorrencias = Nothing
        _Tipo = Nothing
    End Sub
#End Region

#Region " Métodos de Carga "
    ''' <summary>
    ''' Passes Me to DBTorviliaIncidente and returns its Boolean unchanged; Trans is handed through
    ''' as given.
    ''' </summary>
    Public Function Carrega(ByVal CodTorviliaIncidente As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTorviliaIncidente.Carrega(Me, CodTorviliaIncidente, Trans)
    End Function
    ''' <summary>
    ''' Looks up by the alternate key Tipo, Horario and Referencia. RegistraIncidente uses the
    ''' returned Boolean to choose between counting a repeat and creating a new row.
    ''' </summary>
    Public Function CarregaAK1(ByVal Tipo As Integer, ByVal Horario As Date, ByVal Referencia As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTorviliaIncidente.CarregaAK1(Me, Tipo, Horario, Referencia, Trans)
    End Function
    
    ''' <summary>
    ''' Shared, so it works without an instance; nMaxReg and Trans are passed on as received, with
    ''' nMaxReg defaulting to 0.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaIncidente, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTorviliaIncidente()
        Return DBTorviliaIncidente.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

#End Region

#Region " Metodos de Persistencia "
    ''' <summary>
    ''' Tipo and Horario are required. Referencia and Observacoes may be empty.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Tipo is checked before Horario, so when both are missing only the Tipo message is
        ' raised. The field label comes from TeldeRex.ML.Valor.
        If Not _Tipo.HasValue Then
            Throw New ApplicationException($"{TeldeRex.ML.Valor("frmTorviliaIncidentesColTipo")}: Campo obrigatório não preenchido.")
        End If
        If Not _Horario.HasValue Then
            Throw New ApplicationException($"{TeldeRex.ML.Valor("frmTorviliaIncidentesColHorario")}: Campo obrigatório não preenchido.")
        End If
        ' Only reached once both required fields hold values.
        DBTorviliaIncidente.Salva(Me, Trans)
    End Sub
    ''' <summary>
    ''' Only a saved incident, one with a key, can be removed.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not _CodTorviliaIncidente.HasValue Then
            Throw New ApplicationException($"Este {TeldeRex.ML.Valor("TabTORVILIA_INCIDENTESSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBTorviliaIncidente.Remove(Me, Trans)
    End Sub

#End Region

    ''' <summary>
    ''' Stored as the integer Tipo. Each value needs a matching case in Mail, or Mail throws for it.
    ''' </summary>
    Public Enum eTipoIncidente
        CnesNaoAssociado = 1
        HospitalSemCnes = 2
        CnesInexistentePacutado = 3
        CidadeNaoIntegrada = 4
        BairroNaoIntegrado = 5
        Cid10NaoIntegrada = 6
        TipoSocorroNaoIntegrado = 7
        BairroCorreiosNaoAssociado = 8
        MunicipioNaoAssociado = 9
    End Enum

    ''' <summary>
    ''' Keeps one row per type, day and reference. Example: three failures of type
    ''' BairroNaoIntegrado for reference "123" on the same day give one row with Ocorrencias = 3.
    ''' </summary>
    Public Shared Function RegistraIncidente(Tipo As eTipoIncidente, Referencia As String, Optional Observacoes As String = "") As BOTorviliaIncidente
        ' Any exception from the lookup or the save is logged and turned into a Nothing result, so
        ' callers test for Nothing instead of catching.
        Try
            Dim incidente As New BOTorviliaIncidente
            ' Truncated to midnight, so every call on the same day hits the same key.
            Dim dataHoras As Date = Date.Now.Date

            ' The enum widens to its Integer value for this call; for example, BairroNaoIntegrado
            ' is sent as 5.
            If incidente.CarregaAK1(Tipo, dataHoras, Referencia) Then
                ' On repeat calls the row keeps its first Observacoes; the text passed now is not
                ' stored.
                incidente.Ocorrencias += 1
            Else
                ' New-row branch: CodTorviliaIncidente is left unset, so Salva receives an object
                ' without a key.
                incidente.Tipo = Tipo
                incidente.Horario = dataHoras
                incidente.Referencia = Referencia
                incidente.Observacoes = Observacoes
                incidente.Ocorrencias = 1
            End If
            ' Runs on both branches. In the new-row branch, Tipo and Horario were set just above,
            ' so the checks in Salva pass.
            incidente.Salva()
            Return incidente
        Catch ex As Exception
            ' Logged as an error under the TORVILIAIncidentes event id before the Nothing return.
            BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.TORVILIAIncidentes)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Builds the notice that matches Tipo. Throws when Tipo is unset or is not a listed
    ''' eTipoIncidente value.
    ''' </summary>
    Public Function Mail() As EVTADOR.Torvilia.Mail.ITorviliaIncidenteMail

        ' Reads the property, which returns _Tipo.
        If Not Tipo.HasValue Then
            Throw New ApplicationException("Incidente não tipificado!")
        End If


        Dim mail_interface As EVTADOR.Torvilia.Mail.ITorviliaIncidenteMail
        ' The stored Integer is cast back to the enum. A value outside 1 to 9, such as 0 or 10,
        ' matches no named case and reaches Case Else.
        Select Case CType(Tipo.Value, eTipoIncidente)
            Case eTipoIncidente.BairroNaoIntegrado
                mail_interface = New EVTADOR.Torvilia.Mail.MailBairroNaoIntegrado(Me)
            Case eTipoIncidente.Cid10NaoIntegrada
                mail_interface = New EVTADOR.Torvilia.Mail.MailCid10NaoIntegrada(Me)
            Case eTipoIncidente.CidadeNaoIntegrada
                mail_interface = New EVTADOR.Torvilia.Mail.MailCidadeNaoIntegrada(Me)
            Case eTipoIncidente.CnesInexistentePacutado
                mail_interface = New EVTADOR.Torvilia.Mail.MailCnesInexistentePactuado(Me)
            Case eTipoIncidente.CnesNaoAssociado
                mail_interface = New EVTADOR.Torvilia.Mail.MailCnesNaoAssociado(Me)
            Case eTipoIncidente.HospitalSemCnes
                mail_interface = New EVTADOR.Torvilia.Mail.MailHospitalSemCnes(Me)
            Case eTipoIncidente.TipoSocorroNaoIntegrado
                mail_interface = New EVTADOR.Torvilia.Mail.MailTipoSocorroNaoIntegrado(Me)
            Case eTipoIncidente.BairroCorreiosNaoAssociado
                mail_interface = New EVTADOR.Torvilia.Mail.MailBairroCorreiosNaoAssociado(Me)
            Case eTipoIncidente.MunicipioNaoAssociado
                mail_interface = New EVTADOR.Torvilia.Mail.MailMunicipioNaoAssociado(Me)
            Case Else
                Throw New ApplicationException("Tipo de Incidente não possui mensagem definida!")
        End Select

        ' Every case except Case Else assigns mail_interface, and Case Else throws, so a value is
        ' always set by this point.
        Return mail_interface
    End Function

End Class
End Namespace
