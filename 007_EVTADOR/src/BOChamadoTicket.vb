' Manages time-limited reservations that tie a chamado and a paciente to one usuario until the
' Ticket time. Each instance holds one row's values, and the Chamado and Usuario properties load
' the related objects only when needed. Persistence goes through DBChamadoTicket. The shared
' methods ReservaChamado, LiberaReserva and ExisteReservaChamado each open or join a transaction,
' read the current time with BOMisc.DataHoraAtual, and use ConfereTicket to decide whether another
' user's unexpired reservation blocks the action.
Imports SAPHPBO
Imports TeldeRex
Public Class BOChamadoTicket


    ''' <summary>
    ''' Carries reservation data in and out of the shared methods. When Arquivamento is True,
    ''' ConfereTicket always passes and LiberaReserva removes every reservation of the chamado.
    ''' </summary>
    Public Class Reserva
        Public CodUsuario As Integer
        Public CodPaciente As System.Nullable(Of Int32)
        Public Data As System.Nullable(Of DateTime)
        Public Arquivamento As Boolean = False
    End Class

    ''' <summary>
    ''' Database handed to the related BOChamado and BOUsuario objects when they are created or
    ''' reloaded. The constructor sets it to Producao.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases

    Public Sub New()
        _DefaultDB = eDatabases.Producao
    End Sub

    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

#Region " Propriedades da tabela "
#Region " Campo CHAMADOS_TICKETS.COD_CHAMADO "
    Protected Friend _CodChamado As System.Nullable(Of Int32)
    Protected Friend _refCodChamado As BOChamado
    Public Property CodChamado() As System.Nullable(Of Int32)
        Get
            Return _CodChamado
        End Get
        Set(ByVal Value As System.Nullable(Of Int32))

            _CodChamado = Value
        End Set
    End Property
    ''' <summary>
    ''' Reloads when there is no cached object, when either code is empty, or when the two codes
    ''' differ. For example, if _CodChamado is 5 and the cached object holds 3, it calls Carrega(5).
    ''' With no _CodChamado it returns a new empty BOChamado. The AndAlso on the last test ensures
    ''' .Value is read only after both HasValue checks have passed.
    ''' </summary>
    Public ReadOnly Property Chamado() As BOChamado
        Get
            Dim bCarrega As Boolean = False
            If _refCodChamado Is Nothing Then
                Me._refCodChamado = New BOChamado
                Me._refCodChamado.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not (Me._CodChamado.HasValue) Then bCarrega = True
            If Not bCarrega And Not (Me._refCodChamado.CodChamado.HasValue) Then bCarrega = True
            If Not bCarrega AndAlso Me._refCodChamado.CodChamado.Value <> Me._CodChamado.Value Then
                bCarrega = True
            End If

            If bCarrega Then
                If Not _CodChamado.HasValue Then
                    _refCodChamado = New BOChamado
                    Me._refCodChamado.CurrentDB = Me._DefaultDB
                Else
                    Me._refCodChamado.CurrentDB = Me._DefaultDB
                    Me._refCodChamado.Carrega(_CodChamado.Value)
                End If

            End If
            Return _refCodChamado
        End Get
    End Property
#End Region

#Region " Campo CHAMADOS_TICKETS.COD_CT "
    Protected Friend _CodCt As System.Nullable(Of Int32)
    Public Property CodCt() As System.Nullable(Of Int32)
        Get
            Return _CodCt
        End Get
        Set(ByVal Value As System.Nullable(Of Int32))

            _CodCt = Value
        End Set
    End Property

#End Region

#Region " Campo CHAMADOS_TICKETS.COD_PACIENTE "
    Protected Friend _CodPaciente As System.Nullable(Of Int32)
    Public Property CodPaciente() As System.Nullable(Of Int32)
        Get
            Return _CodPaciente
        End Get
        Set(ByVal Value As System.Nullable(Of Int32))

            _CodPaciente = Value
        End Set
    End Property

#End Region

#Region " Campo CHAMADOS_TICKETS.COD_USUARIO "
    Protected Friend _CodUsuario As System.Nullable(Of Int32)
    Protected Friend _refCodUsuario As BOUsuario
    Public Property CodUsuario() As System.Nullable(Of Int32)
        Get
            Return _CodUsuario
        End Get
        Set(ByVal Value As System.Nullable(Of Int32))

            _CodUsuario = Value
        End Set
    End Property
    ''' <summary>
    ''' Follows the same reload rules as Chamado, keyed on _CodUsuario. With no code it returns an
    ''' empty BOUsuario.
    ''' </summary>
    Public ReadOnly Property Usuario() As BOUsuario
        Get
            Dim bCarrega As Boolean = False
            If _refCodUsuario Is Nothing Then
                Me._refCodUsuario = New BOUsuario
                Me._refCodUsuario.CurrentDB = Me._DefaultDB
                bCarrega = True
            End If
            If Not bCarrega And Not (Me._CodUsuario.HasValue) Then bCarrega = True
            If Not bCarrega And Not (Me._refCodUsuario.CodUsuario.HasValue) Then bCarrega = True
            If Not bCarrega AndAlso Me._refCodUsuario.CodUsuario.Value <> Me._CodUsuario.Value Then
                bCarrega = True
            End If

            If bCarrega Then
                If Not _CodUsuario.HasValue Then
                    _refCodUsuario = New BOUsuario
                    Me._refCodUsuario.CurrentDB = Me._DefaultDB
                Else
                    Me._refCodUsuario.CurrentDB = Me._DefaultDB
                    Me._refCodUsuario.Carrega(_CodUsuario.Value)
                End If

            End If
            Return _refCodUsuario
        End Get
    End Property
#End Region

#Region " Campo CHAMADOS_TICKETS.TICKET "
    Protected Friend _Ticket As System.Nullable(Of DateTime)
    Public Property Ticket() As System.Nullable(Of DateTime)
        Get
            Return _Ticket
        End Get
        Set(ByVal Value As System.Nullable(Of DateTime))

            _Ticket = Value
        End Set
    End Property

#End Region

#Region " Campo CHAMADOS_TICKETS.TSTAMP "
    Protected Friend _Tstamp As System.Nullable(Of Int32)
    Public Property Tstamp() As System.Nullable(Of Int32)
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As System.Nullable(Of Int32))

            _Tstamp = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Clears every row field and both cached references. _DefaultDB is left unchanged.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._CodChamado = Nothing
        Me._refCodChamado = Nothing
        Me._CodCt = Nothing
        Me._CodPaciente = Nothing
        Me._CodUsuario = Nothing
        Me._refCodUsuario = Nothing
        Me._Ticket = Nothing
        Me._Tstamp = Nothing
    End Sub


#End Region

#Region " Metodos de acesso ao banco de dados "
    ''' <summary>
    ''' Drops the cached related objects after loading, so the next Chamado or Usuario read loads
    ''' them for the new codes.
    ''' </summary>
    Public Function Carrega(ByVal CodCt As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Carrega = DBChamadoTicket.Carrega(Me, CodCt, Trans)
        Me._refCodChamado = Nothing
        Me._refCodUsuario = Nothing
    End Function
    ''' <summary>
    ''' Loads by the chamado and paciente pair, with bLock passed to the data layer.
    ''' CodChamado.Value throws if CodChamado is Nothing.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodChamado As System.Nullable(Of Int32), ByVal CodPaciente As Int32, Optional ByVal Trans As Object = Nothing, Optional ByVal bLock As Boolean = False) As Boolean
        CarregaAK1 = DBChamadoTicket.CarregaAK1(Me, CodChamado.Value, CodPaciente, Trans, bLock)
    End Function
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChamadoTicket, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOChamadoTicket()
        Return DBChamadoTicket.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
    End Function

    ''' <summary>
    ''' Only CodChamado, CodUsuario and Ticket are checked here, each with a localized message
    ''' naming the missing field. CodCt and CodPaciente are not validated.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not Me._CodChamado.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosTicketsColCOD_CHAMADO")))
        End If
        If Not Me._CodUsuario.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosTicketsColCOD_USUARIO")))
        End If
        If Not Me._Ticket.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmChamadosTicketsColTICKET")))
        End If
        DBChamadoTicket.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Requires CodCt and Tstamp, so only a row that was loaded or saved can be removed. Both
    ''' checks raise the same message.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not Me._CodCt.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCHAMADOS_TICKETSSingular").ToLower))
        End If
        If Not Me._Tstamp.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabCHAMADOS_TICKETSSingular").ToLower))
        End If
        DBChamadoTicket.remove(Me, Trans)
    End Sub
