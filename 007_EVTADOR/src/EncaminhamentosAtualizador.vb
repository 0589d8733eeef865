''' <summary>
''' Runs a background loop that repeatedly loads BOAndamento records with a Timestamp filter of
''' maxTS and refreshes the encaminhamentos of each record's chamado. Chamados whose update throws
''' go into naoAtualizados and are retried at the end of every later cycle. Iniciar starts the loop
''' on a thread-pool task and Parar asks it to stop. The loop checks the finalizar flag before each
''' item and every 100 ms while it waits between cycles. The wait comes from TempoRefresh, or is
''' TEMPO_RETRY after a failed cycle.
''' </summary>
Public Class EncaminhamentosAtualizador
    ''' <summary>
    ''' Wait in milliseconds used after a whole cycle throws, in place of the refresh period.
    ''' </summary>
    Private Const TEMPO_RETRY As Integer = 3000
    ''' <summary>
    ''' Used when the parameter cannot be loaded or has no integer value.
    ''' </summary>
    Private Const TEMPO_REFRESH_DEFAULT As Integer = 20000
    ''' <summary>
    ''' Lower bound for the loaded value; for example, 200 becomes 500.
    ''' </summary>
    Private Const TEMPO_REFRESH_MINIMO As Integer = 500
    ''' <summary>
    ''' Number of seconds a loaded parameter is reused before it is read again.
    ''' </summary>
    Private Const VALIDADE_PARAMETRO As Integer = 60

    ''' <summary>
    ''' Highest Tstamp among successfully updated items, kept across cycles. It starts at 0, so the
    ''' first load passes 0 as the timestamp.
    ''' </summary>
    Private maxTS As Integer = 0
    ''' <summary>
    ''' Chamados whose update threw. The list holds no duplicates, and an entry leaves it when a
    ''' retry completes.
    ''' </summary>
    Private naoAtualizados As New List(Of Integer)
    ''' <summary>
    ''' A value of True asks the loop to stop, and Iniciar waits for a stopping loop to end.
    ''' </summary>
    Private finalizar As Boolean = True
    ''' <summary>
    ''' Kept so that Iniciar can wait for a previous loop to end before starting another.
    ''' </summary>
    Private tarefa As System.Threading.Tasks.Task

    ''' <summary>
    ''' The Static locals keep the value between calls, so the parameter store is read at most once
    ''' per VALIDADE_PARAMETRO seconds.
    ''' </summary>
    Public ReadOnly Property TempoRefresh As Integer
        Get
            Static parametro As Nullable(Of Integer)
            Static ultimoUpdate As New Date
            If parametro Is Nothing Or Now.Subtract(ultimoUpdate).TotalSeconds > VALIDADE_PARAMETRO Then
                Dim bop As New BOParametro()
                If bop.CarregaAK1(eParametros.TempoEncaminhamentoMobile, Nothing, Nothing) Then
                    parametro = bop.ValorInt.GetValueOrDefault(TEMPO_REFRESH_DEFAULT)
                    If parametro < TEMPO_REFRESH_MINIMO Then
                        parametro = TEMPO_REFRESH_MINIMO
                    End If
                Else
                    parametro = TEMPO_REFRESH_DEFAULT
                End If
                ultimoUpdate = Now
            End If
            Return parametro.Value
        End Get
    End Property

    ''' <summary>
    ''' Does nothing while a loop is running. After Parar, it blocks until the old task returns,
    ''' then clears the flag before starting the new task so that the loop condition holds.
    ''' </summary>
    Public Sub Iniciar()
        If finalizar Then
            If tarefa IsNot Nothing Then tarefa.Wait()
            finalizar = False
            tarefa = System.Threading.Tasks.Task.Run(Sub() Processa())
        End If
    End Sub

    ''' <summary>
    ''' Returns at once; the loop exits at its next check of the flag.
    ''' </summary>
    Public Sub Parar()
        finalizar = True
    End Sub

    Private Sub Processa()
        Dim tempoEspera As Integer
        Dim inicio As Date
        Dim totalAtualizado As Integer
        Dim lista As List(Of BOAndamento)
        Dim indice As Integer


        While Not finalizar
            Try
                ' Read on every cycle, so a changed parameter takes effect within about 60
                ' seconds.
                tempoEspera = Me.TempoRefresh

                inicio = Now
                totalAtualizado = 0

                lista = BOAndamento.CarregaLista(
                    New FiltroAndamento With {.Timestamp = maxTS, .CancelarLogicasObrigatorias = True}, 0, Nothing, eDatabases.Producao)

                For Each item In lista
                    Try
                        ' Leaves Processa entirely; the items not yet reached are loaded again on
                        ' a later cycle.
                        If finalizar Then Exit Sub

                        BOEncaminhamento.AtualizaEncaminhamentos(New FiltroEncaminhamento With {.CodChamado = item.CodChamado}, True, Nothing)

                        totalAtualizado = totalAtualizado + 1

                        ' maxTS advances only after a successful update, never for a failed item.
                        If item.Tstamp > maxTS Then
                            maxTS = item.Tstamp
                        End If

                    Catch ex As Exception
                        BOUtil.EventMsg(
                            New ApplicationException(String.Format("Problema na atualização do encaminhamento do chamado {0}.", item.CodChamado.Value), ex),
                            EventLogEntryType.Error,
                            BOUtil.eEventID.DWManager_EncaminhamentoAtualizacao)
                        ' Keeps the retry list unique when the same chamado fails again.
                        If Not naoAtualizados.Contains(item.CodChamado) Then
                            naoAtualizados.Add(item.CodChamado)
                        End If

                    End Try

                Next

                ' The index advances only on failure, because Remove shifts later entries down.
                ' For example, with [5,7,9]: 5 fails so the index becomes 1; 7 succeeds and is
                ' removed, leaving [5,9], and index 1 now points at 9.
                indice = 0
                While indice < naoAtualizados.Count
                    Dim codChamado As Integer = naoAtualizados(indice)
                    Try
                        If finalizar Then Exit Sub

                        Dim bo As New BOAndamento
                        If bo.CarregaAK1(codChamado, Nothing) Then
                            BOEncaminhamento.AtualizaEncaminhamentos(New FiltroEncaminhamento With {.CodChamado = bo.CodChamado}, True, Nothing)
                            totalAtualizado = totalAtualizado + 1
                        End If

                        ' Runs even when CarregaAK1 finds nothing, so a chamado that can no longer
                        ' be loaded is dropped without an update.
                        naoAtualizados.Remove(codChamado)

                    Catch ex As Exception
                        BOUtil.EventMsg(
                            New ApplicationException(String.Format("Problema na atualização (repescagem) do encaminhamento do chamado {0}.", codChamado), ex),
                            EventLogEntryType.Error,
                            BOUtil.eEventID.DWManager_EncaminhamentoAtualizacao)
                        indice = indice + 1

                    End Try
                End While

                If totalAtualizado > 0 Then
                    BOUtil.EventMsg(String.Format("{0} chamados atualizados em {1}", totalAtualizado.ToString(), Now.Subtract(inicio).ToString()),
                    EventLogEntryType.Information,
                    BOUtil.eEventID.DWManager_LoopEncaminhamentosInfo)
                End If

            Catch ex As Exception
                BOUtil.EventMsg(
                    New ApplicationException("Problema no loop de atualização de encaminhamentos.", ex),
                    EventLogEntryType.Error,
                    BOUtil.eEventID.DWManager_LoopEncaminhamentos)
                ' A failed cycle is retried after 3 seconds instead of the full refresh period.
                tempoEspera = TEMPO_RETRY

            End Try

            Try
                ' Sleeps in 100 ms slices so that Parar is seen quickly; for example, 20000 ms
                ' gives 200 slices.
                For i As Integer = 1 To CInt(tempoEspera / 100)
                    If finalizar Then Exit Sub
                    Threading.Thread.Sleep(100)
                Next

            Catch ex As Exception
            End Try
        End While
    End Sub


End Class
