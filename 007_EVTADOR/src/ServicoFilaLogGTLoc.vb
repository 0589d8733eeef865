Imports System
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' Serviço singleton que gerencia uma fila de logs de integração GTLoc.
''' Os logs são adicionados à fila pelas threads principais e processados
''' sequencialmente por uma thread de trabalho dedicada.
''' </summary>
Public Class ServicoFilaLogGTLoc

    ''' <summary>
    ''' Created on the first call to Instancia and kept for the life of the process. Iniciar and
    ''' Encerrar switch the worker on and off on this one instance.
    ''' </summary>
    Private Shared _instancia As ServicoFilaLogGTLoc
    Private _filaLogs As ConcurrentQueue(Of BOLogIntegracaoGTLoc)
    Private _taskProcessamento As Task
    Private _cancellationTokenSource As CancellationTokenSource
    ''' <summary>
    ''' Gate for AdicionarLog and for repeated Iniciar or Encerrar calls. Entries offered while it
    ''' is False are dropped without any error.
    ''' </summary>
    Private _ativo As Boolean = False
    Private Shared ReadOnly _lock As New Object()

    ''' <summary>
    ''' Obtém a instância única (Singleton) do serviço.
    ''' Thread-safe com lazy loading.
    ''' </summary>
    Public Shared Function Instancia() As ServicoFilaLogGTLoc
        ' The outer check skips the lock once the instance exists. The inner check stops two
        ' threads that both saw Nothing from each building an instance.
        If _instancia Is Nothing Then
            SyncLock _lock
                If _instancia Is Nothing Then
                    _instancia = New ServicoFilaLogGTLoc()
                End If
            End SyncLock
        End If
        Return _instancia
    End Function

    Private Sub New()
        ' Construtor privado para implementar o singleton
    End Sub

    ''' <summary>
    ''' Inicia o serviço de fila de logs.
    ''' Cria a fila e inicia a thread de processamento.
    ''' </summary>
    Public Sub Iniciar()
        Try
            ' A second call while running leaves the existing queue and task untouched.
            If _ativo Then Exit Sub

            ' Inicializa a fila (thread-safe)
            _filaLogs = New ConcurrentQueue(Of BOLogIntegracaoGTLoc)()

            ' Cria o CancellationTokenSource para controlar o encerramento
            _cancellationTokenSource = New CancellationTokenSource()

            ' Marca como ativo
            _ativo = True

            ' Inicia a Task de processamento contínuo
            _taskProcessamento = Task.Run(AddressOf ProcessarFilaContinuamente)

        Catch ex As Exception
            BOUtil.EventMsg(String.Format("Erro ao iniciar Serviço de Fila de Log GTLoc: {0}", ex.ToString),
                         Diagnostics.EventLogEntryType.Error,
                         BOUtil.eEventID.SAPHGtLocApi_LogErro)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Encerra o serviço de fila de logs.
    ''' Processa os logs pendentes antes de encerrar.
    ''' </summary>
    Public Sub Encerrar()
        Try
            If Not _ativo Then Exit Sub

            ' Marca como não ativo para impedir novas adições
            _ativo = False

            ' Cancela o token
            _cancellationTokenSource?.Cancel()

            ' Aguarda a task de processamento terminar (com timeout de 10 segundos)
            _taskProcessamento?.Wait(TimeSpan.FromSeconds(10))

            ' Processa qualquer log que tenha ficado na fila
            ProcessarLogsRestantes()

            ' Libera o CancellationTokenSource
            _cancellationTokenSource?.Dispose()

        Catch ex As Exception
            BOUtil.EventMsg(String.Format("Erro ao encerrar Serviço de Fila de Log GTLoc: {0}", ex.ToString),
                         Diagnostics.EventLogEntryType.Error,
                         BOUtil.eEventID.SAPHGtLocApi_LogErro)
        End Try
    End Sub

    ''' <summary>
    ''' Adiciona um log à fila de processamento.
    ''' </summary>
    ''' <param name="log">Log de integração GTLoc a ser processado</param>
    Public Sub AdicionarLog(ByVal log As BOLogIntegracaoGTLoc)
        Try
            ' Nothing entries are refused here, so ProcessarLote can call Salva on every dequeued
            ' item without checking.
            If Not _ativo OrElse log Is Nothing Then Exit Sub

            ' Adiciona à fila (thread-safe)
            _filaLogs.Enqueue(log)

        Catch ex As Exception
            BOUtil.EventMsg(String.Format("Erro ao adicionar log à fila: {0}", ex.ToString),
                         Diagnostics.EventLogEntryType.Error,
                         BOUtil.eEventID.SAPHGtLocApi_LogErro)
        End Try
    End Sub

    ''' <summary>
    ''' Obtém o tamanho atual da fila.
    ''' </summary>
    ''' <returns>Número de logs na fila</returns>
    Public Function ObterTamanhoFila() As Integer
        Try
            Return If(_filaLogs Is Nothing, 0, _filaLogs.Count)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Processa um lote de logs da fila.
    ''' Esta é a função que a Task de processamento executa em loop.
    ''' </summary>
    Private Sub ProcessarLote()
        ' Each entry leaves the queue before Salva runs. An entry whose save throws is reported by
        ' COD_LIGACAO and not put back, so one bad row cannot block the rest.
        Dim log As BOLogIntegracaoGTLoc = Nothing

        ' Processa todos os logs na fila atual de uma vez
        While _filaLogs.TryDequeue(log)
            Try
                ' Grava o log no banco de dados
                log.Salva()
            Catch ex As Exception
                ' Se houver erro ao gravar, registra no event log, mas continua processando
                ' Evita perder toda a fila por causa de um erro isolado
                BOUtil.EventMsg(String.Format("Erro ao gravar log de integração (COD_LIGACAO: {0}): {1}",
                                          log.CodLigacao, ex.ToString),
                             Diagnostics.EventLogEntryType.Error,
                             BOUtil.eEventID.SAPHGtLocApi_LogErro)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Processa todos os logs restantes na fila.
    ''' Chamado quando o serviço está sendo encerrado.
    ''' </summary>
    Private Sub ProcessarLogsRestantes()
        Try
            If _filaLogs.Count > 0 Then
                ProcessarLote()
            End If
        Catch ex As Exception
            BOUtil.EventMsg(String.Format("Erro ao processar logs restantes: {0}", ex.ToString),
                         Diagnostics.EventLogEntryType.Error,
                         BOUtil.eEventID.SAPHGtLocApi_LogErro)
        End Try
    End Sub

    ''' <summary>
    ''' Executa em thread separada processando a fila continuamente.
    ''' Processamento é feito em lotes com intervalo configurável.
    ''' </summary>
    Private Async Function ProcessarFilaContinuamente() As Task
        Try
            ' Obtém o intervalo configurado (com fallback de 30 segundos)
            Dim intervalo As Integer = GtLoc.IntervaloProcessamentoLog
            ' The setting is in seconds; zero or negative falls back to 30. For example, 15 gives
            ' a 15000 ms delay between batches.
            If intervalo < 1 Then intervalo = 30

            While Not _cancellationTokenSource.Token.IsCancellationRequested
                Try
                    ' Processa o lote atual
                    ProcessarLote()

                    ' Aguardar antes do próximo ciclo
                    Await Task.Delay(intervalo * 1000, _cancellationTokenSource.Token)

                Catch ex As TaskCanceledException
                    ' Exceção esperada quando o encerramento é forçado
                    Exit While
                Catch ex As Exception
                    ' Erro em um ciclo de processamento não deve parar o serviço
                    BOUtil.EventMsg(String.Format("Erro durante processamento do lote: {0}", ex.ToString),
                                 Diagnostics.EventLogEntryType.Error,
                                 BOUtil.eEventID.SAPHGtLocApi_LogErro)
                    ' Continua o loop
                End Try
            End While
        Catch ex As OperationCanceledException
            ' Exceção quando cancelado encerra normalmente
        Catch ex As Exception
            BOUtil.EventMsg(String.Format("Erro geral no processamento da fila: {0}", ex.ToString),
                         Diagnostics.EventLogEntryType.Error,
                         BOUtil.eEventID.SAPHGtLocApi_LogErro)
        End Try
    End Function

End Class
