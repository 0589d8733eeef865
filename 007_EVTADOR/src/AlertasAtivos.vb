Imports System.ComponentModel
Imports System.Windows.Forms
''' <summary>
''' Caches the CodChamado values that currently have open alerts and refreshes them every 5 seconds:
''' a Windows Forms timer tick starts a BackgroundWorker, DoWork queries the database off the UI
''' thread, and RunWorkerCompleted swaps the list in under a write lock. One shared instance is kept
''' alive while at least one requester has called AtivarCache.
''' </summary>
Public Class AlertasAtivos
    Private Const INTERVALO_ATUALIZACOES_SEGUNDOS As Integer = 5
    ''' <summary>
    ''' Shared, so listeners subscribe without holding the instance; it is raised only when the set
    ''' of codes actually changed.
    ''' </summary>
    Public Shared Event AlertasAtualizados(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Guards _contemAlertas between ContemChamado readers and the list swap in AtualizaCache.
    ''' </summary>
    Private dicLock As New System.Threading.ReaderWriterLockSlim
    Private _contemAlertas As New List(Of Integer)
    ''' <summary>
    ''' Filled on the worker thread and read in RunWorkerCompleted; Nothing there means the last
    ''' load failed, so the cache keeps its previous contents.
    ''' </summary>
    Private _novosDados As New List(Of Integer)
    ''' <summary>
    ''' Once True, a load that is still running will neither restart the timer nor raise
    ''' AlertasAtualizados when it completes.
    ''' </summary>
    Private _Finaliza As Boolean = False

    Private WithEvents bgWkr As New BackgroundWorker
    Private WithEvents _Timer As Timer

    Public Function ContemChamado(CodChamado As Integer) As Boolean
        Try
            'Inicia o lock de threads e bloqueia leitura/escrita
            dicLock.EnterReadLock()
            'executa código
            Return _contemAlertas.Contains(CodChamado)
        Catch ex As Exception
            ' After logging, the call falls through and reports False, the same answer as for a
            ' code with no alerts.
            Erro(ex)
        Finally
            'libera lock de threads independente se der erro
            dicLock.ExitReadLock()
        End Try
        Return False
    End Function

    Private Sub Erro(ex As Exception)
        BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
    End Sub

    Public Sub New()
        If Not _Finaliza Then
            ' The first load runs only after the first 5-second tick, so lookups return False
            ' until then.
            AtivaTimer()
        End If
    End Sub

    Public Sub Finaliza()
        _Finaliza = True
        DesativaTimer()
    End Sub

    Protected Sub CarregaDadosBanco(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgWkr.DoWork
        Try
            ' Cleared first so that a failed query leaves Nothing rather than the previous list,
            ' which AtualizaCache would otherwise treat as fresh data.
            _novosDados = Nothing
            ' Distinct keeps each code once, which the count comparison in AtualizaCache depends
            ' on. A row with no CodChamado makes .Value throw; the exception is logged and the
            ' cache is left unchanged.
            _novosDados = (From x In BOAlertaTerceirizada.CarregaArray(New FiltroAlertaTerceirizada With {.Status = eStatusAlertaTerceirizada.Aberto, .NaoPerturbar = False}, 0, eDatabases.Producao, Nothing)
                          Select x.CodChamado.Value).Distinct().ToList
        Catch ex As Exception
            Erro(ex)
        End Try
    End Sub

    Protected Sub AtualizaCache(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgWkr.RunWorkerCompleted
        Dim disparaEvento As Boolean = False
        Try
            'Inicia o lock de threads e bloqueia leitura/escrita
            dicLock.EnterWriteLock()

            If _novosDados IsNot Nothing Then
                'Verifica se a lista de chamados com alertas ativos mudou
                If _novosDados.Count <> _contemAlertas.Count Then
                    disparaEvento = True
                Else
                    For Each chamado In _novosDados
                        If Not _contemAlertas.Contains(chamado) Then
                            disparaEvento = True
                            Exit For
                        End If
                    Next
                End If
                ' The worker's list becomes the cache. Each later load assigns a new list to
                ' _novosDados instead of changing this one.
                _contemAlertas = _novosDados
            End If
        Catch ex As Exception
            Erro(ex)
        Finally
            'libera lock de threads independente se der erro
            dicLock.ExitWriteLock()
            ' The timer is restarted only after a load finishes, so loads never overlap and the 5
            ' seconds count from the end of the previous load.
            If Not _Finaliza Then
                AtivaTimer()
            End If
        End Try
        ' The event is raised after the write lock is released. A handler calling ContemChamado
        ' while the lock was held would throw LockRecursionException.
        If Not _Finaliza And disparaEvento Then
            RaiseEvent AlertasAtualizados(Me, New EventArgs)
        End If
    End Sub

    Protected Sub Atualiza()
        Try
            ' Stopping the timer first keeps a tick from calling RunWorkerAsync while the worker
            ' is still busy, which would throw InvalidOperationException.
            DesativaTimer()
            bgWkr.RunWorkerAsync()
        Catch ex As Exception
            Erro(ex)
        End Try
    End Sub

#Region "Timer"
    Private Sub CriaTimer(ByVal Intervalo As Integer)
        Try
            If _Timer Is Nothing Then
                _Timer = New Timer
                With _Timer
                    .Interval = Intervalo
                    .Enabled = True
                    .Start()
                End With
            End If
        Catch ex As Exception
            Erro(ex)
        End Try
    End Sub

    Private Sub DestroiTimer()
        Try
            If _Timer IsNot Nothing Then
                With _Timer
                    .Enabled = False
                    .Stop()
                    .Dispose()
                End With
                _Timer = Nothing
            End If
        Catch ex As Exception
            Erro(ex)
        End Try
    End Sub

    Private Sub AtivaTimer()
        Try
            ' The timer interval is in milliseconds: 5 × 1000 = 5000.
            Dim _Intervalo As Integer = INTERVALO_ATUALIZACOES_SEGUNDOS * 1000
            If _Timer Is Nothing Then
                CriaTimer(_Intervalo)
            Else
                _Timer.Interval = _Intervalo
            End If
            _Timer.Start()
        Catch ex As Exception
            Erro(ex)
        End Try
    End Sub

    Private Sub DesativaTimer()
        Try
            If _Timer IsNot Nothing Then
                _Timer.Stop()
            End If
        Catch ex As Exception
            Erro(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A Windows Forms timer ticks on the thread running the message loop, so RunWorkerCompleted is
    ''' raised back on that thread.
    ''' </summary>
    Private Sub _Timer_Tick(sender As Object, e As EventArgs) Handles _Timer.Tick
        Atualiza()
    End Sub
#End Region

#Region "BackgroundWorker"
    Private Sub DestroiBackgroundWorker()
        Try
            If Not bgWkr Is Nothing Then
                bgWkr.Dispose()
                bgWkr = Nothing
            End If
        Catch ex As Exception
            Erro(ex)
        End Try
    End Sub
#End Region

    Private Shared _singleton As AlertasAtivos = Nothing
    Private Shared _solicitantes As New List(Of Object)

    ''' <summary>
    ''' Each requester object is counted once, so repeated calls from the same object need only one
    ''' DesativarCache.
    ''' </summary>
    Public Shared Sub AtivarCache(Solicitante As Object)
        If _singleton Is Nothing Then
            _singleton = New AlertasAtivos
        End If
        If Not _solicitantes.Contains(Solicitante) Then
            _solicitantes.Add(Solicitante)
        End If
    End Sub

    Public Shared Sub DesativarCache(Solicitante As Object)
        If _solicitantes.Contains(Solicitante) Then
            _solicitantes.Remove(Solicitante)
        End If
        ' The instance is stopped and dropped only when the last requester leaves. A later
        ' AtivarCache starts a new instance with an empty list.
        If _singleton IsNot Nothing AndAlso _solicitantes.Count = 0 Then
            _singleton.Finaliza()
            _singleton = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Needs an active instance, meaning AtivarCache was called and not every requester has left;
    ''' otherwise _singleton is Nothing.
    ''' </summary>
    Public Shared Function ChamadoPossuiAlertas(CodChamado As Integer) As Boolean
        Return _singleton.ContemChamado(CodChamado)
    End Function

End Class
