''' <summary>
''' Reads the phone location API settings from cached configuration parameters and wraps the
''' location lookup. Lookup failures never reach the caller, who gets an empty GtLocResposta instead
''' of an exception.
''' </summary>
Public Class GtLoc

    Public Shared ReadOnly Property UtilizarGtLocAPI As Boolean
        Get
            Return BOParametro.CacheValorBit(eParametros.ChamadosUtilizarSAPHGtLocAPI).GetValueOrDefault(False)
        End Get
    End Property

    Public Shared ReadOnly Property RaioLimiteGtLocAPI As Integer
        Get
            Return BOParametro.CacheValorInt(eParametros.SAPHGtLocApiRaioLimite).GetValueOrDefault(0)
        End Get
    End Property

    Public Shared ReadOnly Property TempoLimiteGtLocAPI As Integer
        Get
            Return BOParametro.CacheValorInt(eParametros.SAPHGtLocApiTempoLimite).GetValueOrDefault(0)
        End Get
    End Property

    Public Shared ReadOnly Property LogHabilitado As Boolean
        Get
            Return BOParametro.CacheValorBit(eParametros.SAPHGtLocApiLogHabilitado).GetValueOrDefault(False)
        End Get
    End Property

    Public Shared ReadOnly Property IntervaloProcessamentoLog As Integer
        Get
            ' The limit settings fall back to 0 when unset, but the log interval falls back to 30.
            Return BOParametro.CacheValorInt(eParametros.SAPHGtLocApiIntervaloProcessamentoLog).GetValueOrDefault(30)
        End Get
    End Property

    Public Shared Async Function LocalizacaoTelefone(telefone As String) As Threading.Tasks.Task(Of GtLocResposta)
        Try


            Return Await GtLocAPI.GtLocAPI.LocalizacaoTelefone(telefone)


        Catch ex As Exception
            ' Any failure, including a faulted task, is logged with its full text and swallowed.
            ' The returned object has a null Id and zero coordinates, which is how callers can
            ' tell the lookup failed.
            BOUtil.EventMsg(ex.ToString(), EventLogEntryType.Error, BOUtil.eEventID.SAPHGtLocApi_RespostaErro)
            Return New GtLocResposta
        End Try
    End Function

End Class
