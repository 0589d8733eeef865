' Holds one log record (station, IP, extension, user, client and server timestamps, message) and
' saves it through DBLogCSTA, either inline or on a background thread. Separately, the shared
' ApagaLogs removes records older than a given number of days, in batches capped by a maximum
' count.
Imports System.Threading

Public Class BOLogCSTA

    ''' <summary>
    ''' Database selector, exposed through CurrentDB; starts as Producao.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Protected Friend _CodLogCSTA As Integer?
    Protected Friend _Estacao As String
    Protected Friend _IP As String
    Protected Friend _Ramal As String
    Protected Friend _Extension As String
    Protected Friend _CodUsuario As Integer
    Protected Friend _DhCliente As Date
    Protected Friend _DhServidor As Date
    Protected Friend _Mensagem As String = ""


    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    Public Property CodLogCSTA As Integer?
        Get
            Return _CodLogCSTA
        End Get
        Set(ByVal value As Integer?)
            _CodLogCSTA = value
        End Set
    End Property

    Public Property Estacao As String
        Get
            Return _Estacao
        End Get
        Set(ByVal value As String)
            _Estacao = value
        End Set
    End Property

    Public Property IP As String
        Get
            Return _IP
        End Get
        Set(ByVal value As String)
            _IP = value
        End Set
    End Property

    ''' <summary>
    ''' The backing field is a string; the setter stores the number's text form and the getter
    ''' converts that text back to Integer?.
    ''' </summary>
    Public Property Ramal As Integer?
        Get
            Return _Ramal
        End Get
        Set(ByVal value As Integer?)
            ' Assigning Nothing clears the field.
            _Ramal = If(value.HasValue, CStr(value.Value), Nothing)
        End Set
    End Property

    Public Property Extension As Integer?
        Get
            Return _Extension
        End Get
        Set(ByVal value As Integer?)
            _Extension = If(value.HasValue, CStr(value.Value), Nothing)
        End Set
    End Property

    ''' <summary>
    ''' The setter reads value.Value, so callers must pass a value; assigning Nothing throws
    ''' InvalidOperationException.
    ''' </summary>
    Public Property CodUsuario As Integer?
        Get
            Return _CodUsuario
        End Get
        Set(ByVal value As Integer?)
            _CodUsuario = value.Value
        End Set
    End Property

    Public Property DHCliente As Date
        Get
            Return _DhCliente
        End Get
        Set(ByVal value As Date)
            _DhCliente = value
        End Set
    End Property

    Public Property DhServidor As Date
        Get
            Return _DhServidor
        End Get
        Set(ByVal value As Date)
            _DhServidor = value
        End Set
    End Property

    Public Property Mensagem As String
        Get
            Return _Mensagem
        End Get
        Set(ByVal value As String)
            _Mensagem = value
        End Set
    End Property


    ''' <summary>
    ''' Returns as soon as the thread starts. Because the thread is a background thread, it does not
    ''' keep the process alive, so a save still running at shutdown can be lost. Only a failure to
    ''' start the thread is logged here; Salva logs its own errors.
    ''' </summary>
    Public Sub ExecutarSalvarAsync()
        Try
            Dim thread As New Thread(AddressOf Salva)
            thread.IsBackground = True
            thread.Start()

        Catch ex As Exception
            BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
        End Try
    End Sub

    ''' <summary>
    ''' Errors are written to the event log and swallowed, so callers get no failure signal.
    ''' </summary>
    Public Sub Salva()
        Try
            DBLogCSTA.Salva(Me, Nothing)
        Catch ex As Exception
            BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
        End Try
    End Sub

    ''' <summary>
    ''' Apaga os logs respeitando a data DiaMantidos máximo.
    ''' Deve ser mantido o menor número de registros possível em função da quantidade de risco
    ''' que o conjunto de registro está exposto. Caso já existam muitos arquivos, serão atendidos
    ''' o número de MaxRegistrosRemovidos, logo o número de excluídos não será a quantidade existente
    ''' </summary>
    ''' <param name="DiasMantidos">Quantidade de Dias que deve ser mantido de logs</param>
    ''' <param name="MaxRegistrosRemovidos">Quantidade máxima de registros que podem ser removidos</param>
    ''' <returns>Quantidade de Logs removidos</returns>
    Public Shared Function ApagaLogs(ByVal DiasMantidos As Integer, ByVal MaxRegistrosRemovidos As Integer) As Integer
        Dim LogMenor, LogMaior As Integer?
        Try
            ' Fills LogMenor and LogMaior by reference; LogMenor stays Nothing when there is
            ' nothing to delete from.
            DBLogCSTA.MenorMaior(LogMenor, LogMaior)
            Dim LogRemoveDe As Date = BOMisc.DataHoraAtual(Nothing, Nothing).AddDays(-DiasMantidos)

            If LogMenor IsNot Nothing Then
                Dim filtro As FiltroLogCSTA
                Dim QtdeRemover As Integer = 0
                Dim LogCorte As Integer? = Nothing
                ' Moves the code cut-off forward until at least half of MaxRegistrosRemovidos
                ' records match, or the cut reaches LogMaior. For example, with Max 1000 and
                ' LogMenor 1, the first cut is 1000, and each later step adds 500.
                Do While ((LogCorte Is Nothing OrElse LogCorte < LogMaior) AndAlso (QtdeRemover < (MaxRegistrosRemovidos \ 2)))
                    If LogCorte IsNot Nothing Then
                        LogCorte += (MaxRegistrosRemovidos \ 2)
                    Else
                        LogCorte = LogMenor + MaxRegistrosRemovidos
                        LogCorte -= 1
                    End If
                    filtro = New FiltroLogCSTA With {.CodLCSTAF = LogCorte, .DHServidorF = LogRemoveDe}
                    QtdeRemover = DBLogCSTA.Conta(filtro)
                Loop

                ' The cut overshot, so it is pulled back by the excess. For example, a count of
                ' 1200 with Max 1000 lowers the cut by 200; this assumes the codes are roughly
                ' contiguous.
                If QtdeRemover > MaxRegistrosRemovidos Then
                    LogCorte -= (QtdeRemover - MaxRegistrosRemovidos)
                End If

                filtro = New FiltroLogCSTA With {.CodLCSTAF = LogCorte, .DHServidorF = LogRemoveDe}
                Return DBLogCSTA.RemoveComFiltro(filtro)
            End If
        Catch ex As Exception
            ' Rethrows with the original stack trace intact.
            Throw
        End Try
        ' Reached only when LogMenor is Nothing; as an Integer, Nothing returns 0.
        Return Nothing
    End Function

End Class