#End Region

#Region " Metodos Customizados "

    ''' <summary>
    ''' Returns False only when the ticket is still in the future, the call is not an archiving, and
    ''' the caller is not the owner presenting the same ticket time. Example: Ticket 10:00:30 and
    ''' Data 10:00:10 held by another user gives False. The same user with Info.Data 10:00:30 gives
    ''' True, and an expired ticket gives True. CodUsuario.Value throws if the row has no user.
    ''' </summary>
    Public Function ConfereTicket(Info As Reserva, Data As DateTime) As Boolean
        If Me.Ticket IsNot Nothing AndAlso Me.Ticket > Data AndAlso Not Info.Arquivamento Then
            If Info.Data IsNot Nothing AndAlso CodUsuario.Value = Info.CodUsuario AndAlso Me.Ticket.Value = Info.Data Then
                'A confirmacao dos dados deve ser feita fora desse return pois
                'o usuario pode querer sobrepor o proprio ticket, ja que o 
                'mesmo tinha um TSI aberto com finalidade equivalente
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the first ticket found for the chamado, or Nothing if there is none. Expiry is not
    ''' checked. The catch rethrows unchanged.
    ''' </summary>
    Public Shared Function ChamadoEstaEmReserva(CodChamado As Integer) As BOChamadoTicket
        Try
            Return CarregaArray(New FiltroChamadoTicket With {.CodChamado = CodChamado}, 1).FirstOrDefault
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs in its own Producao transaction. It loads any existing ticket for the pair with bLock
    ''' set and refuses if ConfereTicket fails. Otherwise it writes or overwrites the ticket for
    ''' Info.CodUsuario, optionally drops the caller's previous paciente ticket, commits, and
    ''' returns the saved values.
    ''' </summary>
    Public Shared Function ReservaChamado(CodChamado As Int32, CodPaciente As Int32, Info As Reserva, InfoAnterior As Reserva) As Reserva
        Dim ret As New Reserva
        Dim obj As New BOChamadoTicket
        Dim Trans As Object = Nothing
        Try
            Trans = DBControl.CriaTransacao(eDatabases.Producao)
            Dim Data As DateTime = BOMisc.DataHoraAtual(Trans)

            ' The block applies only when a row exists and belongs to someone else or has a
            ' different time. A missing row falls through to create a new ticket.
            If obj.CarregaAK1(CodChamado, CodPaciente, Trans, True) AndAlso Not obj.ConfereTicket(Info, Data) Then
                Throw New ApplicationException(String.Format("Este paciente está em reserva pelo usuário {0} pelo menos até as {1}.", obj.Usuario.Pessoa.Nome, obj.Ticket.Value.ToShortTimeString))
            End If
            obj.CodChamado = CodChamado
            obj.CodPaciente = CodPaciente
            ' The reservation lasts 30 seconds from the database time. For example, Data 14:05:00
            ' gives Ticket 14:05:30, and after that ConfereTicket lets others take it.
            obj.Ticket = Data.AddSeconds(30)
            obj.CodUsuario = Info.CodUsuario
            obj.Salva(Trans)
            ' If InfoAnterior or its CodPaciente is Nothing, the lifted comparison yields Nothing,
            ' which If treats as False, so no previous ticket is touched.
            If CodPaciente <> InfoAnterior?.CodPaciente Then
                Dim tSiReserva As New BOChamadoTicket
                ' The previous paciente's ticket is removed only when it belongs to the same user.
                ' Other users' tickets stay.
                If tSiReserva.CarregaAK1(CodChamado, InfoAnterior.CodPaciente.Value, Trans, False) AndAlso tSiReserva.CodUsuario.Value = Info.CodUsuario Then
                    tSiReserva.Remove(Trans)
                End If
            End If

            ' Commits before building the result, so ret reflects what was saved.
            DBControl.FinalizaTransacao(Trans, True)
            ret.CodUsuario = obj.CodUsuario.Value
            ret.CodPaciente = obj.CodPaciente

            ret.Data = obj.Ticket
            Return ret
        Catch ex As Exception
            ' A failure during rollback is swallowed so that the original exception is rethrown.
            Try
                If Trans IsNot Nothing Then DBControl.FinalizaTransacao(Trans, False)
            Catch
            End Try
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's transaction when one is given and then never commits or rolls it back.
    ''' Otherwise it creates and finishes its own. Archiving removes all of the chamado's tickets
    ''' regardless of owner or expiry. Any failure is wrapped in an ApplicationException whose inner
    ''' exception is the original.
    ''' </summary>
    Public Shared Sub LiberaReserva(CodChamado As Int32, Info As Reserva, Optional Database As eDatabases = eDatabases.Producao, Optional Trans As Object = Nothing)
        Dim bTransExterna As Boolean = False
        Try
            Dim obj As New BOChamadoTicket
            If Trans Is Nothing Then
                Trans = DBControl.CriaTransacao(Database)
            Else
                bTransExterna = True
            End If
            If Info.Arquivamento Then
                ' Trans is passed by name so the load runs in the same transaction as the
                ' removals.
                Dim reservas = CarregaArray(New FiltroChamadoTicket With {.CodChamado = CodChamado}, Trans:=Trans)
                For Each reserva In reservas
                    reserva.Remove(Trans)
                Next
            Else
                Dim Data As DateTime = BOMisc.DataHoraAtual(Trans)

                ' Info.CodPaciente.Value throws when it is empty. That error is wrapped like any
                ' other failure.
                If Not obj.CarregaAK1(CodChamado, Info.CodPaciente.Value, Trans, True) Then
                    Throw New ApplicationException($"O paciente do chamado {CodChamado.ToString} não está em reserva!")
                End If

                ' Releasing another user's unexpired ticket is refused. The owner presenting the
                ' same ticket time, or any caller once the ticket has expired, may remove it.
                If Not obj.ConfereTicket(Info, Data) Then
                    Throw New ApplicationException($"Este paciente está em reserva pelo usuário {obj.Usuario.Login} pelo menos até as {obj.Ticket.Value.ToShortTimeString}.")
                End If
                obj.Remove(Trans)
            End If

            If Not bTransExterna Then
                DBControl.FinalizaTransacao(Trans, True)
            End If

        Catch ex As Exception
            Try
                If Not bTransExterna AndAlso Trans IsNot Nothing Then DBControl.FinalizaTransacao(Trans, False)
            Catch
            End Try
            Throw New ApplicationException("Não foi possível realizar a liberação da reserva.", ex)

        End Try
    End Sub


    ''' <summary>
    ''' Returns the stored reservation for the pair even if its Ticket has already passed, or
    ''' Nothing when no row exists. The transaction handling follows LiberaReserva: it finishes only
    ''' its own transaction and rolls it back on error before rethrowing.
    ''' </summary>
    Public Shared Function ExisteReservaChamado(CodChamado As Int32, CodPaciente As Int32, Optional Database As eDatabases = eDatabases.Producao, Optional Trans As Object = Nothing) As Reserva
        Dim bTransExterna As Boolean = False
        Try
            Dim ret As New Reserva
            Dim obj As New BOChamadoTicket
            If Trans Is Nothing Then
                Trans = DBControl.CriaTransacao(Database)
            Else
                bTransExterna = True
            End If

            Dim Data As DateTime = BOMisc.DataHoraAtual(Trans)

            ' Loads with bLock set inside the transaction and copies the owner, paciente and
            ' ticket time into the result.
            If obj.CarregaAK1(CodChamado, CodPaciente, Trans, True) Then
                ret.CodUsuario = obj.CodUsuario.Value
                ret.CodPaciente = obj.CodPaciente
                ret.Data = obj.Ticket
            Else
                ret = Nothing
            End If

            If Not bTransExterna Then
                DBControl.FinalizaTransacao(Trans, True)
            End If
            Return ret
        Catch ex As Exception
            Try
                If Not bTransExterna AndAlso Trans IsNot Nothing Then DBControl.FinalizaTransacao(Trans, False)
            Catch
            End Try
            Throw

        End Try

    End Function
#End Region

End Class
